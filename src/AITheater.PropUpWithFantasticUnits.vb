' Adds extra fictive strength to the tTroops matrix on a few chosen hexes ahead of a strong front,
' so that later planning sees troops there. Guards first require the front's added fictive power,
' average strength and own power to be large against the enemy. A unit count and a per-unit bonus
' are then derived from the front's units. A scratch matrix scores hexes by their distance from
' own-regime hexes, and up to nine passes each place the bonus on the best-scoring reachable road
' hex. Each placement raises EnemyMoveLimit in three rings around it and marks those rings in the
' scratch matrix, which pushes later picks away.
Partial Public Class AITheater
    Public Sub propUpWithFantasticUnits(ByVal EnemyMoveLimit As AIMatrix, ByVal tTroops As AIMatrix, ByVal tOwner As AIMatrix)
        ' Each guard ends the method before any matrix is changed, and all three must pass before
        ' the power-under-front check below.
        If front.addedFictivePower <= front.enemyPower / 2 Then
            Exit Sub
        End If
        If front.AverageStrength < 4.3 Then
            Exit Sub
        End If
        ' Compares a third of the AI's per-enemy-hex power figure with the enemy power per front
        ' hex, rounded by CInt.
        If ai.VAR_POWERPERENEMYHEX / 3 < CInt(front.enemyPower / front.FrontHexes) Then
            Exit Sub
        End If

        Dim currhex As Coordinate
        Dim currhex2 As Coordinate
        Dim currhex3 As Coordinate
        Dim i As Integer
        Dim j As Integer
        Dim ii As Integer
        Dim jj As Integer
        Dim EnemyNear As Integer
        Dim TargetPowerMax As Integer
        Dim LowestStack As Integer
        Dim iii As Integer
        Dim jjj As Integer
        Dim iiii As Integer
        Dim jjjj As Integer
        Dim iiiii As Integer
        Dim jjjjj As Integer
        Dim unitCount As Integer
        Dim ActionPointsUsed As Integer
        Dim adderPower As Integer
        Dim tmatrix As AIMatrix

        'remove fantasy foer fremd und eigen
        Dim power As Integer = front.GetPowerUnderFront(True)
        ' Own power under the front must be at least six times the enemy power, so 1200 own power
        ' allows at most 200 enemy power.
        If power / 6 < front.enemyPower Then
            Exit Sub
        End If

        ' Worked example: 6 units (counter 5) give unitCount CInt(6/3)=2, and an addedFictivePower
        ' of 600 gives a bonus of CInt(300/2)=150. CInt rounds halves to even.
        unitCount = CInt((front.units.counter + 1) / 3)
        adderPower = 0
        If unitCount > 0 Then
            adderPower = CInt(CInt(front.addedFictivePower / 2) / unitCount)
        End If
        TargetPowerMax = 0
        If front.units.counter > -1 Then
            TargetPowerMax = CInt(power / (front.units.counter + 1))
        End If
        ' The bonus is clamped between a tenth and a third of the average own power per unit. In
        ' the example, 1200 power over 6 units gives 200, so 150 drops to CInt(66.67)=67.
        If adderPower > TargetPowerMax / 3 Then
            adderPower = CInt(TargetPowerMax / 3)
        End If
        If adderPower < TargetPowerMax / 10 Then
            adderPower = CInt(TargetPowerMax / 10)
        End If
        ' Allows at most one unit per three front hexes; with 12 hexes the cap is 4, so the
        ' example's 2 stays.
        If unitCount > CInt(front.FrontHexes / 3) Then
            unitCount = CInt(front.FrontHexes / 3)
        End If
        ' Small counts on wide fronts are spread over more hexes with a thinner bonus. Both steps
        ' can chain, turning 1 into 3 with the bonus divided by nine. In the example, 12 hexes
        ' lift 2 to 3, and 67 becomes 22.
        If unitCount = 1 And front.FrontHexes >= 5 Then
            unitCount = 2
            adderPower = CInt(adderPower / 3)
        End If
        If unitCount = 2 And front.FrontHexes >= 10 Then
            unitCount = 3
            adderPower = CInt(adderPower / 3)
        End If

        ' In the scratch matrix, 1 marks own-regime hexes and their neighbours and 2 marks the
        ' ring beyond. After placements, 3 and 4 mark the outer rings, and 0 means unmarked.
        tmatrix = New AIMatrix(ai, Width, Height, Top, Left)
        ActionPointsUsed = 40

        For i = 0 To Width
            For j = 0 To Height
                If ai.game.Data.MapObj(0).HexObj(GetRealX(i), j + Top).Regime = ai.game.Data.Turn Then
                    tmatrix.Value(i, j) = 1
                    'friend
                    For ii = 1 To 6
                        ' Neighbours are taken in local matrix coordinates and bounds-checked
                        ' against Width and Height before indexing; a value already set is never
                        ' overwritten here.
                        currhex = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(i, j, 0, ii)
                        If currhex.onmap And currhex.x >= 0 And currhex.y >= 0 And currhex.x <= Width And currhex.y <= Height Then
                            If tmatrix.Value(currhex.x, currhex.y) = 0 Then
                                tmatrix.Value(currhex.x, currhex.y) = 1
                                For jj = 1 To 6
                                    currhex2 = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(currhex.x, currhex.y, 0, jj)
                                    If currhex2.onmap And currhex2.x >= 0 And currhex2.y >= 0 And currhex2.x <= Width And currhex2.y <= Height Then
                                        If tmatrix.Value(currhex2.x, currhex2.y) = 0 Then
                                            tmatrix.Value(currhex2.x, currhex2.y) = 2
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            Next
        Next

        ' Runs at most nine passes. A pass does nothing once all units are placed, and a pass that
        ' finds no positive score leaves unitCount unchanged.
        For iiii = 1 To 9
            If unitCount > 0 Then
                TargetPowerMax = 0
                ii = -1
                For i = 0 To Width
                    For j = 0 To Height
                        ' A candidate must lie in this front's attack or extra-defence area and be
                        ' reachable with at least ActionPointsUsed. It must also have owner value
                        ' 2, carry no troops, have a road and not be marked 1 or 2.
                        If (FrontAreaForAttack.Value(i, j) = front.frontId Or frontAreaForExtraDefend.Value(i, j) = front.frontId) And TroopsReach.Value(i, j) >= ActionPointsUsed And tOwner.Value(i, j) = 2 And (tmatrix.Value(i, j) = 0 Or tmatrix.Value(i, j) > 2) And (vpMatrix.Value(i, j) > 0 Or Advance.Value(i, j) > 0 Or True) And tTroops.Value(i, j) < 1 AndAlso ai.game.HandyFunctionsObj.HasHexRoad(GetRealX(i), j + Top, 0) Then
                            ' The score is the largest of the schwerpunktMatrix, Advance and
                            ' vpMatrix values (floored at 0) times 100, divided by 3 or 4 in the
                            ' outer marked rings.
                            LowestStack = CInt(Math.Max(Math.Max(0, schwerpunktMatrix.Value(i, j)), Math.Max(Advance.Value(i, j), vpMatrix.Value(i, j))) * 100)
                            If tmatrix.Value(i, j) > 1 Then LowestStack = CInt(LowestStack / tmatrix.Value(i, j))
                            ' When enemy units exist, hexes with EnemyMoveLimit above 20 are ruled
                            ' out. Earlier placements set 50, 40 and 25 around themselves, so
                            ' later picks stay at least three steps away.
                            If EnemyUnitCounter > -1 AndAlso EnemyMoveLimit.Value(i, j) > 20 Then LowestStack = -1
                            ' The strict comparison keeps the first hex in scan order (i outer, j
                            ' inner) on ties, and zero or negative scores never win.
                            If LowestStack > TargetPowerMax Then
                                TargetPowerMax = LowestStack
                                ii = i
                                jj = j
                            End If
                        End If
                    Next
                Next
                ' The chosen hex gets the bonus added to tTroops and is marked 1, which keeps it
                ' out of later passes.
                If TargetPowerMax > 0 And ii > -1 Then
                    tTroops.Value(ii, jj) += adderPower
                    unitCount -= 1
                    'out of this comes the mARKER TO BE MARKED
                    tmatrix.Value(ii, jj) = 1

                    'threatmatrix
                    If Not IsNothing(EnemyMoveLimit) Then
                        ' Each ring only raises EnemyMoveLimit to its floor (50, 40, 25, 10 from
                        ' the centre outwards) and never lowers a higher value.
                        If 50 > EnemyMoveLimit.Value(ii, jj) Then
                            EnemyMoveLimit.Value(ii, jj) += 50 - EnemyMoveLimit.Value(ii, jj)
                        End If
                        For iii = 1 To 6
                            currhex = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(ii, jj, 0, iii)
                            If currhex.onmap And currhex.x >= 0 And currhex.y >= 0 And currhex.x <= Width And currhex.y <= Height Then
                                If 40 > EnemyMoveLimit.Value(currhex.x, currhex.y) Then
                                    EnemyMoveLimit.Value(currhex.x, currhex.y) += 40 - EnemyMoveLimit.Value(currhex.x, currhex.y)
                                End If

                                ' A ring mark only replaces an unmarked or farther mark, so a hex
                                ' keeps the nearest ring it has been given.
                                If tmatrix.Value(currhex.x, currhex.y) = 0 Or tmatrix.Value(currhex.x, currhex.y) > 2 Then
                                    tmatrix.Value(currhex.x, currhex.y) = 2
                                End If
                                For jjj = 1 To 6
                                    currhex2 = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(currhex.x, currhex.y, 0, jjj)
                                    If currhex2.onmap And currhex2.x >= 0 And currhex2.y >= 0 And currhex2.x <= Width And currhex2.y <= Height Then
                                        If 25 > EnemyMoveLimit.Value(currhex2.x, currhex2.y) Then
                                            EnemyMoveLimit.Value(currhex2.x, currhex2.y) += 25 - EnemyMoveLimit.Value(currhex2.x, currhex2.y)
                                        End If

                                        If tmatrix.Value(currhex2.x, currhex2.y) = 0 Or tmatrix.Value(currhex2.x, currhex2.y) > 3 Then
                                            tmatrix.Value(currhex2.x, currhex2.y) = 3
                                        End If
                                        For jjjj = 1 To 6
                                            currhex3 = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(currhex2.x, currhex2.y, 0, jjjj)
                                            If currhex3.onmap And currhex3.x >= 0 And currhex3.y >= 0 And currhex3.x <= Width And currhex3.y <= Height Then
                                                If 10 > EnemyMoveLimit.Value(currhex3.x, currhex3.y) Then
                                                    EnemyMoveLimit.Value(currhex3.x, currhex3.y) += 10 - EnemyMoveLimit.Value(currhex3.x, currhex3.y)
                                                End If

                                                If tmatrix.Value(currhex3.x, currhex3.y) = 0 Or tmatrix.Value(currhex3.x, currhex3.y) > 4 Then
                                                    tmatrix.Value(currhex3.x, currhex3.y) = 4
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
                ' The reach requirement shrinks on each pass that still has units to place, giving
                ' 40, 30, 22, 16, 12, 9, 7, 5, 4 under CInt's half-to-even rounding. Later passes
                ' can therefore accept hexes with lower TroopsReach values.
                ActionPointsUsed = CInt(ActionPointsUsed * 0.75)
            End If
        Next
    End Sub

End Class
