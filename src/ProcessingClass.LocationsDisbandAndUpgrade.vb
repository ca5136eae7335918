' Carries out orders that change units and locations on the map: damaging a location's structure,
' disbanding one subformation or a whole unit, upgrading troops, and switching a unit between HQ
' and ordinary status. It also holds the per-regime recovery of location structure and a check for
' a victory-point winner. The order functions return an OrderResult whose OK and ErrorString
' fields report the outcome, except that BlowLocation writes its report to
' game.EditObj.FeedBackString. Everything reads and writes the shared game.Data tables, indexed by
' unit, subformation, location and regime numbers. BlowLocation and DoDisband refresh
' LocationProductionPrognosis after they change things.
Partial Public Class ProcessingClass

    Function BlowLocation(unr As Integer, x As Integer, y As Integer, map As Integer) As OrderResult

        Dim t As Integer, sfnr As Integer, cn As Integer, lt As Integer, L1 As Integer, ui As Integer

        BlowLocation = New OrderResult
        t = Int(game.HandyFunctionsObj.GetBlowBridgePts(unr))

        L1 = game.Data.MapObj(map).HexObj(x, y).Location
        lt = game.Data.LocObj(L1).Type

        ' ui is truncated to an Integer, so for a positive ui the damage below is a random whole
        ' number from 0 to ui-1 (ui 40 gives 0..39), because Rnd stays below 1 and Int truncates.
        ui = game.HandyFunctionsObj.GetBlowBridgePts(unr)

        ' Invincible location types take no damage, but the blowing unit still pays its action
        ' points below.
        If game.Data.LocTypeObj(lt).Invincible = False Then

            'Location has no invincibility
            Dim dmg As Integer

            dmg = Int(ui * Rnd())
            game.EditObj.FeedBackString = "Loc has " & Str(game.Data.LocObj(L1).StructuralPts) & "pts. Dam done to loc: " & Trim(Str(dmg)) & "."

            game.Data.LocObj(L1).StructuralPts = game.Data.LocObj(L1).StructuralPts - dmg

            ' Once points fall below 1, OnDestructLT picks the outcome. Zero or more swaps the hex
            ' landscape and sprite and then removes the location. -2 only removes it. Any other
            ' value, such as -1, keeps the location at 0 points as knocked out.
            If game.Data.LocObj(L1).StructuralPts < 1 Then
                If game.Data.LocTypeObj(lt).OnDestructLT > -1 Then
                    game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc destroyed!"
                    ' The hex is found from the location's own X and Y, and it is written before
                    ' RemoveLoc so the location record can still be read.
                    game.Data.MapObj(map).HexObj(game.Data.LocObj(L1).X, game.Data.LocObj(L1).Y).LandscapeType = game.Data.LocTypeObj(lt).OnDestructLT
                    game.Data.MapObj(map).HexObj(game.Data.LocObj(L1).X, game.Data.LocObj(L1).Y).SpriteNr = game.Data.LocTypeObj(lt).OnDestructSpriteNr
                    game.Data.RemoveLoc(L1)
                Else

                    If game.Data.LocTypeObj(lt).OnDestructLT = -2 Then
                        'Simply remove loc if 'OnDestructLT' is -2
                        game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc destroyed!"
                        game.Data.RemoveLoc(L1)
                    Else
                        game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc is knocked out!"
                        game.Data.LocObj(L1).StructuralPts = 0
                    End If
                End If
            Else
                game.EditObj.FeedBackString = game.EditObj.FeedBackString & ". Loc down to " & Trim(Str(game.Data.LocObj(L1).StructuralPts)) & " pts."
            End If

        End If

        ' SFCount is the last index, so -1 means no passes. Each subformation loses 50 action
        ' points, floored at 0, and its EP is cleared.
        For cn = 0 To game.Data.UnitObj(unr).SFCount

            sfnr = game.Data.UnitObj(unr).SFList(cn)
            game.Data.SFObj(sfnr).Ap = game.Data.SFObj(sfnr).Ap - 50
            game.Data.SFObj(sfnr).EP = 0

            If game.Data.SFObj(sfnr).Ap < 0 Then game.Data.SFObj(sfnr).Ap = 0

        Next

        LocationProductionPrognosis()

        ' OK is set even when the location was invincible and took no damage.
        BlowLocation.OK = True

    End Function
    Sub CheckForWinner()

        Dim rn As Integer

        If game.Data.Winner > -1 Then Exit Sub '-> Already a winner

        If game.Data.VPWin = -1 Then Exit Sub '-> No need to check for winner

        If game.Data.PbemDrawGame > 0 Then Exit Sub '-> No need to check for winner

        ' Regimes are checked in index order, and Exit For stops at the first one, so if several
        ' reach VPWin at once the lowest regime number wins.
        For rn = 0 To game.Data.RegimeCounter

            If game.HandyFunctionsObj.GetRegimeVP(rn) >= game.Data.VPWin Then
                game.Data.Winner = rn 'Winner!
                Exit For
            End If

        Next

    End Sub
    Sub DoAutoRecoverLocations(regnr As Integer)
        Dim b As Integer, pass As Boolean
        Dim newsb As Integer, factor As Single, loctype As Integer

        ' A LocCounter of -1 means there are no locations to process.
        If game.Data.LocCounter = -1 Then Exit Sub

        For b = 0 To game.Data.LocCounter

            ' Ownership is taken from the Regime of the hex under the location, not from the
            ' location itself.
            If regnr = game.Data.MapObj(game.Data.LocObj(b).Map).HexObj(game.Data.LocObj(b).X, game.Data.LocObj(b).Y).Regime Then
                'Is located at relevant regime's hex

                loctype = game.Data.LocObj(b).Type
                ' Supply-base locations in decommission mode (supplyBaseMode 3 or more) are barred
                ' from recovery.
                pass = True

                If game.Data.LocTypeObj(loctype).isSupplyBase Then
                    'sb-loc (i. e. supply regiments)

                    If game.Data.LocObj(b).supplyBaseMode >= 3 Then
                        'in decommission state
                        pass = False
                    End If
                End If

                If pass Then
                    ' Only damaged locations recover. For example, a type maximum of 100 with 50
                    ' current and AutoRecoverPts 10 gives 60. An AI regime with RuleVar(250) = 1
                    ' adds a third of the maximum (33), giving 93, and the clamp below trims any
                    ' overshoot back to 100.
                    If game.Data.LocObj(b).StructuralPts < game.Data.LocTypeObj(loctype).StructuralPts Then
                        game.Data.LocObj(b).StructuralPts = game.Data.LocObj(b).StructuralPts + game.Data.LocTypeObj(loctype).AutoRecoverPts

                        If game.Data.MapObj(game.Data.LocObj(b).Map).HexObj(game.Data.LocObj(b).X, game.Data.LocObj(b).Y).Regime > -1 Then

                            If game.Data.RegimeObj(game.Data.MapObj(game.Data.LocObj(b).Map).HexObj(game.Data.LocObj(b).X, game.Data.LocObj(b).Y).Regime).AI Then

                                If game.Data.RuleVar(250) = 1 Then
                                    'Boost ai_game
                                    game.Data.LocObj(b).StructuralPts = game.Data.LocObj(b).StructuralPts + game.Data.LocTypeObj(loctype).StructuralPts * 0.33
                                End If
                            End If
                        End If
                        ' This clamp keeps structure at or below the type maximum after both
                        ' additions.
                        If game.Data.LocObj(b).StructuralPts > game.Data.LocTypeObj(loctype).StructuralPts Then game.Data.LocObj(b).StructuralPts = game.Data.LocTypeObj(loctype).StructuralPts

                    End If
                End If

                ' Supply bases are then limited by how full their stocks are, and decommissioned
                ' ones drop to 0 whether or not they recovered.
                If game.Data.LocTypeObj(loctype).isSupplyBase Then
                    'sb-loc (i. e. supply regiments)

                    If game.Data.LocObj(b).supplyBaseMode >= 3 Then
                        'decommission state

                        game.Data.LocObj(b).StructuralPts = 0
                    Else

                        newsb = game.Data.LocTypeObj(loctype).StructuralPts
                        ' factor is the larger of the supply fill and the fuel fill. For example,
                        ' a maximum of 200 with supply 30/100 and fuel 50/200 gives max(0.3, 0.25)
                        ' = 0.3, so the cap is 60. The cap can only lower structure, and types
                        ' with neither maximum are skipped.
                        If game.Data.LocTypeObj(loctype).maxSupply > 0 Or game.Data.LocTypeObj(loctype).maxFuel > 0 Then
                            factor = 0
                            If game.Data.LocTypeObj(loctype).maxSupply > 0 Then factor = game.Data.LocObj(b).supply / game.Data.LocTypeObj(loctype).maxSupply
                            If game.Data.LocTypeObj(loctype).maxFuel > 0 Then factor = Math.Max(factor, game.Data.LocObj(b).fuel / game.Data.LocTypeObj(loctype).maxFuel)
                            newsb = Math.Floor(newsb * factor)
                            If newsb < game.Data.LocObj(b).StructuralPts Then game.Data.LocObj(b).StructuralPts = newsb
                        End If
                    End If

                End If

                ' Records the value after recovery and all caps for every owned location,
                ' including ones that did not change.
                game.Data.LocObj(b).startTurnStructuralPts = game.Data.LocObj(b).StructuralPts
            End If

        Next

    End Sub
    Function DoDisband(unr As Integer, sfnr As Integer) As OrderResult

        Dim t As Integer, rn As Integer, cn As Integer, ug As Integer
        Dim it As Integer, sft As Integer

        DoDisband = New OrderResult
        DoDisband.OK = True
        DoDisband.ErrorString = ""

        ' A RuleVar(861) of 0 or less skips the recycling refund, but the subformation is still
        ' removed.
        If game.Data.RuleVar(861) <= 0 Then GoTo jump

        cn = 0
        ug = game.Data.SFObj(sfnr).Type
        ' Only the first item type whose IsSFType matches the subformation type is used, because
        ' of the Exit For below.
        For t = 0 To game.Data.ItemTypeCounter

            If game.Data.ItemTypeObj(t).IsSFType = ug Then

                ' Each item type has five cost slots, numbered 0 to 4, and -1 marks an unused
                ' slot.
                For rn = 0 To 4

                    If game.Data.ItemTypeObj(t).RegimeSlotsCost(rn) > -1 Then
                        cn = cn + 1
                        it = game.Data.ItemTypeObj(t).RegimeSlotsCost(rn)
                        ' The refund is slot quantity × subformation Qty × RuleVar(861). For
                        ' example, 2 per item × 5 × 1 gives 10, which is credited to the regime
                        ' whose turn it is.
                        sft = game.Data.ItemTypeObj(t).RegimeSlotsCostQty(rn) * game.Data.SFObj(sfnr).Qty
                        sft = sft * game.Data.RuleVar(861)
                        game.Data.RegimeObj(game.Data.Turn).RegimeSlot(it) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(it) + sft

                        ' Here ErrorString carries an informational message while OK stays True.
                        If cn = 1 Then DoDisband.ErrorString = "Disbanding provided the following recycled resources: "
                        If cn > 1 Then DoDisband.ErrorString = DoDisband.ErrorString & ", "
                        DoDisband.ErrorString = DoDisband.ErrorString & Trim(Str(sft)) & "x " & game.Data.RegimeSlotName(it)
                    End If

                Next


                Exit For
            End If

        Next

