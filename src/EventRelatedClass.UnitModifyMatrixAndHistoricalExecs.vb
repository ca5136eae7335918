' Event actions that rewrite game state directly from four integer arguments and a string, each
' acting on shared objects in game.Data and game.EditObj. The type-level and unit-level modifiers
' scale stored values by a percentage through CInt or Math.Floor, with -1 in a selector argument
' meaning "match all". The map-matrix actions all work on the hexes of game.EditObj.EventMap.
' ExecSetSupplyMatrix and ExecSetMoveMatrix only ever lower an AreaCode slot to the values
' MakeMovePrediction2 leaves in EditObj.TempValue, so what they produce depends on what
' ExecClearMatrix or earlier calls stored there first. ExecSetMatrix then spreads the positive
' values of a slot outward.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Scales EntrenchPower of each matching type by dat3 percent; dat1 picks one type index or -1
    ''' for all, and dat2 picks a UnitGroup or -1 for all. Example: EntrenchPower 45 with dat3 150
    ''' gives 67.5, which CInt rounds to the even 68.
    ''' </summary>
    Sub ExecModifyEntrenchment(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim cc As Integer
        For cc = 0 To game.Data.SFTypeCounter
            If (cc = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(cc).UnitGroup = dat2) Then 'find type
                game.Data.SFTypeObj(cc).EntrenchPower = CInt(game.Data.SFTypeObj(cc).EntrenchPower * (dat3 / 100)) 'update entrench score
            End If
        Next cc
    End Sub

    ''' <summary>
    ''' The path is chosen by RuleVar(434) and Product. Without the rule, or with Product below 6,
    ''' the stored values are scaled directly by dat3 percent. Otherwise dat4 chooses a proportional
    ''' rescale from one anchor field: 1 rescales the supply fields, 2 rescales the fuel fields, and
    ''' 0 or less does nothing.
    ''' </summary>
    Sub ExecModifySupplyStore(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim a As Integer
        Dim klSO As Integer
        If game.Data.RuleVar(434) < 1 Or game.Data.Product < 6 Then
            ' With Product 1 or lower, only SupplyCarry is scaled. Any higher Product below 6 also
            ' scales the refit, need and stockpile fields by the same percentage.
            If game.Data.Product <= 1 Then
                For a = 0 To game.Data.SFTypeCounter
                    If (a = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(a).UnitGroup = dat2) Then 'find type
                        game.Data.SFTypeObj(a).SupplyCarry = CInt(game.Data.SFTypeObj(a).SupplyCarry * (dat3 / 100)) 'update supply score
                    End If
                Next a
            Else
                For a = 0 To game.Data.SFTypeCounter
                    If (a = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(a).UnitGroup = dat2) Then 'find type
                        game.Data.SFTypeObj(a).SupplyCarry = CInt(game.Data.SFTypeObj(a).SupplyCarry * (dat3 / 100)) 'update supply score
                        game.Data.SFTypeObj(a).SupplyMaxIn = CInt(game.Data.SFTypeObj(a).SupplyMaxIn * (dat3 / 100)) 'max supply in / refitting
                        game.Data.SFTypeObj(a).BasicSupplyNeed = CInt(game.Data.SFTypeObj(a).BasicSupplyNeed * (dat3 / 100)) 'base supply need
                        game.Data.SFTypeObj(a).StockpileMax = CInt(game.Data.SFTypeObj(a).StockpileMax * (dat3 / 100))
                        game.Data.SFTypeObj(a).StockpileMaxIn = CInt(game.Data.SFTypeObj(a).StockpileMaxIn * (dat3 / 100))
                        game.Data.SFTypeObj(a).StockpileUsedPerRound = CInt(game.Data.SFTypeObj(a).StockpileUsedPerRound * (dat3 / 100))
                    End If
                Next a
            End If
        Else
            If dat4 > 0 Then
                For a = 0 To game.Data.SFTypeCounter
                    ' dat3 of 100 is skipped outright, because it would leave every value
                    ' unchanged.
                    If (a = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(a).UnitGroup = dat2) AndAlso dat3 <> 100 Then 'find type
                        If dat4 = 1 Then
                            If game.Data.SFTypeObj(a).BasicSupplyNeed > 0 Then
                                klSO = game.Data.SFTypeObj(a).BasicSupplyNeed
                                ' Scaling the anchor first and then measuring the ratio actually
                                ' reached lets the other fields follow the floored result.
                                ' Example: need 3 with dat3 50 floors to 1, so klSO becomes
                                ' floor(100*1/3) = 33, and SupplyCarry 90 becomes CInt(29.7) = 30.
                                game.Data.SFTypeObj(a).BasicSupplyNeed = Math.Floor(game.Data.SFTypeObj(a).BasicSupplyNeed * (dat3 / 100)) 'base supply need
                                ' Clamping to 1 can cancel the change altogether. A need of 1 with
                                ' dat3 50 floors to 0, is raised back to 1, klSO works out to 100,
                                ' and the other supply fields are left untouched.
                                If game.Data.SFTypeObj(a).BasicSupplyNeed < 1 Then game.Data.SFTypeObj(a).BasicSupplyNeed = 1
                                ' klSO is reused here. Until this line it holds the old need; from
                                ' here on it holds the achieved percentage.
                                klSO = Math.Floor(100 * game.Data.SFTypeObj(a).BasicSupplyNeed / klSO)
                                If klSO <> 100 Then
                                    game.Data.SFTypeObj(a).SupplyCarry = CInt(game.Data.SFTypeObj(a).SupplyCarry * klSO / 100) 'update supply score
                                    game.Data.SFTypeObj(a).SupplyForAttackDef = CInt(game.Data.SFTypeObj(a).SupplyForAttackDef * klSO / 100) 'update supplyforattackdef
                                    game.Data.SFTypeObj(a).SupplyForAttack = CInt(game.Data.SFTypeObj(a).SupplyForAttack * klSO / 100) 'update supply for attack
                                    game.Data.SFTypeObj(a).SupplyMaxIn = CInt(game.Data.SFTypeObj(a).SupplyMaxIn * klSO / 100) 'max supply in / refitting
                                End If
                            End If
                        End If
                        If dat4 = 2 Then
                            If game.Data.SFTypeObj(a).FuelForAttackDef > 0 Then
                                klSO = game.Data.SFTypeObj(a).FuelForAttackDef
                                ' The fuel path uses FuelForAttackDef only to measure the ratio.
                                ' ClFuel is never written back, and FuelForAttackDef is itself
                                ' scaled by klSO below along with the other fuel fields. Example:
                                ' 3 with dat3 50 gives ClFuel 1 and klSO 33, so FuelForAttackDef
                                ' becomes CInt(0.99) = 1.
                                Dim ClFuel As Integer = Math.Floor(game.Data.SFTypeObj(a).FuelForAttackDef * (dat3 / 100))
                                If ClFuel < 1 Then ClFuel = 1
                                klSO = Math.Floor(100 * ClFuel / klSO)
                                If klSO <> 100 Then
                                    game.Data.SFTypeObj(a).FuelCarry = CInt(game.Data.SFTypeObj(a).FuelCarry * klSO / 100) 'update fuel score
                                    game.Data.SFTypeObj(a).FuelForMove = CInt(game.Data.SFTypeObj(a).FuelForMove * klSO / 100) 'update fuel score
                                    game.Data.SFTypeObj(a).FuelForAttackDef = CInt(game.Data.SFTypeObj(a).FuelForAttackDef * klSO / 100) 'update fuel score
                                    game.Data.SFTypeObj(a).FuelForAttack = CInt(game.Data.SFTypeObj(a).FuelForAttack * klSO / 100) 'update fuel score
                                End If
                            End If
                        End If
                    End If
                Next a
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scales three attack arrays by dat4 percent for matching types. dat1 and dat2 select the type
    ''' as in the other type modifiers, and dat3 picks one of the 100 attack slots or -1 for all of
    ''' them.
    ''' </summary>
    Sub ExecModifyAttackScore(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim a As Integer, tcou As Integer
        For a = 0 To game.Data.SFTypeCounter
            If (a = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(a).UnitGroup = dat2) Then 'find type
                For tcou = 0 To 99
                    If tcou = dat3 Or dat3 = -1 Then 'find attack
                        game.Data.SFTypeObj(a).AttackArt(tcou) = CInt(game.Data.SFTypeObj(a).AttackArt(tcou) * (dat4 / 100)) 'change attack
                        game.Data.SFTypeObj(a).AttackPower(tcou) = CInt(game.Data.SFTypeObj(a).AttackPower(tcou) * (dat4 / 100)) 'change attack
                        game.Data.SFTypeObj(a).AttackPowerDef(tcou) = CInt(game.Data.SFTypeObj(a).AttackPowerDef(tcou) * (dat4 / 100)) 'change attack
                    End If
                Next
            End If
        Next a
    End Sub

    ''' <summary>
    ''' Unlike ExecModifyAttackScore, there is no UnitGroup filter here. dat2 instead chooses the
    ''' arrays: 1 scales AttackArt and AttackPower, 2 scales AttackPowerDef only, and any other
    ''' value changes nothing.
    ''' </summary>
    Sub ExecModifyAttackScore2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim a As Integer, tcou As Integer
        For a = 0 To game.Data.SFTypeCounter
            If a = dat1 Or dat1 = -1 Then 'find type
                If dat2 = 1 Then
                    For tcou = 0 To 99
                        If tcou = dat3 Or dat3 = -1 Then 'find attack
                            game.Data.SFTypeObj(a).AttackArt(tcou) = CInt(game.Data.SFTypeObj(a).AttackArt(tcou) * dat4 / 100) 'change attack
                            game.Data.SFTypeObj(a).AttackPower(tcou) = CInt(game.Data.SFTypeObj(a).AttackPower(tcou) * dat4 / 100) 'change attack
                        End If
                    Next
                ElseIf dat2 = 2 Then
                    For tcou = 0 To 99
                        If tcou = dat3 Or dat3 = -1 Then 'find attack
                            game.Data.SFTypeObj(a).AttackPowerDef(tcou) = CInt(game.Data.SFTypeObj(a).AttackPowerDef(tcou) * dat4 / 100) 'change attack
                        End If
                    Next
                End If
            End If
        Next a
    End Sub

    ''' <summary>
    ''' Scales only AttackArt by dat4 percent, and only when dat2 is 1. Any other dat2 makes the
    ''' whole call a no-op.
    ''' </summary>
    Sub ExecModifyAttackScore3(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim a As Integer, tcou As Integer
        For a = 0 To game.Data.SFTypeCounter
            If (a = dat1 Or dat1 = -1) AndAlso dat2 = 1 Then 'find type
                For tcou = 0 To 99
                    If tcou = dat3 Or dat3 = -1 Then 'find attack
                        game.Data.SFTypeObj(a).AttackArt(tcou) = CInt(game.Data.SFTypeObj(a).AttackArt(tcou) * dat4 / 100) 'change attack
                    End If
                Next
            End If
        Next a
    End Sub

    ''' <summary>
    ''' dat1 filters by regime and dat2 by unit index, each with -1 for all. Supply is first scaled
    ''' by dat3 percent, then shifted by dat4, then capped above and floored at zero.
    ''' </summary>
    Sub ExecModifyUnitSupply(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim a As Integer
        For a = 0 To game.Data.UnitCounter
            If (dat2 = a Or dat2 = -1) AndAlso (dat1 = game.Data.UnitObj(a).Regime Or dat1 = -1) Then
                game.Data.UnitObj(a).Supply = CInt(game.Data.UnitObj(a).Supply * (dat3 / 100))
                game.Data.UnitObj(a).Supply += dat4
                ' The cap is the sum of the two HandyFunctionsObj results for this unit, computed
                ' again for the assignment. Because the zero floor comes after the cap, the result
                ' is never negative. Example: Supply 200, dat3 50, dat4 -150 gives 100 - 150 =
                ' -50, which ends as 0.
                If game.Data.UnitObj(a).Supply > game.HandyFunctionsObj.UnitSupplyStore(a, -1) + game.HandyFunctionsObj.UnitSupplyUse(a, True, -1) Then game.Data.UnitObj(a).Supply = game.HandyFunctionsObj.UnitSupplyStore(a, -1) + game.HandyFunctionsObj.UnitSupplyUse(a, True, -1)
                If 0 > game.Data.UnitObj(a).Supply Then game.Data.UnitObj(a).Supply = 0
            End If
        Next a
    End Sub

    ''' <summary>
    ''' Same scale, add and clamp sequence as ExecModifyUnitSupply, applied to Fuel. The upper bound
    ''' is UnitMaximumFuelReserve.
    ''' </summary>
    Sub ExecModifyUnitSupplyFuel(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim a As Integer
        For a = 0 To game.Data.UnitCounter
            If (dat2 = a Or dat2 = -1) AndAlso (dat1 = game.Data.UnitObj(a).Regime Or dat1 = -1) Then
                game.Data.UnitObj(a).Fuel = CInt(game.Data.UnitObj(a).Fuel * (dat3 / 100))
                game.Data.UnitObj(a).Fuel += dat4
                If game.Data.UnitObj(a).Fuel > game.HandyFunctionsObj.UnitMaximumFuelReserve(a) Then game.Data.UnitObj(a).Fuel = game.HandyFunctionsObj.UnitMaximumFuelReserve(a)
                If 0 > game.Data.UnitObj(a).Fuel Then game.Data.UnitObj(a).Fuel = 0
            End If
        Next a
    End Sub

    Sub ExecRemoveUnit(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim b As Integer
        ' Walks the unit indices downward, so any renumbering of higher slots after RemoveUnit
        ' touches only units already visited.
        For b = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(b).Regime = dat1 Then
                ' The position is copied before RemoveUnit is handed index b, so the history entry
                ' below can still name the hex afterwards.
                Dim tx As Integer = game.Data.UnitObj(b).X
                Dim ty As Integer = game.Data.UnitObj(b).Y
                Dim tm As Integer = game.Data.UnitObj(b).Map
                ' Only units of regime dat1 that have map coordinates and a PreDef of -1 are
                ' removed; all other units of that regime stay.
                If tx > -1 And ty > -1 And game.Data.UnitObj(b).PreDef = -1 Then
                    ' Clears the editor selection first, so it does not keep pointing at an index
                    ' that is about to be removed.
                    If game.EditObj.UnitSelected = b Then game.EditObj.UnitSelected = -1 'unselect the unit
                    game.Data.RemoveUnit(b, game, False)
                    game.HandyFunctionsObj.HistoryAddHex(tx, ty, tm, game.Data.Turn, -1, -1, -1, Nothing, -1, "", -1, -1, False, "", "")
                End If
            End If
        Next b
    End Sub

    ''' <summary>
    ''' Only raises the LoadTransferHistorical flag of regime regnr; the other arguments are not
    ''' read.
    ''' </summary>
    Sub ExecLoad_HistoricalTransfer(ByVal regnr As Integer, ByVal dat2 As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)
        game.Data.RegimeObj(regnr).LoadTransferHistorical = True
    End Sub

    ''' <summary>
    ''' dat1 is a historical unit ID, resolved to an array index. If the ID is not found, nothing
    ''' happens. dat2 of 1 sets Pool, 0 clears it, and any other value leaves it as it was.
    ''' </summary>
    Sub ExecSetPool(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim futype As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If futype = -1 Then Exit Sub
        If dat2 = 1 Then game.Data.HistoricalUnitObj(futype).Pool = True
        If dat2 = 0 Then game.Data.HistoricalUnitObj(futype).Pool = False
    End Sub

    ''' <summary>
    ''' dat1 is a unit index and dat2 a historical unit ID. The unit's own historical record
    ''' receives the source record's commander, portrait, modifier, event, deck and variable data,
    ''' but it keeps its identity fields such as Name and Pool.
    ''' </summary>
    Sub ExecChangeCommander(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If dat1 = -1 Then Exit Sub
        Dim tuni As Integer = game.Data.UnitObj(dat1).Historical
        If tuni = -1 Then Exit Sub
        Dim nuni As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat2)
        If nuni = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(tuni).OverdrawFileName = game.Data.HistoricalUnitObj(nuni).OverdrawFileName
        game.Data.HistoricalUnitObj(tuni).CombatMod = game.Data.HistoricalUnitObj(nuni).CombatMod
        game.Data.HistoricalUnitObj(tuni).MoraleMod = game.Data.HistoricalUnitObj(nuni).MoraleMod
        game.Data.HistoricalUnitObj(tuni).StaffSize = game.Data.HistoricalUnitObj(nuni).StaffSize
        game.Data.HistoricalUnitObj(tuni).CommanderName = game.Data.HistoricalUnitObj(nuni).CommanderName
        game.Data.HistoricalUnitObj(tuni).CommanderFileName = game.Data.HistoricalUnitObj(nuni).CommanderFileName
        game.Data.HistoricalUnitObj(tuni).PP = game.Data.HistoricalUnitObj(nuni).PP
        game.Data.HistoricalUnitObj(tuni).Descript = game.Data.HistoricalUnitObj(nuni).Descript
        game.Data.HistoricalUnitObj(tuni).Xp = game.Data.HistoricalUnitObj(nuni).Xp
        game.Data.HistoricalUnitObj(tuni).People = game.Data.HistoricalUnitObj(nuni).People

        game.Data.HistoricalUnitObj(tuni).TempRegime = game.Data.HistoricalUnitObj(nuni).TempRegime
        game.Data.HistoricalUnitObj(tuni).AutoEventCounter = game.Data.HistoricalUnitObj(nuni).AutoEventCounter
        game.Data.HistoricalUnitObj(tuni).DeckCardCounter = game.Data.HistoricalUnitObj(nuni).DeckCardCounter
        ' The target's hand is emptied rather than copied: a counter of -1 with a one-slot array.
        game.Data.HistoricalUnitObj(tuni).HandCardCounter = -1
        ReDim game.Data.HistoricalUnitObj(tuni).HandCard(0)
        Dim e As Integer
        ' Fresh arrays sized to the copied counter are allocated and filled element by element, so
        ' the target does not share array objects with the source. A counter of -1 still gets a
        ' one-slot array.
        If game.Data.HistoricalUnitObj(tuni).AutoEventCounter > -1 Then
            ReDim game.Data.HistoricalUnitObj(tuni).AutoEvent(game.Data.HistoricalUnitObj(tuni).AutoEventCounter)
            ReDim game.Data.HistoricalUnitObj(tuni).AutoChance(game.Data.HistoricalUnitObj(tuni).AutoEventCounter)
            For e = 0 To game.Data.HistoricalUnitObj(tuni).AutoEventCounter
                game.Data.HistoricalUnitObj(tuni).AutoEvent(e) = game.Data.HistoricalUnitObj(nuni).AutoEvent(e)
                game.Data.HistoricalUnitObj(tuni).AutoChance(e) = game.Data.HistoricalUnitObj(nuni).AutoChance(e)
            Next e
        Else
            ReDim game.Data.HistoricalUnitObj(tuni).AutoEvent(0)
            ReDim game.Data.HistoricalUnitObj(tuni).AutoChance(0)
        End If
        If game.Data.HistoricalUnitObj(tuni).DeckCardCounter > -1 Then
            ReDim game.Data.HistoricalUnitObj(tuni).DeckCard(game.Data.HistoricalUnitObj(tuni).DeckCardCounter)
            ReDim game.Data.HistoricalUnitObj(tuni).DeckChance(game.Data.HistoricalUnitObj(tuni).DeckCardCounter)
            For e = 0 To game.Data.HistoricalUnitObj(tuni).DeckCardCounter
                game.Data.HistoricalUnitObj(tuni).DeckCard(e) = game.Data.HistoricalUnitObj(nuni).DeckCard(e)
                game.Data.HistoricalUnitObj(tuni).DeckChance(e) = game.Data.HistoricalUnitObj(nuni).DeckChance(e)
            Next e
        Else
            ReDim game.Data.HistoricalUnitObj(tuni).DeckCard(0)
            ReDim game.Data.HistoricalUnitObj(tuni).DeckChance(0)
        End If

        game.Data.HistoricalUnitObj(tuni).HisVarCount = game.Data.HistoricalUnitObj(nuni).HisVarCount
        ' Math.Max(0, count) keeps each array at least one slot long. When HisVarCount is -1, the
        ' loop below runs from 0 to -1 and copies nothing.
        ReDim game.Data.HistoricalUnitObj(tuni).HisVarType(Math.Max(0, game.Data.HistoricalUnitObj(nuni).HisVarCount))
        ReDim game.Data.HistoricalUnitObj(tuni).HisVarValue(Math.Max(0, game.Data.HistoricalUnitObj(nuni).HisVarCount))
        ReDim game.Data.HistoricalUnitObj(tuni).HisVarNato(Math.Max(0, game.Data.HistoricalUnitObj(nuni).HisVarCount))
        ReDim game.Data.HistoricalUnitObj(tuni).HisVarSmall(Math.Max(0, game.Data.HistoricalUnitObj(nuni).HisVarCount))
        For e = 0 To game.Data.HistoricalUnitObj(tuni).HisVarCount
            game.Data.HistoricalUnitObj(tuni).HisVarType(e) = game.Data.HistoricalUnitObj(nuni).HisVarType(e)
            game.Data.HistoricalUnitObj(tuni).HisVarValue(e) = game.Data.HistoricalUnitObj(nuni).HisVarValue(e)
            game.Data.HistoricalUnitObj(tuni).HisVarNato(e) = game.Data.HistoricalUnitObj(nuni).HisVarNato(e)
            game.Data.HistoricalUnitObj(tuni).HisVarSmall(e) = game.Data.HistoricalUnitObj(nuni).HisVarSmall(e)
        Next e

        ' Runs after OverdrawFileName and CommanderFileName have been replaced, so the sprites are
        ' loaded from the new files.
        game.Data.HistoricalUnitObj(tuni).LoadSprites()
    End Sub

    ''' <summary>
    ''' x and y give a hex on EventMap, slot is an AreaCode index, and reg is a regime. The work is
    ''' done only when that hex's owner counts as allied or self for reg.
    ''' </summary>
    Sub ExecSetSupplyMatrix(ByVal x As Integer, ByVal y As Integer, ByVal slot As Integer, ByVal reg As Integer, ByVal datastring As String)
        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, reg, False) = True Then
            ' Fills EditObj.TempValue for EventMap, using the regime and RuleVar values as
            ' arguments. The loop below reads that array as the result.
            game.HandyFunctionsObj.MakeMovePrediction2(reg, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), x, y, game.EditObj.EventMap, True, True, True, True, True, True, False, False, False, False, True, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
            Dim a, b As Integer
            For a = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For b = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    ' Keeps the smaller of the stored slot value and the prediction, so repeated
                    ' calls from several hexes combine into the lowest value per hex.
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(a, b).AreaCode(slot) > game.EditObj.TempValue(game.EditObj.EventMap).Value(a, b) Then game.Data.MapObj(game.EditObj.EventMap).HexObj(a, b).AreaCode(slot) = game.EditObj.TempValue(game.EditObj.EventMap).Value(a, b)
                Next b
            Next a
        End If
    End Sub

    ''' <summary>
    ''' The regime comes from the owner of hex (x, y) on map 0, and an unowned hex ends the call.
    ''' movetype is passed through, and the fixed 9999 takes the place of the rule value used in
    ''' ExecSetSupplyMatrix.
    ''' </summary>
    Sub ExecSetMoveMatrix(ByVal x As Integer, ByVal y As Integer, ByVal slot As Integer, ByVal movetype As Integer, ByVal datastring As String)
        Dim regnr As Integer = game.Data.MapObj(0).HexObj(x, y).Regime
        If regnr = -1 Then Exit Sub
        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, regnr, False) = True Then
            game.HandyFunctionsObj.MakeMovePrediction2(regnr, movetype, 99, 9999, x, y, game.EditObj.EventMap, True, True, False, True, True, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
            Dim a, b As Integer
            For a = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For b = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(a, b).AreaCode(slot) > game.EditObj.TempValue(game.EditObj.EventMap).Value(a, b) Then game.Data.MapObj(game.EditObj.EventMap).HexObj(a, b).AreaCode(slot) = game.EditObj.TempValue(game.EditObj.EventMap).Value(a, b)
                Next b
            Next a
        End If
    End Sub

    ''' <summary>
    ''' Spreads each hex's positive value in the slot to its six neighbours as that value minus 1,
    ''' whenever the neighbour holds less. Full map passes repeat until a pass changes nothing.
    ''' Example: a lone 5 in a zero slot yields rings of 4, 3, 2 and 1; a hex holding 1 offers 0,
    ''' which does not beat an existing 0.
    ''' </summary>
    Sub ExecSetMatrix(ByVal slot As Integer, ByVal op As Integer, ByVal disallowsea As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim x, y, cou As Integer
        Dim es As Integer = 1
        ' The loop ends because values only rise and can never exceed the largest starting value.
        While es = 1
            es = 0
            For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    Dim oldv As Integer = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).AreaCode(slot)
                    If oldv > 0 Then
                        For cou = 1 To 6
                            Dim tcoord As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, cou)
                            If tcoord.onmap = True Then 'on map
                                ' With disallowsea above 0, spreading is blocked into any hex
                                ' whose map 0 landscape type is sea. Values still spread out of
                                ' sea hexes that already hold a value.
                                If disallowsea <= 0 Or Not game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).LandscapeType).IsSea Then 'not sea
                                    Dim tv2 As Integer = game.Data.MapObj(game.EditObj.EventMap).HexObj(tcoord.x, tcoord.y).AreaCode(slot)
                                    Dim tv3 As Integer = oldv
                                    tv3 -= 1
                                    If tv3 > tv2 Then
                                        game.Data.MapObj(game.EditObj.EventMap).HexObj(tcoord.x, tcoord.y).AreaCode(slot) = tv3
                                        es = 1
                                    End If
                                End If
                            End If
                        Next cou
                    End If
                Next y
            Next x

        End While
    End Sub

    ''' <summary>
    ''' Sets the slot on every hex of EventMap to v. Because the matrix setters only lower values,
    ''' this establishes the starting ceiling they work down from.
    ''' </summary>
    Sub ExecClearMatrix(ByVal slot As Integer, ByVal v As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim a, b As Integer
        For a = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For b = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                game.Data.MapObj(game.EditObj.EventMap).HexObj(a, b).AreaCode(slot) = v
            Next b
        Next a
    End Sub

    ''' <summary>
    ''' Stores reg2 as the UberRegime of regime reg, without checking either index.
    ''' </summary>
    Sub ExecSetUnterRegime(ByVal reg As Integer, ByVal reg2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.Data.RegimeObj(reg).UberRegime = reg2
    End Sub

    ''' <summary>
    ''' Records the given hex together with the current EventMap in the editor's Area fields.
    ''' </summary>
    Sub ExecSetCardXY(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.EditObj.AreaX = x
        game.EditObj.AreaY = y
        game.EditObj.AreaMap = game.EditObj.EventMap
    End Sub

    ''' <summary>
    ''' Empties both label texts and the small label, and resets their types to 0, on every hex of
    ''' EventMap.
    ''' </summary>
    Sub ExecClearAllLabels(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim a, b As Integer
        For a = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For b = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                game.Data.MapObj(game.EditObj.EventMap).HexObj(a, b).LabelText1 = ""
                game.Data.MapObj(game.EditObj.EventMap).HexObj(a, b).LabelText2 = ""
                game.Data.MapObj(game.EditObj.EventMap).HexObj(a, b).LabelType1 = 0
                game.Data.MapObj(game.EditObj.EventMap).HexObj(a, b).LabelType2 = 0
                game.Data.MapObj(game.EditObj.EventMap).HexObj(a, b).SmallLabel = ""
                game.Data.MapObj(game.EditObj.EventMap).HexObj(a, b).SmallLabelType = 0
            Next b
        Next a
    End Sub

    ''' <summary>
    ''' dat1 filters on SpecialType and dat2 on SpecialSprite, with -1 matching anything; matching
    ''' hexes get -1 in both fields. Example: dat1 -1 with dat2 3 clears every hex whose sprite is
    ''' 3, whatever its type.
    ''' </summary>
    Sub ExecClearSpecialTypes(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim x, y, m1, m2 As Integer
        For x = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For y = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                m1 = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType
                m2 = game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite
                If dat1 = -1 Or m1 = dat1 Then
                    If dat2 = -1 Or m2 = dat2 Then
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialType = -1
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).SpecialSprite = -1
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes y into EditObj.RemoveReinforce at index x, with no bounds check.
    ''' </summary>
    Sub ExecRemoveTroopsFromHistorical(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.EditObj.RemoveReinforce(x) = y
    End Sub

    ''' <summary>
    ''' Sets NameCounter of the historical unit with ID dat1 to dat2; an unknown ID does nothing.
    ''' </summary>
    Sub ExecSetHistoricalCounter(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim futype As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If futype = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(futype).NameCounter = dat2
    End Sub

    ''' <summary>
    ''' The second and third parameters are strings here, carrying the new Name and CounterString.
    ''' </summary>
    Sub ExecSetHistoricalName(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As String, ByVal dat4 As Integer, ByVal datastring As String)
        Dim futype As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If futype = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(futype).Name = dat2
        game.Data.HistoricalUnitObj(futype).CounterString = dat3
    End Sub

    ''' <summary>
    ''' Sets SmallGfx of the historical unit with ID dat1 to dat2; an unknown ID does nothing.
    ''' </summary>
    Sub ExecSetHistoricalSmallGfx(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim futype As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If futype = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(futype).SmallGfx = dat2
    End Sub

    ''' <summary>
    ''' slot indexes LocObj, and an empty item list is created on first use. For an item already
    ''' present, mode 0 or below adds qty (a negative qty subtracts, with no floor), mode 1
    ''' overwrites, and higher modes change nothing. Example: weight 10 with qty 5 becomes 15 in
    ''' mode 0 and 5 in mode 1.
    ''' </summary>
    Sub ExecSetLocationItem(ByVal slot As Integer, ByVal id As Integer, ByVal qty As Integer, ByVal mode As Integer, ByVal datastring As String)
        If IsNothing(game.Data.LocObj(slot).items) = True Then game.Data.LocObj(slot).items = New ItemList
        Dim tnr As Integer = game.Data.LocObj(slot).items.list.FindNr(id, -1, -1, -1, -1, -1)
        If tnr > -1 Then
            If mode < 1 Then
                game.Data.LocObj(slot).items.list.Weight(tnr) += qty
            End If
            If mode = 1 Then game.Data.LocObj(slot).items.list.Weight(tnr) = qty
        Else
            ' A missing item is added with weight qty whatever the mode.
            game.Data.LocObj(slot).items.list.Add(id, qty, 0, 0, 0, 0, 0, True, False)
        End If

    End Sub

    ''' <summary>
    ''' Same find, add and overwrite rules as ExecSetLocationItem, applied to the item list of the
    ''' unit at index slot.
    ''' </summary>
    Sub ExecSetUnitItem(ByVal slot As Integer, ByVal id As Integer, ByVal qty As Integer, ByVal mode As Integer, ByVal datastring As String)
        If IsNothing(game.Data.UnitObj(slot).items) = True Then game.Data.UnitObj(slot).items = New ItemList
        Dim tnr As Integer = game.Data.UnitObj(slot).items.list.FindNr(id, -1, -1, -1, -1, -1)
        If tnr > -1 Then
            If mode < 1 Then
                game.Data.UnitObj(slot).items.list.Weight(tnr) += qty
            End If
            If mode = 1 Then game.Data.UnitObj(slot).items.list.Weight(tnr) = qty
        Else
            game.Data.UnitObj(slot).items.list.Add(id, qty, 0, 0, 0, 0, 0, True, False)
        End If

    End Sub

    ''' <summary>
    ''' Writes one stat to every subformation listed in unit dat1. statNr picks the stat from 1 to
    ''' 5, and any other number changes nothing.
    ''' </summary>
    Sub ExecChangeUnitStat(ByVal dat1 As Integer, ByVal statNr As Integer, ByVal tValue As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim tUnit As Integer = dat1
        If tUnit = -1 Then Exit Sub
        ' A value below 1 aborts the call, so this action can never set a stat to zero.
        If tValue < 1 Then Exit Sub
        ' Stat 2 is capped at 500 and the others at 100. Example: tValue 800 becomes 500 for
        ' statNr 2 and 100 for statNr 3.
        If Not statNr = 2 And tValue > 100 Then tValue = 100
        If statNr = 2 And tValue > 500 Then tValue = 500
        Dim a As Integer
        For a = 0 To game.Data.UnitObj(tUnit).SFCount
            Dim tsf As Integer = game.Data.UnitObj(tUnit).SFList(a)
            If statNr = 1 Then game.Data.SFObj(tsf).Rdn = tValue
            If statNr = 2 Then game.Data.SFObj(tsf).CurrentEntrench = tValue
            If statNr = 3 Then game.Data.SFObj(tsf).Mor = tValue
            If statNr = 4 Then game.Data.SFObj(tsf).Xp = tValue
            If statNr = 5 Then game.Data.SFObj(tsf).Vigor = tValue
        Next a
    End Sub

    ''' <summary>
    ''' Sets TempRegime of the historical unit with ID dat1 to dat2; an unknown ID does nothing.
    ''' </summary>
    Sub ExecSetHistoricalRegime(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim futype As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If futype = -1 Then Exit Sub
        game.Data.HistoricalUnitObj(futype).TempRegime = dat2
    End Sub

End Class
