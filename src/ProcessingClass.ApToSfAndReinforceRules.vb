' Runs the current regime's per-turn supply step and holds helpers that pick subformations for
' automatic reinforcement. ApToSf first charges each unit's supply use against its own store, or
' against the store of the unit it is on board. It then moves each subformation's readiness up or
' down by how much of its basic need was met. A second pass sets action points and experience from
' that readiness and the unit's SupplyConsume, and MaximumHQSuppliesRule then trims oversized
' stores. The reinforcement functions only read unit data, and AddPLog appends to the shared plog
' array.
Imports IrrKlang
Imports System.Math

Partial Public Class ProcessingClass
    Sub ApToSf()
        ' When rule variable 434 is positive, the whole step is handed to
        ' ApToSf_SimplifiedSupplyRules, and none of the code below runs, including the AP pass and
        ' the HQ supply cap.
        If game.Data.RuleVar(434) > 0 Then
            ApToSf_SimplifiedSupplyRules()
            Exit Sub
        End If

        Dim TotalSupplyNeed, z, SupplyFound, SupplyNeed, unr, sfnr, p, typ, SupplyAuto As Integer
        Dim SupplyRatio, HexSupRat, SupplyAvailable, TotalSupplyGet, rdn As Single
        Dim SupplyUsed, SupplyThreshold, SupplyReduce, InfraDamage, Learn As Integer

        If game.Data.UnitCounter > -1 Then
            For unr = 0 To game.Data.UnitCounter
                If unr = 137 Then unr = unr
                ' Only non-predefined units of the regime whose turn it is are charged. The second
                ' pass below does not check PreDef.
                If game.Data.UnitObj(unr).Regime = game.Data.Turn And game.Data.UnitObj(unr).PreDef <= -1 Then
                    ' Given units, or any unit when rule 333 is nonzero, skip consumption and get
                    ' SupplyConsume 100, so their AP then comes from readiness and a full supply
                    ' term.
                    If game.Data.RuleVar(333) = 0 And Not game.Data.UnitObj(unr).UnitIsGiven Then
                        game.Data.UnitObj(unr).LastAP = -1

                        SupplyUsed = 0

                        TotalSupplyNeed = 0
                        If unr = 154 Then unr = unr
                        If game.Data.UnitObj(unr).SFCount > -1 Then
                            For sfnr = 0 To game.Data.UnitObj(unr).SFCount
                                z = game.Data.UnitObj(unr).SFList(sfnr)
                                If 0 > game.Data.SFObj(z).Rdn Then game.Data.SFObj(z).Rdn = 0
                                If 0 > game.Data.SFObj(z).Ap Then game.Data.SFObj(z).Ap = 0
                                typ = game.Data.SFObj(z).Type
                                p = game.Data.SFObj(z).Qty

                                ' The basic need is half of BasicSupplyNeed per item times
                                ' quantity, rounded to an integer when it is added to the total.
                                ' For example, need 3 and Qty 5 adds 7.5, which rounds to 8.
                                TotalSupplyNeed += (game.Data.SFTypeObj(typ).BasicSupplyNeed / 2) * p
                                ' This checks the running total, not the single subformation, so a
                                ' positive need can only lift the total to 1 while nothing has
                                ' been added yet.
                                If game.Data.SFTypeObj(typ).BasicSupplyNeed > 0 And TotalSupplyNeed = 0 Then TotalSupplyNeed = 1
                                SupplyNeed = game.HandyFunctionsObj.SFSupplyUse(z)
                                SupplyUsed += SupplyNeed
                            Next
                            ' The store that pays is the unit's own when OnBoard is -1, and
                            ' otherwise the carrier unit's. Both branches compute the same two
                            ' ratios.
                            If game.Data.UnitObj(unr).OnBoard = -1 Then
                                If SupplyUsed > game.Data.UnitObj(unr).Supply Then
                                    SupplyRatio = game.Data.UnitObj(unr).Supply / SupplyUsed
                                Else
                                    SupplyRatio = 1
                                End If
                                ' HexSupRat is the share of demand above the basic need that the
                                ' store still covers. For example, used 100, need 40 and store 70
                                ' give (70-40)/(100-40)=0.5. A store at or below the need gives 0,
                                ' and demand within the need gives 1.
                                If SupplyUsed > TotalSupplyNeed Then
                                    If TotalSupplyNeed < game.Data.UnitObj(unr).Supply Then
                                        HexSupRat = (game.Data.UnitObj(unr).Supply - TotalSupplyNeed) / (SupplyUsed - TotalSupplyNeed)
                                        If HexSupRat > 1 Then HexSupRat = 1
                                    Else
                                        HexSupRat = 0
                                    End If
                                Else
                                    HexSupRat = 1
                                End If
                            Else
                                If SupplyUsed > game.Data.UnitObj(game.Data.UnitObj(unr).OnBoard).Supply Then
                                    SupplyRatio = game.Data.UnitObj(game.Data.UnitObj(unr).OnBoard).Supply / SupplyUsed
                                Else
                                    SupplyRatio = 1
                                End If
                                If SupplyUsed > TotalSupplyNeed Then
                                    If TotalSupplyNeed < game.Data.UnitObj(game.Data.UnitObj(unr).OnBoard).Supply Then
                                        HexSupRat = (game.Data.UnitObj(game.Data.UnitObj(unr).OnBoard).Supply - TotalSupplyNeed) / (SupplyUsed - TotalSupplyNeed)
                                        If HexSupRat > 1 Then HexSupRat = 1
                                    Else
                                        HexSupRat = 0
                                    End If
                                Else
                                    HexSupRat = 1
                                End If
                            End If
                        End If
                        If unr = 65 Then SupplyFound = 1
                        SupplyFound = 0
                        SupplyAuto = 0
                        TotalSupplyGet = 0
                        If game.Data.UnitObj(unr).SFCount > -1 Then

                            For sfnr = 0 To game.Data.UnitObj(unr).SFCount
                                z = game.Data.UnitObj(unr).SFList(sfnr)
                                typ = game.Data.SFObj(z).Type
                                p = game.Data.SFObj(z).Qty
                                SupplyNeed = game.HandyFunctionsObj.SFSupplyUse(z)
                                ' SupplyThreshold holds the subformation's actual demand, and
                                ' SupplyNeed is then reset to its basic need for the shortfall
                                ' test.
                                SupplyThreshold = SupplyNeed
                                SupplyNeed = (game.Data.SFTypeObj(typ).BasicSupplyNeed / 2) * p
                                If game.Data.SFTypeObj(typ).BasicSupplyNeed > 0 And SupplyNeed = 0 Then SupplyNeed = 1

                                SupplyRatio = SupplyRatio
                                ' Demand is scaled by the unit-wide SupplyRatio and floored. When
                                ' the store is short, the sum over all subformations therefore
                                ' stays within the store that is charged below.
                                SupplyUsed = Int(SupplyThreshold * SupplyRatio)

                                If SupplyUsed >= SupplyNeed Then
                                    SupplyAvailable = 0
                                Else
                                    ' Despite the name, this is the unmet fraction of the basic
                                    ' need. For example, need 10 and 4 consumed give 0.6. It is 0
                                    ' once the need is covered.
                                    SupplyAvailable = 1 - SupplyUsed / SupplyNeed
                                End If
                                SupplyFound += p
                                SupplyAuto += SupplyUsed
                                TotalSupplyGet += p * SupplyAvailable
                                rdn = game.Data.SFObj(z).Rdn

                                SupplyReduce = game.Data.RuleVar(61)
                                SupplyReduce = CInt(SupplyReduce * SupplyAvailable)
                                ' Readiness drops by rule 61 percent times the shortfall, floored
                                ' at rule 60. With rule 61 at 20 and shortfall 0.6, the cut is 12
                                ' percent, so Rdn 80 becomes Int(70.4)=70.
                                game.Data.SFObj(z).Rdn = Int(game.Data.SFObj(z).Rdn * ((100 - SupplyReduce) / 100))
                                If game.Data.SFObj(z).Rdn < game.Data.RuleVar(60) Then game.Data.SFObj(z).Rdn = CInt(game.Data.RuleVar(60))
                                ' Only a fully covered basic need lets readiness rise. The gain is
                                ' rule 59 scaled by HexSupRat.
                                If SupplyAvailable = 0 Then
                                    SupplyReduce = CInt(game.Data.RuleVar(59) * HexSupRat)

                                    If game.Data.UnitObj(unr).x > -1 Then
                                        If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).x, game.Data.UnitObj(unr).y).LandscapeType).IsSea Then
                                            ' On land, the gain is cut by the square root of the
                                            ' hex's infrastructure damage, read as a percent
                                            ' capped at 90. For example, damage 400 gives 20, so
                                            ' the gain is multiplied by 0.8.
                                            InfraDamage = Int(Math.Sqrt(game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).x, game.Data.UnitObj(unr).y).DammageToInfra))
                                        End If
                                    Else
                                        InfraDamage = 0
                                    End If
                                    If InfraDamage > 90 Then InfraDamage = 90
                                    ' The damage reduction applies only on land hexes. On a sea
                                    ' hex the InfraDamage value is not used.
                                    If game.Data.UnitObj(unr).x > -1 AndAlso Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).x, game.Data.UnitObj(unr).y).LandscapeType).IsSea Then
                                        SupplyReduce = CInt(SupplyReduce * (1 - (InfraDamage / 100)))
                                    End If
                                    game.Data.SFObj(z).Rdn += SupplyReduce
                                    If game.Data.SFObj(z).Rdn > 100 Then
                                        game.Data.SFObj(z).Rdn = 100
                                    End If
                                End If

                                ' Stores are charged only while rule 814 is below 1. The charge
                                ' goes per subformation to the same store used for SupplyRatio.
                                If game.Data.RuleVar(814) < 1 Then
                                    If game.Data.UnitObj(unr).OnBoard = -1 Then
                                        game.Data.UnitObj(unr).Supply = game.Data.UnitObj(unr).Supply - SupplyUsed
                                    Else
                                        game.Data.UnitObj(game.Data.UnitObj(unr).OnBoard).Supply = game.Data.UnitObj(game.Data.UnitObj(unr).OnBoard).Supply - SupplyUsed
                                    End If
                                End If
                            Next
                            If SupplyFound > 0 Then
                                ' This gives the quantity-weighted mean shortfall. For example,
                                ' qty 3 at 0 and qty 1 at 0.6 give 0.6/4=0.15, so SupplyConsume is
                                ' 85, the percent of basic need met.
                                TotalSupplyGet = TotalSupplyGet / SupplyFound

                                game.Data.UnitObj(unr).SupplyConsume = CInt(100 * (1 - TotalSupplyGet))
                            Else
                                game.Data.UnitObj(unr).SupplyConsume = 0
                            End If
                            ' MaxReadinessRule runs only after all of this unit's readiness
                            ' changes and store charges are done.
                            MaxReadinessRule(unr)
                        End If
                    Else
                        game.Data.UnitObj(unr).SupplyConsume = 100
                    End If
                End If
            Next
        End If
        If game.Data.UnitCounter > -1 Then
            For unr = 0 To game.Data.UnitCounter

                ' The second pass covers every non-given unit of the regime, predefined ones
                ' included, and reads the SupplyConsume set above.
                If game.Data.UnitObj(unr).Regime = game.Data.Turn AndAlso Not game.Data.UnitObj(unr).UnitIsGiven AndAlso game.Data.UnitObj(unr).SFCount > -1 Then
                    For sfnr = 0 To game.Data.UnitObj(unr).SFCount
                        z = game.Data.UnitObj(unr).SFList(sfnr)
                        ' AP is the average of readiness and SupplyConsume, capped at 100 before
                        ' ApMod is applied. For example, Rdn 70 and SupplyConsume 85 give
                        ' Int(77.5)=77.
                        game.Data.SFObj(z).Ap = Int(game.Data.SFObj(z).Rdn * 0.5 + game.Data.UnitObj(unr).SupplyConsume * 0.5)
                        If game.Data.SFObj(z).Ap > 100 Then game.Data.SFObj(z).Ap = 100
                        game.Data.SFObj(z).Ap *= game.Data.SFTypeObj(game.Data.SFObj(z).Type).ApMod

                        Learn = game.HandyFunctionsObj.GetSfEPGrowth(z)
                        ' Experience grows by GetSfEPGrowth scaled by AP/100 and is capped at that
                        ' growth times rule 42. The AP floor below is applied after this, so it
                        ' does not add experience.
                        game.Data.SFObj(z).EP += Learn * (game.Data.SFObj(z).Ap / 100)
                        If Learn * game.Data.RuleVar(42) < game.Data.SFObj(z).EP Then game.Data.SFObj(z).EP = Learn * game.Data.RuleVar(42)
                        ' Subformation types with Theater 1, and any subformation on a sea hex,
                        ' are raised to at least rule 44 AP.
                        If game.Data.UnitObj(unr).x >= 0 AndAlso (game.Data.SFTypeObj(game.Data.SFObj(z).Type).Theater = 1 Or game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).x, game.Data.UnitObj(unr).y).LandscapeType).IsSea) AndAlso game.Data.RuleVar(44) > game.Data.SFObj(z).Ap Then
                            game.Data.SFObj(z).Ap = CInt(game.Data.RuleVar(44))
                        End If
                        If game.Data.UnitObj(unr).SetAPToZero = 1 Then game.Data.SFObj(z).Ap = 0
                    Next
                End If
                ' The SetAPToZero flag is cleared for every unit each time, whatever its regime,
                ' after it has been honoured above.
                game.Data.UnitObj(unr).SetAPToZero = 0
            Next
        End If
        MaximumHQSuppliesRule()
    End Sub
    Sub MaximumHQSuppliesRule()
        Dim unr As Integer
        Dim diff As Integer
        ' Rule 336 equal to 1 caps every store of the current regime at UnitSupplyStore. Values
        ' above 100 allow some units a surplus. Any other value leaves stores as they are.
        If game.Data.RuleVar(336) = 1 Then
            For unr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(unr).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(unr).Supply > game.HandyFunctionsObj.UnitSupplyStore(unr, -1) Then
                        game.Data.UnitObj(unr).Supply = game.HandyFunctionsObj.UnitSupplyStore(unr, -1)
                    End If
                End If
            Next
        ElseIf game.Data.RuleVar(336) > 100 Then
            Dim IsSupplyHQ As Boolean
            For unr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(unr).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(unr).Supply > game.HandyFunctionsObj.UnitSupplyStore(unr, -1) Then
                        IsSupplyHQ = False
                        If game.Data.UnitObj(unr).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).Type = 8 Then IsSupplyHQ = True
                        ' Units with HQ -1, or whose historical entry has Type 8, may keep up to
                        ' rule 336 above their store size. For example, store 500, supply 800 and
                        ' rule 200 give diff 300, so 100 is removed and 700 remains. All other
                        ' units are cut to the store size.
                        If game.Data.UnitObj(unr).HQ = -1 Or IsSupplyHQ Then
                            diff = game.Data.UnitObj(unr).Supply - game.HandyFunctionsObj.UnitSupplyStore(unr, -1)
                            If diff > game.Data.RuleVar(336) Then
                                diff = CInt(diff - game.Data.RuleVar(336))
                                game.Data.UnitObj(unr).Supply -= diff
                            End If
                        Else
                            If game.Data.UnitObj(unr).Supply > game.HandyFunctionsObj.UnitSupplyStore(unr, -1) Then
                                game.Data.UnitObj(unr).Supply = game.HandyFunctionsObj.UnitSupplyStore(unr, -1)
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the first subformation in unr whose type's ReinforcementType matches typ and whose
    ''' move type and people both match. Only if there is none does it repeat the search with
    ''' ReinforcementType2. It returns -1 when neither search matches or when the unit has no
    ''' subformations.
    ''' </summary>
    Function AutoReinforce_UnitWillGive(ByVal unr As Integer, ByVal typ As Integer, ByVal movtyp As Integer, ByVal ppl As Integer) As Integer
        Dim j, sf, typ2, typ3, movtyp2, ppl2 As Integer


        For j = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(j)
            typ2 = game.Data.SFObj(sf).Type
            typ3 = game.Data.SFTypeObj(typ2).ReinforcementType
            movtyp2 = game.Data.SFObj(sf).MoveType
            ppl2 = game.Data.SFObj(sf).People

            If (typ = typ3 And movtyp = movtyp2 And ppl = ppl2) Then Return sf
        Next
        For j = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(j)
            typ2 = game.Data.SFObj(sf).Type
            typ3 = game.Data.SFTypeObj(typ2).ReinforcementType2
            movtyp2 = game.Data.SFObj(sf).MoveType
            ppl2 = game.Data.SFObj(sf).People
            If (typ = typ3 And movtyp = movtyp2 And ppl = ppl2) Then Return sf
        Next
        Return -1
    End Function
    Function AutoReinforce_HQwillGive(ByVal hq As Integer, ByVal unr As Integer, ByVal ideallist As SimpleList, ByVal typ As Integer, ByVal movtyp As Integer, ByVal ppl As Integer, ByVal secondaryPhase As Integer) As Integer
        Dim j, typ2, movtyp2, ppl2, sf As Integer
        Dim useit As Integer
        Dim weight As Integer
        Dim sl_needed As SimpleList
        Dim IDtoGive As SimpleList
        Dim NrToGive As SimpleList

        Dim average, movtyp_hq As Integer
        Dim TypesAdded As Integer
        Dim predef_transport As Integer
        Dim targetnumber As Integer


        ' A (typ, movtyp, ppl) combination that is not in ideallist yields -1 at once. Its Data3
        ' gives the target number of matching subformations, replaced by 99 when the receiving
        ' unit is an HQ.
        j = ideallist.FindNr(typ, movtyp, ppl, -1, -1, -1)
        If j = -1 Then Return -1

        sl_needed = New SimpleList
        IDtoGive = New SimpleList
        NrToGive = New SimpleList

        average = 999
        ' When Product is 6, each entry is weighted at most 1 per item, so weights follow quantity
        ' instead of PowerPts.
        If game.Data.Product = 6 Then average = 1

        j = ideallist.FindNr(typ, movtyp, ppl, -1, -1, -1)
        If j = -1 Then Return -1

        targetnumber = ideallist.Data3(j)

        If game.Data.UnitObj(unr).IsHQ Then targetnumber = 99
        For h = 0 To game.Data.UnitObj(unr).SFCount
            sf = game.Data.UnitObj(unr).SFList(h)
            typ2 = game.Data.SFObj(sf).Type
            j = game.Data.SFTypeObj(typ2).ReinforcementType
            movtyp2 = game.Data.SFObj(sf).MoveType
            ppl2 = game.Data.SFObj(sf).People
            ' sl_needed records the receiving unit's matches by primary reinforcement type only.
            ' TypesAdded counts matching subformation entries, not distinct types.
            If j = typ AndAlso movtyp2 = movtyp AndAlso ppl2 = ppl Then
                TypesAdded += 1
                sl_needed.Add(typ2, game.Data.SFObj(sf).Qty * Min(average, game.Data.SFTypeObj(typ2).PowerPts), 0, 0, 0, 0, 0, True, False)
            End If
        Next

        sl_needed.Sort()


        For h = 0 To game.Data.UnitObj(hq).SFCount
            sf = game.Data.UnitObj(hq).SFList(h)
            typ2 = game.Data.SFObj(sf).Type

            ' The HQ's candidates match on ReinforcementType or ReinforcementType2, chosen by
            ' secondaryPhase. Data1 keeps the subformation index that is returned.
            If secondaryPhase = 0 Then
                j = game.Data.SFTypeObj(typ2).ReinforcementType
            Else
                j = game.Data.SFTypeObj(typ2).ReinforcementType2
            End If
            movtyp2 = game.Data.SFObj(sf).MoveType
            ppl2 = game.Data.SFObj(sf).People
            If j = typ AndAlso movtyp2 = movtyp AndAlso ppl2 = ppl Then
                IDtoGive.Add(typ2, game.Data.SFObj(sf).Qty * Min(average, game.Data.SFTypeObj(typ2).PowerPts), sf, 0, 0, 0, 0, True, False)
            End If
        Next

        If InStr(game.Data.UnitObj(unr).Name, "***") > 0 Then unr = unr
        ' The weight filter applies only when one of rules 910 to 912 is set and the receiving
        ' unit has no air or navy subformation and is not an HQ.
        If (game.Data.RuleVar(910) > 0 Or game.Data.RuleVar(911) > 0 Or game.Data.RuleVar(912) > 0) AndAlso (Not game.HandyFunctionsObj.HasUnitAirSF(unr, False, False, False) And Not game.HandyFunctionsObj.HasUnitNavySF(unr) And Not game.Data.UnitObj(unr).IsHQ) Then
            Dim weight_total As Integer = 0
            Dim carryCapBelow As Integer = 1
            For sfh = 0 To game.Data.UnitObj(unr).SFCount
                sf = game.Data.UnitObj(unr).SFList(sfh)
                ' typ is reused as a loop variable here, and the parameter's value is not read
                ' after this point.
                typ = game.Data.SFObj(sf).Type

                carryCapBelow = 1
                If game.Data.RuleVar(910) = game.Data.SFTypeObj(typ).MoveType Then carryCapBelow = 0
                If game.Data.RuleVar(911) = game.Data.SFTypeObj(typ).MoveType Then carryCapBelow = 0
                If game.Data.RuleVar(912) = game.Data.SFTypeObj(typ).MoveType Then carryCapBelow = 0
                If game.Data.SFTypeObj(typ).CarryCap > 0 Then carryCapBelow = 0

                ' Only subformations that carry nothing count toward the load. Those with CarryCap
                ' above 0, or with a move type equal to rule 910, 911 or 912, are left out.
                If carryCapBelow = 1 Then
                    weight_total += (game.Data.SFTypeObj(typ).Weight * game.Data.SFObj(sf).Qty)
                End If
            Next

            movtyp_hq = game.HandyFunctionsObj.GetMoveType(unr)
            Dim ValueCarryCapPts As Integer = 0
            ' ValueCarryCapPts is the carry capacity of the predefined unit linked to the
            ' historical sub-part. It stays 0 when there is no link.
            If game.Data.UnitObj(unr).Historical > -1 AndAlso game.Data.UnitObj(unr).HistoricalSubPart > -1 Then
                predef_transport = game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).SubParts(game.Data.UnitObj(unr).HistoricalSubPart)
                If predef_transport > -1 Then
                    predef_transport = game.HandyFunctionsObj.GetPreDef(predef_transport)
                    ValueCarryCapPts = game.HandyFunctionsObj.GetCarryCapPts(predef_transport, 0)
                End If
            End If

            weight = game.HandyFunctionsObj.GetCarryCapPts(unr, 0)
            If IDtoGive.Counter > -1 Then
                ' The list is walked backwards so that RemoveNr does not shift entries not yet
                ' visited.
                For sfh = IDtoGive.Counter To 0 Step -1
                    typ2 = IDtoGive.Id(sfh)
                    ' A candidate is dropped only if one more of it would overload the unit's own
                    ' capacity, the linked template carries more than the unit, and the candidate
                    ' is not itself a transport type.
                    If weight_total + game.Data.SFTypeObj(typ2).Weight > weight AndAlso ValueCarryCapPts > weight Then

                        carryCapBelow = 1
                        If predef_transport > -1 AndAlso game.HandyFunctionsObj.GetMoveType(predef_transport) = game.Data.SFTypeObj(typ2).MoveType Then carryCapBelow = 0
                        If game.Data.RuleVar(910) = game.Data.SFTypeObj(typ2).MoveType Then carryCapBelow = 0
                        If game.Data.RuleVar(911) = game.Data.SFTypeObj(typ2).MoveType Then carryCapBelow = 0
                        If game.Data.RuleVar(912) = game.Data.SFTypeObj(typ2).MoveType Then carryCapBelow = 0

                        If carryCapBelow = 1 Then IDtoGive.RemoveNr(sfh)
                    End If
                Next
            End If
        End If

        IDtoGive.Sort()

        useit = 1


        ' Below the target count, an HQ subformation of a type the unit lacks is chosen first.
        If targetnumber > TypesAdded Then
            For h = IDtoGive.Counter To 0 Step -1
                'Find the SF in the HQ that only exists in the HQ
                If sl_needed.FindNr(IDtoGive.Id(h), -1, -1, -1, -1, -1) = -1 Then Return IDtoGive.Data1(h)
            Next
        End If

        ' useit is always 1 here, so the next choice is an HQ subformation of a type already in
        ' the unit, taken in sl_needed order.
        If useit = 1 Then
            For i = 0 To sl_needed.Counter
                For h = IDtoGive.Counter To 0 Step -1
                    If IDtoGive.Id(h) = sl_needed.Id(i) Then
                        'Find the SF in the HQ that already exists in the UNIT
                        Return IDtoGive.Data1(h)
                    End If
                Next
            Next
        End If
        ' This is reached only when no HQ candidate shares a type with the unit, so any remaining
        ' candidate is returned.
        For h = IDtoGive.Counter To 0 Step -1
            'Find the SF in the HQ that only exists in the HQ
            If sl_needed.FindNr(IDtoGive.Id(h), -1, -1, -1, -1, -1) = -1 Then Return IDtoGive.Data1(h)
        Next

        ' With no candidate, an HQ receiver holding at most seven subformations gets -1, and every
        ' other case gets -2.
        If game.Data.UnitObj(unr).SFCount < 7 AndAlso game.Data.UnitObj(unr).IsHQ Then Return -1
        Return -2
    End Function
    Sub AddPLog(ByVal s As String)
        ' plog grows by one slot per call through ReDim Preserve, which copies the array each
        ' time. plogcounter is the last used index.
        plogcounter += 1
        ReDim Preserve plog(plogcounter)
        plog(plogcounter) = s
    End Sub
End Class