jump:   LocationProductionPrognosis()

        ' The unit's hex is passed as the from-position and -1 as the to-position here, then the
        ' reverse after RemoveSF. This withdraws the hex recon and zone-of-control effects before
        ' the unit's makeup changes and applies them again after it.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, _
        -1, -1, -1, game.Data.UnitObj(unr).Regime, unr, False, False, True, 0)

        game.Data.RemoveSF(sfnr)

        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, -1, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unr).Regime, unr, False, False, True, 0)

    End Function
    Sub DoDisbandUnit(unr As Integer)
        Dim hqx As Integer, hqy As Integer, t As Integer, cn As Integer, sfnr As Integer

        hqx = game.Data.UnitObj(unr).X
        hqy = game.Data.UnitObj(unr).Y

        ' Disbanding an HQ scales the readiness of subformations in its directly attached non-HQ
        ' units by RuleVar(48), for example 80 × 0.5 = 40. Types with Theater 1 or more are
        ' skipped.
        If game.Data.UnitObj(unr).IsHQ = True Then

            For t = 0 To game.Data.UnitCounter
                ' Units without subformations are skipped before their HQ link is read.
                If game.Data.UnitObj(t).SFCount > -1 Then

                    If game.Data.UnitObj(t).HQ = unr And game.Data.UnitObj(t).IsHQ = False Then
                        For cn = 0 To game.Data.UnitObj(t).SFCount
                            sfnr = game.Data.UnitObj(t).SFList(cn)
                            If game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Theater < 1 Then
                                game.Data.SFObj(sfnr).Rdn = game.Data.SFObj(sfnr).Rdn * game.Data.RuleVar(48)
                            End If
                        Next
                    End If

                End If
            Next

            ' The turn regime gains resource points: RuleVar(47) for an HQ, RuleVar(46) for any
            ' other unit.
            game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts + game.Data.RuleVar(47)
        Else
            game.Data.RegimeObj(game.Data.Turn).ResPts = game.Data.RegimeObj(game.Data.Turn).ResPts + game.Data.RuleVar(46)
        End If

        ' The unit is removed last, after its position and attached units have been read.
        game.Data.RemoveUnit(unr, game, False)

    End Sub
    Function DoUpgrade(unr As Integer, sfnr As Integer, qty As Integer, hq As Integer) As OrderResult

        'hq = -1 if no attached hq exist

        Dim a As Integer, u1 As Integer

        DoUpgrade = New OrderResult
        ' A quantity of zero returns with OK left False and nothing changed.
        If qty = 0 Then Exit Function
        DoUpgrade.OK = True

        ' qty troops are added as the UpgradeToo type, copying people, experience, readiness,
        ' morale, entrenchment, modifiers and move type. The same qty of the old type is then
        ' removed.
        u1 = game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).UpgradeToo
        game.HandyFunctionsObj.AddTroops3(unr, u1, game.Data.SFObj(sfnr).People, qty, game.Data.SFObj(sfnr).Xp, game.Data.SFObj(sfnr).Rdn, 0, game.Data.SFObj(sfnr).Mor, -1, game.Data.SFObj(sfnr).CurrentEntrench, _
                                          game.Data.SFObj(sfnr).OffMod, game.Data.SFObj(sfnr).DefMod, game.Data.SFObj(sfnr).MoveType, 0, 100)

        game.HandyFunctionsObj.RemoveTroops(unr, game.Data.SFObj(sfnr).Type, game.Data.SFObj(sfnr).People, qty, game.Data.SFObj(sfnr).MoveType)
        a = game.HandyFunctionsObj.CanUpgradeCost(sfnr, unr, qty)
        ' The cost comes from CanUpgradeCost and is taken from the HQ's supply only when an HQ is
        ' given. With hq at -1 nothing is charged.
        If hq > -1 Then game.Data.UnitObj(hq).Supply = game.Data.UnitObj(hq).Supply - a


    End Function
    Function DoMakeHQ(unr As Integer) As OrderResult

        Dim r As Integer, a As Integer
        Dim name As String

        r = game.Data.UnitObj(unr).Regime
        DoMakeHQ = New OrderResult
        DoMakeHQ.OK = True

        ' The order toggles HQ status, and the new name is drawn from the counter that matches the
        ' new status.
        game.Data.UnitObj(unr).IsHQ = Not game.Data.UnitObj(unr).IsHQ

        If game.Data.UnitObj(unr).IsHQ = False Then

            game.Data.RegimeObj(r).UnitNumber = game.Data.RegimeObj(r).UnitNumber + 1
            name = Trim(Str(game.Data.RegimeObj(r).UnitNumber))
            ' The ordinal suffix follows English rules: 1 gives "1st", 11 gives "11th", 21 gives
            ' "21st", 112 gives "112th".
            If game.Data.RegimeObj(r).UnitNumber Mod 10 = 1 And game.Data.RegimeObj(r).UnitNumber Mod 100 <> 11 Then
                name = name & "st"
            ElseIf game.Data.RegimeObj(r).UnitNumber Mod 10 = 2 And game.Data.RegimeObj(r).UnitNumber Mod 100 <> 12 Then
                name = name & "nd"
            ElseIf game.Data.RegimeObj(r).UnitNumber Mod 10 = 3 And game.Data.RegimeObj(r).UnitNumber Mod 100 <> 13 Then
                name = name & "rd"
            Else
                name = name & "th"
            End If
            name = name & " " & game.Data.RegimeObj(r).UnitName
            game.Data.UnitObj(unr).Name = name

            ' A unit that stops being an HQ detaches every unit that used it as their HQ.
            For a = 0 To game.Data.UnitCounter

                If game.Data.UnitObj(a).HQ = unr Then game.Data.UnitObj(a).HQ = -1
            Next

        Else


            ' Both counters only ever increase, so numbers given out in earlier names are not
            ' reused.
            game.Data.RegimeObj(r).HQNumber = game.Data.RegimeObj(r).HQNumber + 1

            name = Trim(Str(game.Data.RegimeObj(r).HQNumber))
            If game.Data.RegimeObj(r).HQNumber Mod 10 = 1 And game.Data.RegimeObj(r).HQNumber Mod 100 <> 11 Then
                name = name & "st"
            ElseIf game.Data.RegimeObj(r).HQNumber Mod 10 = 2 And game.Data.RegimeObj(r).HQNumber Mod 100 <> 12 Then
                name = name & "nd"
            ElseIf game.Data.RegimeObj(r).HQNumber Mod 10 = 3 And game.Data.RegimeObj(r).HQNumber Mod 100 <> 13 Then
                name = name & "rd"
            Else
                name = name & "th"
            End If
            name = name & " " & game.Data.RegimeObj(r).HQName
            game.Data.UnitObj(unr).Name = name

        End If

    End Function

End Class
