' Builds move plans for one AI front. Each method replaces MoveList, scans the front's local
' matrix window (0 to Width, 0 to Height, mapped to the map through GetRealX and Top), scores
' hexes for each unit and records the best as an AIMove. The methods share per-unit cost and
' predecessor matrices (MoveCostMove and MoveFromMove, plus art and org variants), all indexed by
' the unit's position in its front list, as well as enemyDistance, FriendlySupply, FrontArea and
' Owner; these must already be filled before any method here runs. The defensive, reserve and
' final engineer steps first seed a distance matrix with zeros on chosen hexes and expand it. The
' reserve and engineer code then walk the predecessor chain back from a distant target to a hex
' the unit can reach this turn. Only the defensive method writes Score, triedX and triedY.
Partial Public Class AITheater

    Public Sub SetDefensiveZoneMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList)
        Dim i As Integer
        Dim u As Integer
        Dim bestHexEnemyDist As Integer
        Dim bestX As Integer
        Dim bestHexValue As Integer
        Dim bestHexY As Integer
        Dim unitIndex As Integer
        Dim bestUnitID As Integer
        ' Distance field for this front's zone: hexes of the zone whose Owner value is 1 are
        ' seeded with 0 and every other hex starts at 9999, before the expansion below spreads the
        ' zeros outward.
        Dim eHexDist As New AIMatrix(ai, Width, Height, Top, Left)
        Dim mv As AIMove
        Dim x As Integer
        Dim y As Integer
        Dim unitID As Integer
        Dim hexValue As Integer
        Dim HexIsNearFront As Boolean
        Dim hexValue2 As Integer

        ' A fresh MoveList plus Score 0 and tried coordinates of -1 mean "no move chosen" if the
        ' search below finds nothing.
        MoveList = New AIMoveList
        Score = 0
        triedX = -1
        triedY = -1


        For i = 0 To Width
            For u = 0 To Height
                eHexDist.Value(i, u) = 9999
                ' Zone ids in VAR_MATRIX_ZONES are stored 1000000 below the front id, so a hex
                ' belongs to this front's zone when its zone value plus 1000000 equals FrontID;
                ' the same test recurs in the scoring loop.
                If ai.VAR_MATRIX_ZONES.Value(GetRealX(i), u + Top) + 1000000 = front.FrontID Then
                    If Owner.Value(i, u) = 1 Then
                        eHexDist.Value(i, u) = 0
                    End If
                End If
            Next u
        Next i


        ' Expands the zero seeds using the friendly supply move type; after this call each value
        ' is read as a route distance from the seeded zone hexes, and hexes not reached keep their
        ' 9999.
        eHexDist.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, Owner, 1, False, True, True, 0, False, 1.0F, 0, Nothing)
        ' Lower is better. The 99999 start is below 9999 * 100 = 999900, so a hex the expansion
        ' never reached can never become the winner.
        bestHexEnemyDist = 99999
        bestX = -1
        ' Only one move is produced for the whole front: the loop keeps a single best unit/hex
        ' pair across all units, and MoveCostMove(unitIndex) must line up with front.units
        ' position unitIndex.
        For unitIndex = 0 To front.units.counter
            unitID = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(unitIndex))
            If unitID > -1 Then
                If ai.game.Data.UnitObj(unitID).DidMove = False And ai.game.Data.UnitObj(unitID).DidAttack = False Then
                    'sets HexValue
                    For i = 0 To Width
                        For u = 0 To Height
                            ' The unit's own hex is never a candidate, so the chosen move always
                            ' changes position.
                            If Not (GetRealX(i) = ai.game.Data.UnitObj(unitID).x And u + Top = ai.game.Data.UnitObj(unitID).y) Then
                                ' Only hexes the unit can reach this turn, with a cost at or below
                                ' its lowest AP, are considered.
                                If Me.MoveCostMove(unitIndex).Value(i, u) <= ai.game.HandyFunctionsObj.GetLowestAp(unitID, False) Then
                                    ' A hex already present in any of the three pass lists
                                    ' (queried with 3) is excluded, so hexes handed out or tried
                                    ' earlier are not picked again; the lists are only read here.
                                    If Not passList.Exists(i, u, 3) Then
                                        If Not tempPassList.Exists(i, u, 3) Then
                                            If Not tryPassList.Exists(i, u, 3) Then
                                                ' Base value is route distance times 100; for
                                                ' example a hex 2 steps from the seeds starts at
                                                ' 200.
                                                hexValue = eHexDist.Value(i, u) * 100
                                                HexIsNearFront = True
                                                ' Target hex inside this front's zone: default
                                                ' reward 700, then the stack ladder below may cut
                                                ' the value and raise the reward.
                                                If ai.VAR_MATRIX_ZONES.Value(GetRealX(i), u + Top) + 1000000 = front.FrontID Then
                                                    hexValue2 = 700
                                                    ' If the unit already stands in the zone, it may
                                                    ' only move to a hex holding fewer units than its
                                                    ' own hex minus itself. For example, own UnitCounter
                                                    ' 2 (three units) and target UnitCounter 1 gives 2 -
                                                    ' 1 = 1 <= 1, so the move is rejected; a target with
                                                    ' UnitCounter 0 passes.
                                                    If ai.VAR_MATRIX_ZONES.Value(ai.game.Data.UnitObj(unitID).x, ai.game.Data.UnitObj(unitID).y) + 1000000 = front.FrontID Then
                                                        If (ai.game.Data.MapObj(0).HexObj(ai.game.Data.UnitObj(unitID).x, ai.game.Data.UnitObj(unitID).y).UnitCounter - 1) <= ai.game.Data.MapObj(0).HexObj(GetRealX(i), u + Top).UnitCounter Then
                                                            HexIsNearFront = False
                                                        End If
                                                    End If
                                                    If HexIsNearFront Then
                                                        ' UnitCounter -1 means an empty hex. Emptier hexes
                                                        ' get a larger divisor and bigger subtraction, so
                                                        ' they win. For example, distance 2 (200) on an
                                                        ' empty hex gives 200 / 7 = 28.57, which is rounded
                                                        ' to 29 on assignment, minus 10 = 19, with reward
                                                        ' 2000; on a hex with two units it gives 100 - 6 =
                                                        ' 94, with reward 1300.
                                                        If ai.game.Data.MapObj(0).HexObj(GetRealX(i), u + Top).UnitCounter = -1 Then
                                                            hexValue = hexValue / 7
                                                            hexValue -= 10
                                                            hexValue2 = 2000
                                                        ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(i), u + Top).UnitCounter = 0 Then
                                                            hexValue = hexValue / 5
                                                            hexValue -= 8
                                                            hexValue2 = 1700
                                                        ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(i), u + Top).UnitCounter = 1 Then
                                                            hexValue = hexValue / 3
                                                            hexValue -= 6
                                                            hexValue2 = 1300
                                                        ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(i), u + Top).UnitCounter >= 2 Then
                                                            hexValue = hexValue / 2
                                                            hexValue -= 4
                                                            hexValue2 = 1000
                                                        End If
                                                    End If
                                                Else
                                                    ' Hex outside the zone: reward 500, and a unit that
                                                    ' already stands in the zone is never sent out of
                                                    ' it.
                                                    hexValue2 = 500
                                                    If ai.VAR_MATRIX_ZONES.Value(ai.game.Data.UnitObj(unitID).x, ai.game.Data.UnitObj(unitID).y) + 1000000 = front.FrontID Then
                                                        HexIsNearFront = False
                                                    End If
                                                End If
                                                ' A strict less-than keeps the first pair found
                                                ' among equal values: lowest unitIndex, then lowest
                                                ' i, then lowest u.
                                                If hexValue < bestHexEnemyDist And HexIsNearFront Then
                                                    bestHexEnemyDist = hexValue
                                                    bestX = i
                                                    bestHexValue = hexValue2
                                                    bestHexY = u
                                                    bestUnitID = unitID
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                        Next u
                    Next i
                End If
            End If
        Next unitIndex


        ' triedX/triedY keep the winning hex in local matrix coordinates, while MoveTo is
        ' converted to map coordinates; Score becomes the winner's reward (500 to 2000).
        If Not bestX = -1 Then
            triedX = bestX
            triedY = bestHexY
            mv = New AIMove
            mv.UnitAIid = ai.game.Data.UnitObj(bestUnitID).AIid
            mv.MoveTo.x = GetRealX(bestX)
            mv.MoveTo.y = bestHexY + Top
            mv.MoveTo.onmap = True
            Me.MoveList.AddMove(mv)
            Score = bestHexValue
        End If


    End Sub

    ''' <summary>
    ''' Produces up to one move per front unit and then one per artillery unit, each a step toward
    ''' the front (or the target front when TargetFrontID &gt; 0) chosen by distance, cost and enemy
    ''' proximity.
    ''' </summary>
    Public Sub SetReserveMove()
        Dim i As Integer
        Dim bestHexValue As Integer
        Dim u As Integer
        Dim bestX As Integer
        Dim bestY As Integer
        Dim mv As AIMove
        Dim hexValue As Integer
        Dim unitIndex As Integer
        Dim unitID As Integer
        Dim clone As AIMatrix
        Dim eHexDist As New AIMatrix(ai, Width, Height, Top, Left)
        Dim myEndFront As AIFront
        Dim friendlyHexList As SimpleList
        Dim enemyCounter As Integer
        Dim n As AIFront
        Dim fr2 As Integer
        Dim enemyD As Integer
        Dim unitLeft As Integer
        Dim zStart As Integer
        Dim hasFoundAWay As Boolean
        Dim currentMoveCost As Integer
        Dim startCoord As Coordinate
        Dim tempCoord As Coordinate
        Dim currentMoveFromCost As Integer
        Dim zSafety As Integer
        Dim z2 As Integer


        MoveList = New AIMoveList

        For i = 0 To Width
            For u = 0 To Height
                ' With no target front, the seeds are this front's own hexes in frontMatrix with
                ' Owner value 1; otherwise they are the target front's hexes. All other hexes
                ' start at 9999.
                If Me.front.TargetFrontID <= 0 Then
                    If ai.frontMatrix.Value(GetRealX(i), u + Top) = front.FrontID Then
                        If Me.Owner.Value(i, u) = 1 Then
                            eHexDist.Value(i, u) = 0
                        Else
                            eHexDist.Value(i, u) = 9999
                        End If
                    Else
                        eHexDist.Value(i, u) = 9999
                    End If
                Else
                    If ai.frontMatrix.Value(GetRealX(i), u + Top) = front.TargetFrontID Then
                        If Me.Owner.Value(i, u) = 1 Then
                            eHexDist.Value(i, u) = 0
                        Else
                            eHexDist.Value(i, u) = 9999
                        End If
                    Else
                        eHexDist.Value(i, u) = 9999
                    End If
                End If
            Next u
        Next i

        ' The seed area is widened only when the target front exists and has stance 4 or front
        ' type 12.
        If Me.front.TargetFrontID > 0 Then
            myEndFront = Me.frontList.FindFront(Me.front.TargetFrontID)
            If Not IsNothing(myEndFront) Then
                If myEndFront.Stance = 4 Or myEndFront.FrontType = 12 Then
                    enemyCounter = 0
                    friendlyHexList = myEndFront.GetNeighbourFrontList


                    ' Counts neighbouring fronts with stance 4. The list is zero-based, so all
                    ' neighbours match when the count equals Counter + 1.
                    For fr2 = 0 To friendlyHexList.Counter
                        n = Me.frontList.FindFront(friendlyHexList.Id(fr2))
                        If n.Stance = 4 Then
                            enemyCounter += 1
                        End If
                    Next fr2
                    ' When every neighbour has stance 4 and the target front has no friendly zero
                    ' border, the seeds spread VAR_FRONTLINE_DEPTH through same-regime hexes;
                    ' otherwise they spread by only 1.
                    If enemyCounter = friendlyHexList.Counter + 1 And myEndFront.HasFriendlyZeroBorder = False Then
                        eHexDist.ExpandSpecificValueForSameRegime(0, ai.VAR_FRONTLINE_DEPTH)
                        eHexDist = eHexDist
                    Else
                        eHexDist.ExpandSpecificValueForSameRegime(0, 1)
                        eHexDist = eHexDist
                    End If
                End If
            End If
        End If

        'Loops through the front.units, trying to find a move for each of them
        clone = eHexDist.Clone
        ' The seeded field is cloned once above and re-cloned per unit, because each unit expands
        ' it with its own move type; without the copy, expansions would pile up on one another.
        ' MoveCostMove(unitIndex) must match position unitIndex in front.units.
        For unitIndex = 0 To front.units.counter
            unitID = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(unitIndex))
            If unitID > -1 Then
                eHexDist = clone.Clone
                ' Per-unit expansion uses the move type of the unit's current SF type, so the
                ' distances reflect how this unit travels.
                eHexDist.ExpandAsSimplifiedSupplyRouteMatrix(ai.game.Data.SFTypeObj(ai.game.Data.UnitObj(unitID).TempType).MoveType, Owner, 1, True, False, True, 999, False, 1.0F, 0, Nothing)
                ' With a target front, a unit already sitting on a seed hex (distance 0) gets no
                ' move.
                If front.TargetFrontID > 0 And eHexDist.Value(GetMatrixX(ai.game.Data.UnitObj(unitID).x), ai.game.Data.UnitObj(unitID).y - Top) = 0 Then
                    GoTo nextUnit
                End If
                ' Except on fronts of type 2, a unit already standing on a hex of its own front is
                ' left where it is.
                If Not front.FrontType = 2 And ai.frontMatrix.Value(ai.game.Data.UnitObj(unitID).x, ai.game.Data.UnitObj(unitID).y) = front.FrontID Then
                    GoTo nextUnit
                End If
                ' Lower is better; bestX stays -1 when no hex has a cost below 999.
                bestHexValue = 99999999
                bestX = -1
                For i = 0 To Width
                    For u = 0 To Height
                        ' A move cost of 999 or more is treated as unreachable.
                        If Me.MoveCostMove(unitIndex).Value(i, u) < 999 Then
                            ' Score is 2 * distance plus half the move cost, then scaled by enemy
                            ' distance clamped to 1..10. Bands 1 to 2 are doubled, 3 is unchanged,
                            ' and 4 or more are quadrupled (value + 3 * value). For example,
                            ' distance 5 and cost 8 give 14; at enemy distance 3 that stays 14, at
                            ' 2 it becomes 28, and at 7 it becomes 56, so hexes three from the
                            ' enemy are preferred.
                            hexValue = eHexDist.Value(i, u) * 2
                            ' Because of the clamp, an enemyDistance of 0 is treated as 1 and
                            ' falls in the doubled band.
                            enemyD = Math.Min(10, Math.Max(1, enemyDistance.Value(i, u)))
                            hexValue += CInt(Me.MoveCostMove(unitIndex).Value(i, u) / 2)
                            unitLeft = ai.game.Data.MapObj(0).HexObj(GetRealX(i), u + Top).UnitCounter + 1
                            If enemyD >= 1 And enemyD <= 2 Then
                                hexValue = hexValue * 2
                            ElseIf enemyD >= 1 And enemyD <= 3 Then
                                hexValue = hexValue + 0
                            Else
                                hexValue = hexValue + hexValue * 3
                            End If
                            If hexValue < bestHexValue Then
                                bestHexValue = hexValue
                                bestX = i
                                bestY = u
                            End If
                        End If
                    Next u
                Next i

                ' The best hex may lie beyond this turn's reach, so the code walks back through
                ' MoveFromMove predecessors to the last hex whose cost fits within the unit's
                ' lowest AP.
                If Not bestX = -1 Then
                    mv = New AIMove
                    mv.UnitAIid = ai.game.Data.UnitObj(unitID).AIid
                    startCoord.x = bestX
                    startCoord.y = bestY
                    startCoord.onmap = True
                    hasFoundAWay = True
                    currentMoveCost = ai.game.HandyFunctionsObj.GetLowestAp(unitID, False)
                    currentMoveFromCost = 9999
                    ' Each step requires a cost above the AP and below the previous step's cost,
                    ' so the cost strictly falls and the loop ends. For example, with AP 20 and
                    ' costs 45, then 30, then 18, the walk stops on the hex costing 18.
                    While startCoord.onmap = True And hasFoundAWay = True
                        ' A coordinate outside the local window stops the walk, and below such a
                        ' unit is skipped with no move.
                        If startCoord.x > Width Or startCoord.y > Height Then
                            hasFoundAWay = False
                        Else
                            If Me.MoveCostMove(unitIndex).Value(startCoord.x, startCoord.y) > currentMoveCost And Me.MoveCostMove(unitIndex).Value(startCoord.x, startCoord.y) < currentMoveFromCost Then
                                currentMoveFromCost = MoveCostMove(unitIndex).Value(startCoord.x, startCoord.y)
                                startCoord = MoveFromMove(unitIndex).Value(startCoord.x, startCoord.y)
                            Else
                                hasFoundAWay = False
                            End If
                        End If
                    End While
                    ' If a predecessor is off map, the loop exits with hasFoundAWay still True and
                    ' no move is added.
                    If hasFoundAWay = False Then
                        If startCoord.x > Width Or startCoord.y > Height Then
                            GoTo nextUnit
                        Else
                            ' A cost of 0 marks the hex the unit stands on, so no move is added
                            ' for it.
                            If Me.MoveCostMove(unitIndex).Value(startCoord.x, startCoord.y) > 0 Then
                                mv.MoveTo.x = GetRealX(startCoord.x)
                                mv.MoveTo.y = startCoord.y + Top
                                mv.MoveTo.onmap = True
                                Me.MoveList.AddMove(mv)
                            End If
                        End If
                    End If
                End If
            End If
nextUnit:
        Next unitIndex

        ' Artillery units repeat the same skips, with MoveCostArtMove and MoveFromArtMove indexed
        ' by position in front.artUnits.
        For unitIndex = 0 To front.artUnits.counter
            unitID = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(unitIndex))
            If unitID > -1 Then
                eHexDist = clone.Clone
                eHexDist.ExpandAsSimplifiedSupplyRouteMatrix(ai.game.Data.SFTypeObj(ai.game.Data.UnitObj(unitID).TempType).MoveType, Owner, 1, True, False, True, 999, False, 1.0F, 0, Nothing)
                If front.TargetFrontID > 0 And eHexDist.Value(GetMatrixX(ai.game.Data.UnitObj(unitID).x), ai.game.Data.UnitObj(unitID).y - Top) = 0 Then
                    GoTo exitUnit
                End If
                If Not front.FrontType = 2 And ai.frontMatrix.Value(ai.game.Data.UnitObj(unitID).x, ai.game.Data.UnitObj(unitID).y) = front.FrontID Then
                    GoTo exitUnit
                End If
                bestHexValue = 99999999
                bestX = -1
                ' Without an art cost array, or without an entry for this index, no hex is scored
                ' and bestX stays -1, so the unit gets no move.
                If Not IsNothing(MoveCostArtMove) Then
                    If unitIndex <= MoveCostArtMove.GetUpperBound(0) Then
                        For i = 0 To Width
                            For u = 0 To Height
                                If Me.MoveCostArtMove(unitIndex).Value(i, u) < 999 Then
                                    hexValue = eHexDist.Value(i, u) * 2
                                    ' zStart is enemy distance clamped to 1..10, and zSafety is
                                    ' the stack size at the hex (UnitCounter + 1, 0 when empty).
                                    ' The base value is again 2 * distance plus half the cost.
                                    zStart = Math.Min(10, Math.Max(1, enemyDistance.Value(i, u)))
                                    hexValue += CInt(Me.MoveCostArtMove(unitIndex).Value(i, u) / 2)
                                    zSafety = ai.game.Data.MapObj(0).HexObj(GetRealX(i), u + Top).UnitCounter + 1
                                    If zSafety > 3 And front.TargetFrontID = 200 Then
                                        unitIndex = unitIndex
                                    End If
                                    ' The stack penalty rises with enemy proximity. For example, a
                                    ' hex with two units (zSafety 2) adds 2 * 10 * 3 = 60 within 3
                                    ' of the enemy, 2 * 4 * 3 = 24 at 4 to 5, and 20 farther away.
                                    If zStart >= 1 And zStart <= 3 Then
                                        hexValue += zSafety * 10 * (zSafety + 1)
                                    ElseIf zStart >= 1 And zStart <= 5 Then
                                        hexValue += zSafety * 4 * (zSafety + 1)
                                    Else
                                        hexValue += zSafety * 10
                                    End If
                                    If hexValue < bestHexValue Then
                                        bestHexValue = hexValue
                                        bestX = i
                                        bestY = u
                                    End If
                                End If
                            Next u
                        Next i
                    End If
                End If
                If Not bestX = -1 Then
                    mv = New AIMove
                    mv.UnitAIid = ai.game.Data.UnitObj(unitID).AIid
                    tempCoord.x = bestX
                    tempCoord.y = bestY
                    tempCoord.onmap = True
                    hasFoundAWay = True
                    currentMoveCost = ai.game.HandyFunctionsObj.GetLowestAp(unitID, False)
                    ' The walk-back works like the unit version but has no falling-cost test; z2
                    ' caps it at 100 steps, and when the cap is hit hasFoundAWay remains True, so
                    ' no move is added.
                    z2 = 0
                    While tempCoord.onmap = True And hasFoundAWay = True
                        z2 += 1
                        If tempCoord.x > Width Or tempCoord.y > Height Then
                            hasFoundAWay = False
                        Else
                            If Me.MoveCostArtMove(unitIndex).Value(tempCoord.x, tempCoord.y) > currentMoveCost Then
                                tempCoord = MoveFromArtMove(unitIndex).Value(tempCoord.x, tempCoord.y)
                            Else
                                hasFoundAWay = False
                            End If
                        End If
                        If z2 > 99 Then
                            Exit While
                        End If
                    End While
                    If hasFoundAWay = False Then
                        If tempCoord.x > Width Or tempCoord.y > Height Then
                            GoTo exitUnit
                        Else
                            ' As for units, a cost of 0 means the unit's own hex, and no move is
                            ' added.
                            If Me.MoveCostArtMove(unitIndex).Value(tempCoord.x, tempCoord.y) > 0 Then
                                mv.MoveTo.x = GetRealX(tempCoord.x)
                                mv.MoveTo.y = tempCoord.y + Top
                                mv.MoveTo.onmap = True
                                Me.MoveList.AddMove(mv)
                            End If
                        End If
                    End If
                End If
            End If
exitUnit:
        Next unitIndex
    End Sub

    ''' <summary>
    ''' For each unmoved, unattacked front unit, picks the highest-scoring airfield hex inside
    ''' FrontArea that the unit can reach this turn.
    ''' </summary>
    Public Sub SetAirMove()
        Dim bestHexValue As Integer
        Dim bestX As Integer
        Dim bestY As Integer
        Dim i As Integer
        Dim u As Integer
        Dim hexValue As Integer
        Dim mv As AIMove
        Dim unitIndex As Integer
        Dim unitID As Integer
        MoveList = New AIMoveList

        'Loops through the front.units, trying to find a move for each of them
        For unitIndex = 0 To front.units.counter
            unitID = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(unitIndex))
            If unitID > -1 Then
                If ai.game.Data.UnitObj(unitID).DidMove = False And ai.game.Data.UnitObj(unitID).DidAttack = False Then
                    ' Starting at 0 with a strict greater-than means only hexes scoring above 0
                    ' can be chosen; if none does, the unit gets no move.
                    bestHexValue = 0
                    bestX = -1
                    For i = 0 To Width
                        For u = 0 To Height
                            If Me.MoveCostMove(unitIndex).Value(i, u) <= ai.game.HandyFunctionsObj.GetLowestAp(unitID, False) Then
                                If Me.FrontArea.Value(i, u) > 0 Then
                                    If ai.game.HandyFunctionsObj.IsHexAirfield(GetRealX(i), Top + u, 0) Then
                                        hexValue = Me.FrontArea.Value(i, u) * 50
                                        ' Hexes holding an enemy get +1000; otherwise the value
                                        ' gains 50 per hex of enemy distance. The fixed penalties
                                        ' below then give net results of -1950 at distance 1, -900
                                        ' at 2, -350 at 3, and +300 at 6.
                                        If enemyDistance.Value(i, u) = 0 Then
                                            hexValue = hexValue + 1000 'weak stacking attraction for enemy hexes.
                                        Else
                                            hexValue += enemyDistance.Value(i, u) * 50
                                        End If
                                        If enemyDistance.Value(i, u) = 1 Then
                                            hexValue = hexValue - 2000
                                        End If
                                        If enemyDistance.Value(i, u) = 2 Then
                                            hexValue = hexValue - 1000
                                        End If
                                        If enemyDistance.Value(i, u) = 3 Then
                                            hexValue = hexValue - 500
                                        End If
                                        'filter for OOS hexes
                                        If FriendlySupply.Value(i, u) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                            hexValue = hexValue - 500
                                        End If
                                        ' The three supply checks are independent, so a hex past
                                        ' all three ranges loses 500 + 1000 + 1500 = 3000.
                                        If FriendlySupply.Value(i, u) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                            hexValue = hexValue - 1000
                                        End If
                                        If FriendlySupply.Value(i, u) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                            hexValue = hexValue - 1500
                                        End If
                                        hexValue += CInt(1000 * ai.game.HandyFunctionsObj.GetAirFieldStackModifier(i, u, unitID))
                                        ' Move cost is subtracted one-for-one, so between
                                        ' otherwise equal airfields the nearer one wins.
                                        hexValue = hexValue - (MoveCostMove(unitIndex).Value(i, u))

                                        If ai.game.Data.UnitObj(unitID).x = i And ai.game.Data.UnitObj(unitID).y = u Then
                                            hexValue += 100
                                        End If
                                        If hexValue > bestHexValue Then
                                            bestHexValue = hexValue
                                            bestX = i
                                            bestY = u
                                        End If
                                    End If
                                End If
                            End If
                        Next u
                    Next i

                    If Not bestX = -1 Then
                        mv = New AIMove
                        mv.UnitAIid = ai.game.Data.UnitObj(unitID).AIid
                        mv.MoveTo.x = GetRealX(bestX)
                        mv.MoveTo.y = bestY + Top
                        mv.MoveTo.onmap = True
                        Me.MoveList.AddMove(mv)
                    End If
                End If
            End If
        Next unitIndex
    End Sub

    ''' <summary>
    ''' Scores airfields for each unit exactly as the air move does, then attaches an air-transport
    ''' attack target near the target front.
    ''' </summary>
    Public Sub SetAirTransportMove()
        Dim bestHexValue As Integer
        Dim bestX As Integer
        Dim bestY As Integer
        Dim i As Integer
        Dim u As Integer
        Dim hexValue As Integer
        Dim mv As AIMove
        Dim unitIndex As Integer
        Dim unitID As Integer
        Dim z As Integer
        Dim n As AIFront
        Dim av As Coordinate
        Dim locList As SimpleList
        MoveList = New AIMoveList

        'Loops through the front.units, trying to find a move for each of them
        For unitIndex = 0 To front.units.counter
            unitID = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(unitIndex))
            If unitID > -1 Then
                If ai.game.Data.UnitObj(unitID).DidMove = False And ai.game.Data.UnitObj(unitID).DidAttack = False Then
                    bestHexValue = 0
                    bestX = -1
                    For i = 0 To Width
                        For u = 0 To Height
                            If Me.MoveCostMove(unitIndex).Value(i, u) <= ai.game.HandyFunctionsObj.GetLowestAp(unitID, False) Then
                                If Me.FrontArea.Value(i, u) > 0 Then
                                    If ai.game.HandyFunctionsObj.IsHexAirfield(GetRealX(i), Top + u, 0) Then
                                        hexValue = Me.FrontArea.Value(i, u) * 50
                                        If enemyDistance.Value(i, u) = 0 Then
                                            hexValue = hexValue + 1000 'weak stacking attraction for enemy hexes.
                                        Else
                                            hexValue += enemyDistance.Value(i, u) * 50
                                        End If
                                        If enemyDistance.Value(i, u) = 1 Then
                                            hexValue = hexValue - 2000
                                        End If
                                        If enemyDistance.Value(i, u) = 2 Then
                                            hexValue = hexValue - 1000
                                        End If
                                        If enemyDistance.Value(i, u) = 3 Then
                                            hexValue = hexValue - 500
                                        End If
                                        'filter for OOS hexes
                                        If FriendlySupply.Value(i, u) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                            hexValue = hexValue - 500
                                        End If
                                        If FriendlySupply.Value(i, u) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                            hexValue = hexValue - 1000
                                        End If
                                        If FriendlySupply.Value(i, u) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                            hexValue = hexValue - 1500
                                        End If

                                        hexValue += CInt(1000 * ai.game.HandyFunctionsObj.GetAirFieldStackModifier(i, u, unitID))
                                        hexValue = hexValue - (MoveCostMove(unitIndex).Value(i, u))

                                        If ai.game.Data.UnitObj(unitID).x = i And ai.game.Data.UnitObj(unitID).y = u Then
                                            hexValue += 100
                                        End If
                                        If hexValue > bestHexValue Then
                                            bestHexValue = hexValue
                                            bestX = i
                                            bestY = u
                                        End If
                                    End If
                                End If
                            End If
                        Next u
                    Next i

                    If Not bestX = -1 Then
                        mv = New AIMove
                        mv.UnitAIid = ai.game.Data.UnitObj(unitID).AIid
                        mv.MoveTo.x = GetRealX(bestX)
                        mv.MoveTo.y = bestY + Top
                        mv.MoveTo.onmap = True
                        ' The target is built around the average coordinate of the front named by
                        ' TargetFrontID; when that coordinate is off map, the move is added as a
                        ' plain relocation with no AttackOn.
                        n = Me.frontList.FindFront(front.TargetFrontID)
                        av = n.GetAverageFrontCoordinate(-1)
                        If av.onmap = True Then

                            'Find enemy units in area
                            locList = New SimpleList
                            ' Scans a 13 by 13 box (plus or minus 6) around the average
                            ' coordinate, clipped to 0..Width and 0..Height. Each unit whose
                            ' AIGroup equals TargetFrontID adds one entry, weighted by its
                            ' distance to the average, with 1000 subtracted on airfield hexes.
                            For i = av.x - 6 To av.x + 6
                                For u = av.y - 6 To av.y + 6
                                    If i >= 0 And u >= 0 And i <= Width And u <= Height Then
                                        ' Entries are added per unit, so a hex holding several
                                        ' matching units appears several times in locList.
                                        For z = 0 To ai.map.HexObj(i, u).UnitCounter
                                            If ai.game.Data.UnitObj(ai.map.HexObj(i, u).UnitList(z)).AIGroup = front.TargetFrontID Then
                                                If ai.game.HandyFunctionsObj.IsHexAirfield(i, u, 0) Then
                                                    locList.Add(z, -1000 + ai.game.HandyFunctionsObj.Distance(i, u, 0, av.x, av.y, 0, 9), i, u, 0, 0, 0, True, False)
                                                Else
                                                    locList.Add(z, ai.game.HandyFunctionsObj.Distance(i, u, 0, av.x, av.y, 0, 9), i, u, 0, 0, 0, True, False)
                                                End If
                                            End If
                                        Next z
                                    End If
                                Next u
                            Next i

                            ' When any entry exists, the list is sorted and the coordinates stored
                            ' with the entry at the last index become the attack hex; otherwise
                            ' the average coordinate itself is the target.
                            If locList.Counter > -1 Then
                                locList.Sort()
                                av.x = locList.Data1(locList.Counter)
                                av.y = locList.Data2(locList.Counter)
                            End If
                            mv.AttackOn.onmap = True
                            mv.AttackOn.x = av.x
                            mv.AttackOn.y = av.y
                            mv.IsTransportAir = True
                            mv.IsAir = True
                        End If

                        Me.MoveList.AddMove(mv)
                    End If
                End If
            End If
        Next unitIndex
    End Sub

    ''' <summary>
    ''' Picks one engineer destination per unit in three tiers. The first is the cheapest allowed
    ''' broken-bridge hex in this front. Failing that, it is the best-scored hex around the front's
    ''' existing bridges. If there is still nothing, it is the reachable hex nearest the front's own
    ''' coordinates. bridgeDirection is carried into the move.
    ''' </summary>
    Public Sub SetEngineerMove()
        Dim bestHexValue As Integer
        Dim bestX As Integer
        Dim bestY As Integer
        Dim myFront As AIFront
        Dim i As Integer
        Dim u As Integer
        Dim z As Integer
        Dim hexValue As Integer
        Dim hexIsEnemy As Boolean
        Dim hexIsOk As Boolean
        Dim numberOfBrokenBridgesNear As Integer
        Dim bridgeDirection As Integer
        Dim mv As AIMove
        Dim unitIndex As Integer
        Dim unitID As Integer
        Dim tooEndCoord As Integer
        Dim tempCoord As Coordinate
        Dim desiredCoord As Coordinate
        Dim hasPath As Boolean
        Dim clone As AIMatrix
        MoveList = New AIMoveList

        'Loops through the front.units, trying to find a move for each of them
        For unitIndex = 0 To front.units.counter
            unitID = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(unitIndex))
            If unitID > -1 Then
                If ai.game.Data.UnitObj(unitID).DidMove = False And ai.game.Data.UnitObj(unitID).DidAttack = False Then
                    bestHexValue = 99999
                    bestX = -1
                    hexIsEnemy = False
                    For i = 0 To Width
                        For u = 0 To Height
                            ' The bound 9999 admits any hex with a cost value, including ones
                            ' beyond this turn's reach; reach is handled by the walk-back below.
                            If Me.MoveCostMove(unitIndex).Value(i, u) <= 9999 Then
                                If Me.FrontArea.Value(i, u) > 0 And Me.front.HasCoord(GetRealX(i), u + Top) Then
                                    If ai.game.HandyFunctionsObj.HasHexBrokenBridge(GetRealX(i), Top + u, 0) Then
                                        ' The owning front of each broken-bridge hex decides
                                        ' eligibility. Hexes with Owner value 2 pass only under
                                        ' stance 3; any other hex passes unless its front has
                                        ' stance 1 or 4.
                                        myFront = frontList.FindFront(FrontArea.Value(i, u))
                                        hexIsOk = False
                                        If Owner.Value(i, u) = 2 Then
                                            If myFront.Stance = 3 Then
                                                hexIsOk = True
                                            End If
                                        Else
                                            hexIsOk = True
                                            If myFront.Stance = 1 Then
                                                hexIsOk = False
                                            End If
                                            If myFront.Stance = 4 Then
                                                hexIsOk = False
                                            End If
                                        End If
                                        If hexIsOk Then
                                            tooEndCoord = Me.MoveCostMove(unitIndex).Value(i, u)
                                            ' The cheapest eligible hex by move cost wins; ties
                                            ' keep the first found.
                                            If tooEndCoord < bestHexValue Then
                                                bestHexValue = tooEndCoord
                                                bestX = i
                                                bestY = u
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        Next u
                    Next i

                    ' Second tier: bridge hexes of this front are marked 4 in a fresh matrix and
                    ' expanded, then reachable marked hexes are scored.
                    If bestX = -1 Then
                        clone = New AIMatrix(ai, Width, Height, Top, Left)
                        bestHexValue = -99999
                        bestX = -1
                        For i = 0 To Width
                            For u = 0 To Height
                                If Me.MoveCostMove(unitIndex).Value(i, u) <= 9999 Then
                                    If Me.front.HasCoord(GetRealX(i), u + Top) Then
                                        If ai.game.HandyFunctionsObj.HasHexBridge(GetRealX(i), Top + u, 0) = True Then
                                            If front.HasCoord(GetRealX(i), Top + u) Then
                                                clone.Value(i, u) = 4
                                            End If
                                        End If

                                    End If
                                End If
                            Next u
                        Next i
                        clone.ExpandAndRemoveValueForAnyRegime(5, False)
                        For i = 0 To Width
                            For u = 0 To Height
                                ' Score is -cost + 25 * marked value minus an enemy-proximity
                                ' penalty, with the penalty doubled on fronts of stance 4 or 1.
                                ' For example, cost 6, marked value 3, stance 1 and enemy distance
                                ' 2 give -6 + 75 - 500 = -431.
                                If Me.MoveCostMove(unitIndex).Value(i, u) < 999 AndAlso clone.Value(i, u) > 0 Then
                                    myFront = Me.frontList.FindFront(Me.FrontArea.Value(i, u))
                                    tooEndCoord = 0
                                    tooEndCoord -= Me.MoveCostMove(unitIndex).Value(i, u)
                                    tooEndCoord += clone.Value(i, u) * 25

                                    ' Hexes whose FrontArea value names no known front are
                                    ' skipped.
                                    If Not IsNothing(myFront) Then
                                        If myFront.Stance = 4 Or myFront.Stance = 1 Then
                                            If Me.enemyDistance.Value(i, u) = 1 Then
                                                tooEndCoord -= 800
                                            End If
                                            If Me.enemyDistance.Value(i, u) = 2 Then
                                                tooEndCoord -= 500
                                            End If
                                            If Me.enemyDistance.Value(i, u) = 3 Then
                                                tooEndCoord -= 250
                                            End If
                                            If Me.enemyDistance.Value(i, u) = 4 Then
                                                tooEndCoord -= 100
                                            End If
                                        Else
                                            If Me.enemyDistance.Value(i, u) = 1 Then
                                                tooEndCoord -= 400
                                            End If
                                            If Me.enemyDistance.Value(i, u) = 2 Then
                                                tooEndCoord -= 200
                                            End If
                                            If Me.enemyDistance.Value(i, u) = 3 Then
                                                tooEndCoord -= 100
                                            End If
                                            If Me.enemyDistance.Value(i, u) = 4 Then
                                                tooEndCoord -= 50
                                            End If
                                        End If
                                        ' A hex not held by the regime whose turn it is loses 10 *
                                        ' 16 * 10 = 1600.
                                        If ai.game.HandyFunctionsObj.GetRegime(map.HexObj(GetRealX(i), u + Top).Regime) <> ai.GetGameDataTurn Then
                                            tooEndCoord -= (10 * 16 * 10)
                                        End If

                                        If tooEndCoord > bestHexValue Then
                                            bestHexValue = tooEndCoord
                                            bestX = i
                                            ' Any second-tier pick sets hexIsEnemy, which changes
                                            ' the walk-back and suppresses the bridge-only moves
                                            ' below.
                                            hexIsEnemy = True
                                            bestY = u
                                        End If
                                    End If
                                End If
                            Next u
                        Next i
                    End If

                    If bestX > -1 Then
                        bridgeDirection = -1
                        ' bridgeDirection is the first of the six hex sides with both a river and
                        ' a road but no bridge; it is -1 when no side qualifies.
                        For z = 0 To 5
                            If ai.map.HexObj(GetRealX(bestX), bestY + Top).RiverType(z) > -1 And ai.map.HexObj(GetRealX(bestX), bestY + Top).RoadType(z) > -1 And ai.map.HexObj(GetRealX(bestX), bestY + Top).Bridge(z) = False Then
                                bridgeDirection = z
                                Exit For
                            End If
                        Next z

                        If Not (ai.game.Data.UnitObj(unitID).x = GetRealX(bestX) And ai.game.Data.UnitObj(unitID).y = bestY + Top) Then
                            desiredCoord.onmap = True
                            desiredCoord.x = bestX
                            desiredCoord.y = bestY
                            tooEndCoord = 0
                            hasPath = False
                            ' tooEndCoord is reused here as a step counter, limiting the walk-back
                            ' to 99 steps.
                            While desiredCoord.onmap = True And desiredCoord.x <= Width And desiredCoord.y <= Height AndAlso tooEndCoord < 99
                                tooEndCoord += 1
                                ' While the hex costs more than the unit's lowest AP, the walk
                                ' steps to its predecessor.
                                If Me.MoveCostMove(unitIndex).Value(desiredCoord.x, desiredCoord.y) > ai.game.HandyFunctionsObj.GetLowestAp(unitID, False) Then
                                    desiredCoord = MoveFromMove(unitIndex).Value(desiredCoord.x, desiredCoord.y)
                                    hasPath = True
                                ElseIf hexIsEnemy = True And (enemyDistance.Value(desiredCoord.x, desiredCoord.y) > 0 And enemyDistance.Value(desiredCoord.x, desiredCoord.y) <= 2 Or Not ai.game.HandyFunctionsObj.GetRegime(map.HexObj(desiredCoord.x, desiredCoord.y).Regime) = ai.GetGameDataTurn()) Then
                                    tempCoord = MoveFromMove(unitIndex).Value(desiredCoord.x, desiredCoord.y)
                                    If tempCoord.onmap = True Then
                                        ' That step is taken only when the predecessor's
                                        ' enemyDistance is lower than the current hex's; otherwise
                                        ' the walk stops. An off-map predecessor leaves the hex
                                        ' unchanged until the step counter ends the loop.
                                        If enemyDistance.Value(tempCoord.x, tempCoord.y) < enemyDistance.Value(desiredCoord.x, desiredCoord.y) Then
                                            desiredCoord = MoveFromMove(unitIndex).Value(desiredCoord.x, desiredCoord.y)
                                            hasPath = True
                                        Else
                                            Exit While
                                        End If
                                    End If
                                Else
                                    Exit While
                                End If
                            End While
                            bestX = desiredCoord.x
                            bestY = desiredCoord.y
                            If desiredCoord.onmap = True Then
                                mv = New AIMove
                                mv.UnitAIid = ai.game.Data.UnitObj(unitID).AIid
                                mv.MoveTo.x = GetRealX(bestX)
                                mv.MoveTo.y = bestY + Top
                                mv.MoveTo.onmap = True
                                mv.BridgeToo = bridgeDirection
                                Me.MoveList.AddMove(mv)
                            End If
                            ' When no step back was taken on a first-tier target, an extra move is
                            ' added that carries only BridgeToo, with no MoveTo; this happens
                            ' alongside the move added above.
                            If hasPath = False Then
                                If hexIsEnemy = False Then
                                    mv = New AIMove
                                    mv.UnitAIid = ai.game.Data.UnitObj(unitID).AIid
                                    mv.BridgeToo = bridgeDirection
                                    Me.MoveList.AddMove(mv)
                                End If
                            End If
                        Else
                            ' A unit already standing on its first-tier target gets a move with
                            ' only BridgeToo set.
                            If hexIsEnemy = False Then
                                mv = New AIMove
                                mv.UnitAIid = ai.game.Data.UnitObj(unitID).AIid
                                mv.BridgeToo = bridgeDirection
                                Me.MoveList.AddMove(mv)
                            End If
                        End If
                    End If
                End If
                ' Third tier: with no destination yet, the front's coordinates are seeded with 0
                ' in a matrix filled with 9999, expanded with the friendly supply move type, and
                ' the reachable hex with the lowest value is chosen. Hexes left at 9999 never beat
                ' the 9999 start.
                If bestX = -1 And ai.game.Data.UnitObj(unitID).DidMove = False And ai.game.Data.UnitObj(unitID).DidAttack = False Then
                    clone = New AIMatrix(ai, Width, Height, Top, Left)
                    clone.SetAllValuesTo(9999)
                    For i = 0 To front.coordCount
                        clone.Value(GetMatrixX(front.Coords(i).x), front.Coords(i).y - Top) = 0
                    Next i
                    bestHexValue = 9999
                    clone.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, Owner, 1, True, True, True, 0, False, 1.0F, 0, Nothing)
                    For i = 0 To Width
                        For u = 0 To Height
                            If Me.MoveCostMove(unitIndex).Value(i, u) <= ai.game.HandyFunctionsObj.GetLowestAp(unitID, False) Then
                                If clone.Value(i, u) < bestHexValue Then
                                    bestHexValue = clone.Value(i, u)
                                    bestX = i
                                    hexIsEnemy = True
                                    bestY = u
                                End If
                            End If
                        Next u
                    Next i
                    If bestX > -1 Then
                        mv = New AIMove
                        mv.UnitAIid = ai.game.Data.UnitObj(unitID).AIid
                        mv.MoveTo.x = GetRealX(bestX)
                        mv.MoveTo.y = bestY + Top
                        mv.MoveTo.onmap = True
                        Me.MoveList.AddMove(mv)
                    End If
                End If
                If bestX = -1 Then
                    bestX = bestX
                End If
            End If
        Next unitIndex
    End Sub

    ''' <summary>
    ''' For each unmoved, unattacked org unit, picks a reachable hex that keeps away from the enemy
    ''' and favours locations or victory points, using MoveCostOrgMove indexed by position in
    ''' front.orgUnits.
    ''' </summary>
    Public Sub SetOrgMove()
        Dim bestHexValue As Integer
        Dim bestX As Integer
        Dim bestY As Integer
        Dim i As Integer
        Dim u As Integer
        Dim hexValue As Integer
        Dim mv As AIMove
        Dim unitIndex As Integer
        Dim unitID As Integer
        Dim tooEndCoord As Coordinate
        MoveList = New AIMoveList

        'Loops through the front.units, trying to find a move for each of them
        If Me.front.FrontID = 4000 Then
            unitIndex = unitIndex
        End If
        For unitIndex = 0 To front.orgUnits.counter
            unitID = ai.game.HandyFunctionsObj.GetUnitByAIid(front.orgUnits.AIid(unitIndex))
            If unitID > -1 Then
                If ai.game.Data.UnitObj(unitID).DidMove = False And ai.game.Data.UnitObj(unitID).DidAttack = False Then
                    bestHexValue = -9999
                    bestX = -1
                    For i = 0 To Width
                        For u = 0 To Height
                            ' Only hexes within this turn's lowest AP are scored.
                            If Me.MoveCostOrgMove(unitIndex).Value(i, u) <= ai.game.HandyFunctionsObj.GetLowestAp(unitID, False) Then

                                hexValue = 0
                                ' Hexes 1 to 10 from the enemy lose 30 * (10 - distance): -270 at
                                ' distance 1 and -30 at distance 9. Distance 0 or above 10 costs
                                ' nothing.
                                If enemyDistance.Value(i, u) >= 1 And enemyDistance.Value(i, u) <= 10 Then
                                    hexValue -= 30 * (10 - enemyDistance.Value(i, u))
                                End If
                                ' A hex with a location or a positive VP value gains 50; for
                                ' example, a location 8 from the enemy scores -60 + 50 = -10.
                                If ai.map.HexObj(GetRealX(i), u + Top).Location > -1 Or ai.map.HexObj(GetRealX(i), u + Top).VP > 0 Then
                                    hexValue += 50
                                End If

                                ' The -9999 start means some reachable hex always wins if one
                                ' exists; a strict greater-than keeps the first found among ties.
                                If hexValue > bestHexValue Then
                                    bestHexValue = hexValue
                                    bestX = i
                                    bestY = u
                                End If
                            End If
                        Next u
                    Next i

                    ' No move is added when the best hex is the one the unit already occupies.
                    If Not (bestX = -1) AndAlso Not (ai.game.Data.UnitObj(unitID).x = GetRealX(bestX) And ai.game.Data.UnitObj(unitID).y = bestY + Top) Then
                        tooEndCoord.onmap = True
                        tooEndCoord.x = bestX
                        tooEndCoord.y = bestY
                        If tooEndCoord.onmap = True Then
                            mv = New AIMove
                            mv.UnitAIid = ai.game.Data.UnitObj(unitID).AIid
                            mv.MoveTo.x = GetRealX(bestX)
                            mv.MoveTo.y = bestY + Top
                            mv.MoveTo.onmap = True
                            Me.MoveList.AddMove(mv)
                        End If
                    End If
                End If
            End If
        Next unitIndex
    End Sub

    Public Sub SetEscapeAttack()


    End Sub

End Class
