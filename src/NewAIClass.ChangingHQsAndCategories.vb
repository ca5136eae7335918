' Reassigns which headquarters the units of the regime whose turn it is report to, and computes
' two values per unit for the AI: a combat power estimate and a temporary category. ChangingHQs
' makes three passes over game.Data.UnitObj. First, HQs short of supply look for a better-stocked
' HQ one group tier up; second, short-supplied ordinary units look for any reachable HQ; third,
' units with no HQ, or with an HQ outside their AI group, get one from their group or their
' neighbours. Distances come from MakeMovePrediction2, which writes them into
' game.EditObj.TempValue(0), so each distance lookup must come after the prediction run from the
' unit it concerns. GetUnitPower passes each subformation's quantity times power points through a
' chain of multiplicative modifiers and returns a whole number, and MakeTempCategories stores a
' category code in TempCategory from the unit's AI role shares.
Option Strict Off
Option Explicit On
Partial Public Class NewAIClass

    ''' <summary>
    ''' Only changes the HQ field of units owned by game.Data.Turn and never moves units; alllog
    ''' only controls whether AddLog records each decision.
    ''' </summary>
    Sub ChangingHQs(ByVal alllog As Boolean)
        Dim hexdistlimit As Object
        Dim z4 As Integer
        Dim z5 As Integer
        Dim z As Integer
        Dim tt As Integer
        Dim i As Integer
        Dim j As Integer
        Dim Dist As Object
        Dim u As Integer
        Dim x As Integer

        ' Counts, per unit index, how many units name that unit as their HQ; it is reallocated
        ' empty for each headquarter-less unit in the third pass.
        Dim trackunit(game.Data.UnitCounter) As Integer
        Dim HQDist2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Object 'to save hq distance to all hexes in temp o2

        If alllog = True Then AddLog("CHANGING HQS")
        If alllog = True Then AddLog("")

        ' 9999 marks a hex as not yet reached, so the minimum merge below keeps any real distance
        ' found from the regime's slot positions.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                HQDist2(i, j) = 9999
            Next
        Next

        ' RuleVar(335) is a base index into RegimeSlot holding four groups of four slots; for
        ' group z4 the slots at base+z4*4 and base+1+z4*4 are used as x and y, and the group is
        ' used only when the slot at base+3+z4*4 is positive.
        If game.Data.RuleVar(335) > 0 Then
            For z4 = 0 To 3
                If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 3 + z4 * 4) > 0 Then
                    If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + z4 * 4) > -1 Then
                        Dim tempa As Integer = AreaMatrixWide(game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + z4 * 4), game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + z4 * 4))
                        Dim tempx As Integer = game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + z4 * 4)
                        Dim tempy As Integer = game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + z4 * 4)

                        ' The prediction starts from (tempx, tempy) on map 0 with RuleVar(3) as
                        ' its range and fills TempValue(0) with per-hex values read below.
                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), tempx, tempy, 0, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)

                    End If

                    ' Keeps the smallest value seen across all used slot groups, so each hex ends
                    ' up holding its distance to the nearest of those positions.
                    For i = 0 To game.Data.MapObj(0).MapWidth
                        For j = 0 To game.Data.MapObj(0).MapHeight
                            If game.EditObj.TempValue(0).Value(i, j) < HQDist2(i, j) Then
                                HQDist2(i, j) = game.EditObj.TempValue(0).Value(i, j)
                            End If
                        Next
                    Next
                End If
            Next
        End If

        'first lets pick headquarters for HQs, groupnumber 7,6,5
        For z = 7 To 5 Step -1
            ' Tiers are handled from 7 down to 5, and an HQ of tier z only considers candidate HQs
            ' of tier z+1, so a tier-7 HQ looks at tier-8 HQs, and so on.
            For u = 0 To game.Data.UnitCounter
                ' Only non-predefined HQ units of the current regime that are on the map (x > -1)
                ' take part.
                If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).IsHQ = True Then
                    If game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).x > -1 And game.Data.UnitObj(u).PreDef = -1 Then

                        If GroupType(game.Data.UnitObj(u).AIGroup) = z Then
                            ' An HQ qualifies when it received less supply than it required, or
                            ' when its requirement is zero.
                            If game.Data.UnitObj(u).SupplyInReq > game.Data.UnitObj(u).SupplyIn Or game.Data.UnitObj(u).SupplyInReq = 0 Then

                                ' The progress counter wraps back to 0 after passing 100, so it
                                ' cycles as a busy indicator rather than measuring completion.
                                game.EditObj.AIProgressNow += 1
                                If game.EditObj.AIProgressNow > 100 Then game.EditObj.AIProgressNow = 0

                                ' A unit with no HQ keeps hindex at -1 and goes straight to the
                                ' replacement search.
                                Dim hindex As Integer = game.Data.UnitObj(u).HQ

                                'ok first find the next hq in line, regardless of supply
                                If hindex > -1 Then
                                    ' When RuleVar(887) is positive, hindex is forced to 0, so HQs
                                    ' that already have a superior are never reassigned in this
                                    ' pass and no prediction is run.
                                    If game.Data.RuleVar(887) > 0 Then
                                        hindex = 0
                                    Else
                                        ' Runs the prediction from this HQ's own hex, so
                                        ' TempValue(0) at the superior HQ's hex gives the distance
                                        ' between them, as read on the next line.
                                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), game.Data.UnitObj(u).x, game.Data.UnitObj(u).Y, game.Data.UnitObj(u).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                                        ' hindex -2 means the current HQ lies beyond RuleVar(3)
                                        ' or off the map, and the search below widens to that
                                        ' range. -1 means it lies only beyond RuleVar(52), and the
                                        ' search stays within RuleVar(51). Any value of 0 or more
                                        ' leaves the HQ unchanged.
                                        If game.Data.UnitObj(hindex).x = -1 OrElse game.EditObj.TempValue(0).Value(game.Data.UnitObj(hindex).x, game.Data.UnitObj(hindex).Y) > game.Data.RuleVar(3) Then hindex = -2 Else If game.EditObj.TempValue(0).Value(game.Data.UnitObj(hindex).x, game.Data.UnitObj(hindex).Y) > game.Data.RuleVar(52) Then hindex = -1
                                    End If
                                End If


                                ' Example with RuleVar(52)=30 and RuleVar(3)=60: a superior HQ at
                                ' distance 45 gives hindex -1 and a search limited to RuleVar(51);
                                ' at 70 it gives -2 and the limit widens to RuleVar(3).
                                If hindex < 0 Then
                                    'ok this hq has trouble getting supply, lets look for a better hq, with a stock comparable to its reserve
                                    If alllog = True Then AddLog("HQ " & game.Data.UnitObj(u).Name & " has trouble receiving supply.")

                                    Dim traintrainhq As Integer = -1
                                    Dim traintrainhqnum As Integer = -1
                                    Dim bestdistance As Single = 9999
                                    ' Scans every unit for the nearest acceptable HQ, keeping the
                                    ' smallest distance seen in bestdistance; among equal
                                    ' distances the first one found wins.
                                    For tt = 0 To game.Data.UnitCounter
                                        If game.Data.UnitObj(tt).PreDef = -1 And game.Data.UnitObj(tt).IsHQ = True Then
                                            If game.Data.UnitObj(tt).Regime = game.Data.Turn And game.Data.UnitObj(tt).x > -1 And game.Data.UnitObj(tt).PreDef = -1 Then
                                                ' A candidate must hold more than half of its own
                                                ' supply requirement and belong to the tier directly
                                                ' above, so u itself can never be picked here.
                                                If game.Data.UnitObj(tt).SupplyIn > game.Data.UnitObj(tt).SupplyInReq / 2 And GroupType(game.Data.UnitObj(tt).AIGroup) = z + 1 Then  'only hqs with good supplystock
                                                    ' Because And binds tighter than Or, this reads as
                                                    ' (within RuleVar(51), or hindex is -2 and within
                                                    ' RuleVar(3)) and closer than the best so far; with
                                                    ' RuleVar(51)=20 and RuleVar(3)=60, a candidate at
                                                    ' 35 counts only when hindex is -2.
                                                    If (game.EditObj.TempValue(0).Value(game.Data.UnitObj(tt).x, game.Data.UnitObj(tt).Y) <= game.Data.RuleVar(51) Or hindex = -2 And game.EditObj.TempValue(0).Value(game.Data.UnitObj(tt).x, game.Data.UnitObj(tt).Y) <= game.Data.RuleVar(3)) And game.EditObj.TempValue(0).Value(game.Data.UnitObj(tt).x, game.Data.UnitObj(tt).Y) < bestdistance Then
                                                        traintrainhq = tt
                                                        bestdistance = game.EditObj.TempValue(0).Value(game.Data.UnitObj(tt).x, game.Data.UnitObj(tt).Y)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next

                                    ' With no candidate, bestdistance stays at 9999, so the HQ
                                    ' keeps its old superior unless RuleVar(3) is larger than
                                    ' that.
                                    If bestdistance < game.Data.RuleVar(3) Then
                                        'ok change headquarters
                                        If (alllog = True And game.Data.UnitObj(u).hq > -1) Then AddLog("old HQ was = " & game.Data.UnitObj(game.Data.UnitObj(u).hq).Name)
                                        game.Data.UnitObj(u).HQ = traintrainhq
                                        If (alllog = True And traintrainhq > -1) Then AddLog("new HQ assigned is = " & game.Data.UnitObj(traintrainhq).Name)
                                    ElseIf alllog = True Then
                                        AddLog("no better hq found.")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next

        ' Second pass, for ordinary units: the same test on the current HQ and the same nearest-HQ
        ' search, without the tier and stock filters on candidates.
        For u = 0 To game.Data.UnitCounter
            ' Skipped in round 1 and for units with no AI group (AIGroup -1).
            If game.Data.Round > 1 And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).IsHQ = False Then
                If game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).x > -1 And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).AIGroup > -1 Then
                    ' Unlike the HQ pass, supply must be strictly short, and only units whose
                    ' group type is 5 or lower are checked.
                    If game.Data.UnitObj(u).SupplyInReq > game.Data.UnitObj(u).SupplyIn And GroupType(game.Data.UnitObj(u).AIGroup) <= 5 Then
                        Dim hindex As Integer = game.Data.UnitObj(u).HQ

                        game.EditObj.AIProgressNow += 1
                        If game.EditObj.AIProgressNow > 100 Then game.EditObj.AIProgressNow = 0

                        'ok first find the next hq in line, regardless of supply
                        If hindex > -1 Then
                            If game.Data.RuleVar(887) > 0 Then
                                hindex = 0
                            Else
                                ' The distances read next are measured from this unit's hex, so
                                ' the HQ check reflects this unit's own route to its HQ.
                                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), game.Data.UnitObj(u).x, game.Data.UnitObj(u).Y, game.Data.UnitObj(u).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                                ' Same classification as for HQs: -2 when the HQ is off the map or
                                ' beyond RuleVar(3), -1 when it is only beyond RuleVar(52).
                                If game.Data.UnitObj(hindex).x = -1 OrElse game.EditObj.TempValue(0).Value(game.Data.UnitObj(hindex).x, game.Data.UnitObj(hindex).Y) > game.Data.RuleVar(3) Then hindex = -2 Else If game.EditObj.TempValue(0).Value(game.Data.UnitObj(hindex).x, game.Data.UnitObj(hindex).Y) > game.Data.RuleVar(52) Then hindex = -1
                            End If
                        End If

                        If hindex < 0 Then
                            'ok this unit has trouble getting supply, lets look for a better hq
                            If alllog = True Then AddLog("Unit " & game.Data.UnitObj(u).Name & " has trouble receiving supply.")

                            Dim traintrainhq As Integer = -1
                            Dim traintrainhqnum As Integer = -1
                            Dim bestdistance As Single = 9999
                            For tt = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(tt).PreDef = -1 And game.Data.UnitObj(tt).IsHQ = True Then
                                    If game.Data.UnitObj(tt).Regime = game.Data.Turn And game.Data.UnitObj(tt).x > -1 And game.Data.UnitObj(tt).PreDef = -1 Then
                                        ' Any on-map HQ of the regime qualifies here, whatever its
                                        ' tier or supply stock, as long as it passes the same
                                        ' distance limits.
                                        If (game.EditObj.TempValue(0).Value(game.Data.UnitObj(tt).x, game.Data.UnitObj(tt).Y) <= game.Data.RuleVar(51) Or hindex = -2 And game.EditObj.TempValue(0).Value(game.Data.UnitObj(tt).x, game.Data.UnitObj(tt).Y) <= game.Data.RuleVar(3)) And game.EditObj.TempValue(0).Value(game.Data.UnitObj(tt).x, game.Data.UnitObj(tt).Y) < bestdistance Then
                                            traintrainhq = tt
                                            bestdistance = game.EditObj.TempValue(0).Value(game.Data.UnitObj(tt).x, game.Data.UnitObj(tt).Y)
                                        End If
                                    End If
                                End If
                            Next

                            ' The new HQ is kept only when the nearest candidate lies below
                            ' RuleVar(3); otherwise the unit keeps its current HQ.
                            If bestdistance < game.Data.RuleVar(3) Then
                                'ok change headquarters
                                If (alllog = True And game.Data.UnitObj(u).hq > -1) Then AddLog("old HQ was = " & game.Data.UnitObj(game.Data.UnitObj(u).hq).Name)
                                game.Data.UnitObj(u).HQ = traintrainhq
                                If (alllog = True And traintrainhq > -1) Then AddLog("new HQ assigned is = " & game.Data.UnitObj(traintrainhq).Name)
                            ElseIf alllog = True Then
                                AddLog("no better hq found.")
                            End If
                        End If
                    End If
                End If

            End If
        Next

        ' Third pass, for every on-map unit of the regime, including HQs: it fills in HQ = -1 and
        ' moves units whose HQ belongs to another AI group back into their own group.
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 Then
                If game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).x > -1 And game.Data.UnitObj(u).PreDef = -1 Then
                    ' Only exactly -1 is treated as having no HQ; other negative values go to the
                    ' Else branch.
                    If (game.Data.UnitObj(u).HQ = -1) Then
                        game.EditObj.AIProgressNow += 1
                        If game.EditObj.AIProgressNow > 100 Then game.EditObj.AIProgressNow = 0
                        'ai units without HQ, but only without hq, not -2 supply level
                        If game.Data.UnitObj(u).IsHQ = True Then
                            ' An HQ without a superior is attached to GetBestCapHQ for the regime,
                            ' unless that result is the HQ itself, which would make it its own
                            ' superior.
                            Dim bhq As Integer = GetBestCapHQ(GetGameDataTurn())
                            If bhq <> u Then
                                game.Data.UnitObj(u).HQ = bhq
                            End If
                        Else
                            Dim bhq As Integer = -1
                            ' Takes the first HQ unit found in the same AI group and regime,
                            ' checking neither PreDef nor map position.
                            For i = 0 To game.Data.UnitCounter
                                If (game.Data.UnitObj(i).AIGroup = game.Data.UnitObj(u).AIGroup And game.Data.UnitObj(i).Regime = game.Data.Turn) Then
                                    If game.Data.UnitObj(i).IsHQ = True Then
                                        bhq = i
                                        Exit For
                                    End If
                                End If
                            Next

                            ' Fresh counts for this unit only, so tallies from other units cannot
                            ' decide its HQ.
                            trackunit = New Integer(game.Data.UnitCounter) {}

                            'ok, now check the table for highest hq count, only if no friendly hq is present in the group
                            'that unit will get the same value as the rest of the group - try to find the best possible hq
                            Dim besttrack As Integer = 0
                            Dim bestunit As Integer = -1
                            ' When the group has no HQ of its own, the HQ most often named by
                            ' group members is chosen; with members reporting to HQs 12, 12 and 7,
                            ' unit 12 reaches a count of 2 and wins, and on a tie the HQ that
                            ' first reached the top count stays.
                            If bhq = -1 Then
                                For i = 0 To game.Data.UnitCounter
                                    If (game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).AIGroup = game.Data.UnitObj(u).AIGroup And game.Data.UnitObj(i).Regime = game.Data.Turn) Then
                                        If game.Data.UnitObj(i).HQ > -1 Then
                                            trackunit(game.Data.UnitObj(i).HQ) += 1
                                            If trackunit(game.Data.UnitObj(i).HQ) > besttrack Then
                                                besttrack = trackunit(game.Data.UnitObj(i).HQ)
                                                bestunit = game.Data.UnitObj(i).HQ
                                            End If
                                        End If
                                    End If
                                Next

                                If bestunit > -1 Then bhq = bestunit
                            End If

                            ' Reaching this point with bhq = -1 means no group member had an HQ,
                            ' so trackunit is still all zeros and besttrack is 0, and the
                            ' neighbourhood count starts clean.
                            If bhq = -1 Then 'ok, no unit in group found at all, just find the nearest hq
                                ' With RuleVar(887) below 1, distances are measured from this
                                ' unit; otherwise no prediction runs and the distance test below
                                ' is bypassed.
                                If game.Data.RuleVar(887) < 1 Then game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), game.Data.UnitObj(u).x, game.Data.UnitObj(u).Y, game.Data.UnitObj(u).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                                For i = 0 To game.Data.UnitCounter
                                    ' AndAlso keeps the TempValue(0) lookup from running for
                                    ' off-map units (x = -1); with RuleVar(887) > 0 every on-map
                                    ' unit of the regime is counted, otherwise only those closer
                                    ' than RuleVar(51).
                                    If (game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).x > -1 AndAlso (game.Data.RuleVar(887) > 0 Or game.EditObj.TempValue(0).Value(game.Data.UnitObj(i).x, game.Data.UnitObj(i).Y) < game.Data.RuleVar(51)) And game.Data.UnitObj(i).Regime = game.Data.Turn) Then
                                        If game.Data.UnitObj(i).HQ > -1 Then
                                            trackunit(game.Data.UnitObj(i).HQ) += 1
                                            If trackunit(game.Data.UnitObj(i).HQ) > besttrack Then
                                                besttrack = trackunit(game.Data.UnitObj(i).HQ)
                                                bestunit = game.Data.UnitObj(i).HQ
                                            End If
                                        End If
                                    End If
                                Next

                                If bestunit > -1 Then bhq = bestunit
                            End If

                            ' If neither the group nor the neighbourhood gives an HQ, the unit
                            ' stays at -1 and is tried again the next time this runs.
                            If bhq > -1 Then
                                game.Data.UnitObj(u).HQ = bhq
                                If alllog = True Then AddLog("Unit without HQ " & game.Data.UnitObj(u).Name & " set to HQ: " & game.Data.UnitObj(bhq).Name)
                            Else
                                If alllog = True Then AddLog("Unit without HQ " & game.Data.UnitObj(u).Name & " not set to any HQ.")
                            End If
                        End If
                    Else
                        'so unr does have a HQ, first lets check if this unit has a friendly HQ of its group, or if it is due for a HQ check
                        If game.Data.UnitObj(u).IsHQ = False Then

                            ' Only ordinary units whose HQ sits in a different AI group are
                            ' reconsidered, and only when their TempGroup is -1.
                            If game.Data.UnitObj(game.Data.UnitObj(u).HQ).AIGroup <> game.Data.UnitObj(u).AIGroup Then
                                If (game.Data.UnitObj(u).TempGroup = -1) Then
                                    If game.Data.RuleVar(887) < 1 Then game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), game.Data.UnitObj(u).x, game.Data.UnitObj(u).Y, game.Data.UnitObj(u).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                                    Dim bhq As Integer = -1
                                    For i = 0 To game.Data.UnitCounter
                                        If game.Data.UnitObj(i).PreDef = -1 Then
                                            ' AIGroup must be above 0 here, so units in group 0 or
                                            ' -1 never match each other in this search.
                                            If (game.Data.UnitObj(i).AIGroup > 0 And game.Data.UnitObj(i).AIGroup = game.Data.UnitObj(u).AIGroup And game.Data.UnitObj(i).Regime = game.Data.Turn) Then
                                                If game.Data.UnitObj(i).IsHQ = True Then
                                                    'ok we found a unit of same group that has HQ status - is it in supply??
                                                    If game.Data.RuleVar(887) < 1 Then
                                                        If game.Data.UnitObj(i).x > -1 AndAlso game.EditObj.TempValue(0).Value(game.Data.UnitObj(i).x, game.Data.UnitObj(i).Y) < game.Data.RuleVar(51) Then
                                                            bhq = i
                                                            Exit For
                                                        End If
                                                    Else
                                                        bhq = i
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next

                                    ' Assigns only a real HQ that is neither the unit itself nor
                                    ' its current HQ, so nothing changes when no group HQ
                                    ' qualifies.
                                    If bhq > -1 And u <> bhq And bhq <> game.Data.UnitObj(u).HQ Then
                                        game.Data.UnitObj(u).HQ = bhq
                                        If alllog = True Then AddLog("Unit with a HQ outside its own group " & game.Data.UnitObj(u).Name & " found a HQ inside its own group: " & game.Data.UnitObj(bhq).Name)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds up an estimated strength over the unit's subformations, filtered by Theater (-1 means
    ''' all) and, for artillery attacks, by ranged or theater-2 types. Each subformation starts at
    ''' Qty times PowerPts and is scaled step by step. keyolheight is an Integer, so with Option
    ''' Strict Off every assignment rounds the product to a whole number.
    ''' </summary>
    Function GetUnitPower(ByVal unr As Integer, ByVal Attack As Boolean, Optional ByVal AttackX As Integer = -1, Optional ByVal AttackY As Integer = -1, Optional ByVal FromDirection As Integer = -1, Optional ByVal Theater As Integer = -1, Optional ByVal IsArtilleryAttack As Boolean = False, Optional ByVal LimitCombatmod As Single = 5, Optional ByVal WithoutEntrench As Boolean = False, Optional ByVal EnemyAttack As Boolean = False, Optional ByVal UseTempCoords As Boolean = False) As Integer
        Dim v As Integer
        Dim a As Integer
        Dim e As Integer
        Dim x As Integer
        Dim cu As Integer
        Dim unittype As Integer
        Dim factor As Single
        Dim combatscore As Single

        Dim dd1 As Integer
        Dim cb As Integer
        Dim takeaway As Integer
        Dim cbsum As Single
        Dim cbqty As Integer
        Dim sumqty As Integer

        Dim maxheight As Integer
        Dim sumheight As Integer
        Dim counter As Integer
        Dim keyolheight As Integer

        Dim ignore_organization As Boolean = False

        v = 0

        ' A unit with no subformations has strength 0, and the minimum-of-1 rule at the end does
        ' not apply to it.
        If game.Data.UnitObj(unr).SFCount <= -1 Then Return 0

        For x = 0 To game.Data.UnitObj(unr).SFCount
            cu = game.Data.UnitObj(unr).SFList(x)
            unittype = game.Data.SFObj(cu).Type
            If (game.Data.SFTypeObj(unittype).Theater = Theater Or Theater = -1) Then
                ' For an artillery attack, only subformations with ArtRange above 0 or in theater
                ' 2 are counted; otherwise every subformation in the theater counts.
                If (IsArtilleryAttack = False Or (game.Data.SFTypeObj(game.Data.SFObj(cu).Type).ArtRange > 0 Or game.Data.SFTypeObj(game.Data.SFObj(cu).Type).Theater = 2)) Then

                    takeaway = game.Data.SFTypeObj(game.Data.SFObj(cu).Type).PowerPts
                    keyolheight = game.Data.SFObj(cu).Qty * takeaway
                    ' sumqty collects the raw Qty times PowerPts before any modifier and is used
                    ' only for the floor value at the end.
                    sumqty += keyolheight

                    ' The artillery and air multipliers apply only when attacking, so an artillery
                    ' evaluation in defence uses raw power.
                    If IsArtilleryAttack = True And (game.Data.SFTypeObj(game.Data.SFObj(cu).Type).ArtRange > 0) And Attack = True Then
                        keyolheight = CInt(keyolheight * CONST_ARTMULTI)
                    End If
                    If IsArtilleryAttack = True And (game.Data.SFTypeObj(game.Data.SFObj(cu).Type).Theater = 2) And Attack = True Then
                        keyolheight = CInt(keyolheight * CONST_AIRMULTI)
                    End If

                    e = game.Data.UnitObj(unr).Regime

                    ' Scales by the subformation people's BattleForMod entry against the people
                    ' group of the owning regime's people.
                    keyolheight = keyolheight * game.Data.PeopleObj(game.Data.SFObj(cu).People).BattleForMod(game.Data.PeopleObj(game.Data.RegimeObj(e).People).PeopleGroup)

                    ' From round 2 on, 20% of the power is fixed and 80% follows SupplyConsume; a
                    ' base of 100 at 50% supply consumption gives 20 + 40 = 60.
                    If game.Data.Round > 1 Then
                        'at the start of the game we assume full supply operations, then see the effects later
                        keyolheight = CInt(keyolheight * 0.2 + keyolheight * 0.8 * (game.Data.UnitObj(unr).SupplyConsume / 100))
                    End If

                    ' Morale 50 leaves the value unchanged; morale 100 doubles it.
                    keyolheight = keyolheight * (game.Data.SFObj(cu).Mor / 50)
                    ' AIHelpCombat adds a percentage bonus, so 25 turns 80 into 100.
                    If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpCombat > 0 Then
                        keyolheight += CInt(keyolheight * (game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpCombat / 100))
                    End If
                    ' In attack, readiness is applied twice, so Rdn 80 gives a factor of 0.64.
                    If Attack = True Then
                        keyolheight = CInt(keyolheight * (game.Data.SFObj(cu).Rdn / 100))
                        keyolheight = CInt(keyolheight * (game.Data.SFObj(cu).Rdn / 100))
                    Else
                        ' In defence, 30% is kept regardless of readiness, so Rdn 50 gives 0.3 +
                        ' 0.35 = 0.65.
                        keyolheight = CInt(keyolheight * 0.3 + keyolheight * 0.7 * (game.Data.SFObj(cu).Rdn / 100))
                    End If
                    ' CombatModAtt for the target hex's landscape is also applied twice, so a
                    ' modifier of 1.2 becomes about 1.44.
                    If Attack = True And AttackX > -1 Then
                        keyolheight = CInt(keyolheight * game.Data.SFTypeObj(unittype).CombatModAtt(game.Data.MapObj(0).HexObj(AttackX, AttackY).LandscapeType))
                        keyolheight = CInt(keyolheight * game.Data.SFTypeObj(unittype).CombatModAtt(game.Data.MapObj(0).HexObj(AttackX, AttackY).LandscapeType))
                    Else
                        'If Defense later...
                        If WithoutEntrench = False And Attack = False Then
                            ' When temporary coordinates point at a different hex, the defence
                            ' uses only that hex's landscape DefBonus, because the unit's current
                            ' entrenchment would not carry over to the new hex.
                            If UseTempCoords = True And game.Data.UnitObj(unr).TempX > -1 And Not (game.Data.UnitObj(unr).TempX = game.Data.UnitObj(unr).x And game.Data.UnitObj(unr).TempY = game.Data.UnitObj(unr).Y) Then
                                keyolheight = CInt(keyolheight * (1 + (1) * game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY).LandscapeType).DefBonus(game.Data.SFTypeObj(game.Data.SFObj(cu).Type).UnitGroup) / 100))
                                keyolheight = CInt(keyolheight * game.Data.SFTypeObj(unittype).CombatModDef(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY).LandscapeType))
                            Else
                                ' On the unit's own hex, entrenchment and landscape DefBonus add
                                ' up as one percentage; 20 plus 30 gives a factor of 1.5 before
                                ' CombatModDef is applied.
                                keyolheight = CInt(keyolheight * (1 + (game.Data.SFObj(cu).CurrentEntrench + game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).x, game.Data.UnitObj(unr).Y).LandscapeType).DefBonus(game.Data.SFTypeObj(game.Data.SFObj(cu).Type).UnitGroup)) / 100))
                                keyolheight = CInt(keyolheight * game.Data.SFTypeObj(unittype).CombatModDef(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).x, game.Data.UnitObj(unr).Y).LandscapeType))
                            End If
                        End If
                    End If 'Attack = true 
                    ' Experience adds Xp/50 of the value, so Xp 25 raises it by half.
                    keyolheight = CInt(1 * keyolheight + game.Data.SFObj(cu).Xp / 50 * keyolheight)

                    'HQ influence
                    a = game.Data.UnitObj(unr).HQ
                    ' Only theater-0 subformations get the HQ factor, which is Gethqpow times
                    ' TempCombatImprovePercent/100.
                    If a > -1 Then
                        If game.Data.SFTypeObj(unittype).Theater = 0 Then
                            keyolheight = CInt(keyolheight * (game.HandyFunctionsObj.Gethqpow(unr, True) * game.Data.UnitObj(unr).TempCombatImprovePercent / 100))
                        End If
                    End If

                    ' The average combat score is weighted by each subformation's raw Qty times
                    ' PowerPts and applied to the total after the loop instead of per
                    ' subformation.
                    If Attack = True And AttackX > -1 And IsArtilleryAttack = False Then
                        combatscore = GetAverageCombatScore(unittype, AttackX, AttackY, IsArtilleryAttack, EnemyAttack)
                        ' Clamps the score to [1/LimitCombatmod, LimitCombatmod]; with the default
                        ' of 5 that is 0.2 to 5.
                        If combatscore > LimitCombatmod Then combatscore = LimitCombatmod
                        If combatscore < 1 / LimitCombatmod Then combatscore = 1 / LimitCombatmod
                        cbsum += CInt(combatscore * (game.Data.SFObj(cu).Qty * takeaway))
                        cbqty += game.Data.SFObj(cu).Qty * takeaway
                    End If
                    ' v adds up the rounded contribution of every counted subformation.
                    v += Int(keyolheight)
                End If 'SF type = IsArtilleryAttack and ArtyRange > 0, or just any
            End If 'theater = theater
        Next

        'river modifier
        If Attack = True And AttackX > -1 And IsArtilleryAttack = False And FromDirection > -1 Then
            ' The river modifier applies only to a direct attack from a known direction across a
            ' hex side that has a river type (index above -1).
            If game.Data.MapObj(0).HexObj(AttackX, AttackY).RiverType(FromDirection) > -1 Then
                v = CInt(v * GetRiverMod(unr, game.Data.MapObj(0).HexObj(AttackX, AttackY).RiverType(FromDirection)))
            End If
        Else
            v = v
        End If

        ' cbsum becomes the weighted average score; scores of 2 on 10 raw points and 0.5 on 30
        ' give (20 + 15) / 40 = 0.875.
        If cbqty > 0 Then
            cbsum /= cbqty
            v = CInt(v * cbsum)
        End If

        ' A unit that has counted subformations but sums below 1 gets at least sumqty/10, rounded,
        ' but never less than 1; sumqty 35 gives 4.
        If v < 1 Then
            If sumqty > 0 Then
                v = CInt(Math.Max(1.0, (sumqty / 10)))
            End If
        End If

        Return v
    End Function

    ''' <summary>
    ''' Gives every non-predefined unit of every regime a TempCategory code. The first role share
    ''' that exceeds STRATEGY_MOVEDIVIDER decides, in this order: role 8 → 2, ROLEAA → 5, the three
    ''' air roles added together → 3, role 5 → 4.
    ''' </summary>
    Sub MakeTempCategories(ByVal tlog As Boolean)
        Dim u As Integer
        If tlog = True Then AddLog("MAKETEMPCATEGORIES")
        If tlog = True Then AddLog("")
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).PreDef = -1 Then
                ' The order of these tests decides ties, so a unit over the threshold for role 8
                ' and ROLEAA is filed as 2.
                If GetAIRolePercent(u, 8) > STRATEGY_MOVEDIVIDER Then
                    game.Data.UnitObj(u).TempCategory = 2
                    If tlog = True Then AddLog(Trim(Str(u)) & ", " & game.Data.UnitObj(u).Name & ", category = ARTILLERY")
                Else
                    If GetAIRolePercent(u, ROLEAA) > STRATEGY_MOVEDIVIDER Then
                        game.Data.UnitObj(u).TempCategory = 5
                        If tlog = True Then AddLog(Trim(Str(u)) & ", " & game.Data.UnitObj(u).Name & ", category = FLAK")
                    Else
                        ' Fighter and both bomber shares are added together, so a mixed air unit
                        ' can pass even when no single air role does.
                        If GetAIRolePercent(u, ROLEFIGHTER) + GetAIRolePercent(u, ROLETACTICALBOMBER) + GetAIRolePercent(u, ROLESTRATEGICBOMBER) > STRATEGY_MOVEDIVIDER Then
                            game.Data.UnitObj(u).TempCategory = 3
                            If tlog = True Then AddLog(Trim(Str(u)) & ", " & game.Data.UnitObj(u).Name & ", category = AIR")
                        Else
                            If GetAIRolePercent(u, 5) > STRATEGY_MOVEDIVIDER Then
                                game.Data.UnitObj(u).TempCategory = 4
                                If tlog = True Then AddLog(Trim(Str(u)) & ", " & game.Data.UnitObj(u).Name & ", category = ENGINEER")
                            Else
                                ' Units that match none of the role thresholds are split by
                                ' whether they have a naval subformation; naval units with carry
                                ' capacity above 0 get 6 and the others 7.
                                If (game.HandyFunctionsObj.HasUnitNavySF(u)) Then
                                    If game.HandyFunctionsObj.GetUnitCarryCap(u, 1, False) > 0 Then
                                        game.Data.UnitObj(u).TempCategory = 6
                                        If tlog = True Then AddLog(Trim(Str(u)) & ", " & game.Data.UnitObj(u).Name & ", category = NAVAL CARGO")
                                    Else
                                        game.Data.UnitObj(u).TempCategory = 7
                                        If tlog = True Then AddLog(Trim(Str(u)) & ", " & game.Data.UnitObj(u).Name & ", category = NAVAL ATTACK")
                                    End If
                                Else
                                    ' Category 1 is what remains once every role and naval test
                                    ' fails.
                                    game.Data.UnitObj(u).TempCategory = 1
                                    If tlog = True Then AddLog(Trim(Str(u)) & ", " & game.Data.UnitObj(u).Name & ", category = NORMAL")
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub
End Class
