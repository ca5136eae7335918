' Chooses defensive moves for one front of the AI theater. Each of the three routines clears
' MoveList, scans the front's matrices for one target hex, picks at most one unit for it and
' stores an AIMove plus a Score. SetDefendArtMove places artillery at a set distance from the
' enemy. SetRetreatDefendMove takes the most pressured unit hex and finds the best hex for that
' unit. SetDefendMoveBACKUP sends a unit to the hex with the worst force ratio. All three share
' triedX/triedY, MoveList, Score and the per-unit move-cost and move-from maps. Hexes that fail
' are added to the ByRef pass lists so later calls skip them.
Partial Public Class AITheater

    ''' <summary>
    ''' Works in two passes. First it scores every candidate hex by how far its enemy distance is
    ''' from a desired distance, lowest score wins. Then it looks for the artillery unit that can
    ''' reach that hex most cheaply and would gain by moving there. Results go into MoveList and
    ''' Score; a hex that got no unit goes into one of the pass lists.
    ''' </summary>
    Public Sub SetDefendArtMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList, ByVal stimulateDefend As Integer, Optional ByVal MoveToFrontline As Boolean = False) 'AI ORDERS
        'find place for artillery unit
        Dim VAR_DESIRED_ENEMY_DISTANCE As Integer = 2
        ' Desired enemy distance is 2 by default and 12 when Product is 6 or higher.
        If TGame.Data.Product >= 6 Then
            VAR_DESIRED_ENEMY_DISTANCE = 12
            If VAR_DESIRED_ENEMY_DISTANCE < 1 Then VAR_DESIRED_ENEMY_DISTANCE = 1
        End If
        ' Score tiers: an exact match on the desired distance costs 0, being one, two or three
        ' hexes short costs 150, 250 or 400, and anything else is charged a penalty that grows
        ' with the gap.
        Const VAR_MOVE_SCORE_0 As Integer = 0
        Const VAR_MOVE_SCORE_1 As Integer = 150
        Const VAR_MOVE_SCORE_2 As Integer = 250
        Const VAR_MOVE_SCORE_3 As Integer = 400
        Const VAR_MOVE_SCORE_PENALTY_FAR As Integer = 600
        Const VAR_MOVE_SCORE_PENALTY_CLOSE As Integer = 500

        Dim x As Integer
        Dim y As Integer
        ' 9999 doubles as the "nothing found" sentinel tested after the scan.
        Dim LowestScore As Integer = 9999
        Dim lowestX As Integer
        Dim lowestY As Integer
        Dim i As Integer
        Dim enemyD As Integer
        Dim t As Integer
        Dim MoveFound As Boolean

        'set move for dedicated artillery in front
        MoveList = New AIMoveList
        ' Reset so callers see -1 unless a hex is actually chosen below.
        triedX = -1
        triedY = -1
        ' Matrix coordinates run from 0 to Width and 0 to Height inclusive; GetRealX and Top turn
        ' them back into map coordinates.
        For x = 0 To Width Step 1
            For y = 0 To Height Step 1
                If Me.Owner.Value(x, y) = 1 Then
                    ' In VB And binds tighter than Or, so this reads: FrontArea matches, or
                    ' (FrontAreaForAttack matches and allTroops is 0).
                    If Me.FrontArea.Value(x, y) = front.FrontID Or Me.FrontAreaForAttack.Value(x, y) = front.FrontID And Me.allTroops.Value(x, y) = 0 Then
                        MoveFound = False
                        ' A hex is a candidate only if at least one artillery unit's move-cost map
                        ' reaches it below 9999. MoveCostArtMove is indexed in step with
                        ' front.artUnits.
                        For i = 0 To front.artUnits.counter Step 1
                            If Me.MoveCostArtMove(i).Value(x, y) < 9999 Then MoveFound = True
                        Next i
                        If MoveFound Then
                            ' Example with desired distance 12: distance 10 scores 250, distance
                            ' 14 scores 600 + 200*2 = 1000, and distance 5 scores 600 + 200*7 =
                            ' 2000.
                            If Me.enemyDistance.Value(x, y) = VAR_DESIRED_ENEMY_DISTANCE Then
                                enemyD = VAR_MOVE_SCORE_0
                            ElseIf Me.enemyDistance.Value(x, y) = VAR_DESIRED_ENEMY_DISTANCE - 1 Then
                                enemyD = VAR_MOVE_SCORE_1
                            ElseIf Me.enemyDistance.Value(x, y) = VAR_DESIRED_ENEMY_DISTANCE - 2 Then
                                enemyD = VAR_MOVE_SCORE_2
                            ElseIf Me.enemyDistance.Value(x, y) = VAR_DESIRED_ENEMY_DISTANCE - 3 Then
                                enemyD = VAR_MOVE_SCORE_3
                            ElseIf Me.enemyDistance.Value(x, y) > VAR_DESIRED_ENEMY_DISTANCE Then
                                enemyD = VAR_MOVE_SCORE_PENALTY_FAR + 200 * (Me.enemyDistance.Value(x, y) - VAR_DESIRED_ENEMY_DISTANCE)
                            ElseIf Me.enemyDistance.Value(x, y) < VAR_DESIRED_ENEMY_DISTANCE Then
                                enemyD = VAR_MOVE_SCORE_PENALTY_FAR + 200 * (VAR_DESIRED_ENEMY_DISTANCE - Me.enemyDistance.Value(x, y))
                            Else
                                enemyD = 999999
                            End If
                            ' Hexes with higher defend importance get lower, better scores; CInt
                            ' rounds the tenth.
                            enemyD -= CInt(HexDefendImportance(x, y) / 10)
                            ' The halvings and thirds below are Integer-to-Double divisions
                            ' rounded back on assignment. Example: 1000 on a road becomes 500, on
                            ' a VP hex 250, past rule 1 83, past rule 2 28.
                            If ai.game.HandyFunctionsObj.HasHexRoad(GetRealX(x), y + Top, 0) Then enemyD = enemyD / 2
                            If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP > 0 Then
                                enemyD = enemyD / 2
                                If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP >= ai.VAR_GARRISON_RULE1_MIN_VP Then enemyD = enemyD / 3
                                If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP >= ai.VAR_GARRISON_RULE2_MIN_VP Then enemyD = enemyD / 3
                            End If
                            ' Location2 above -1 means the hex holds a location; a supply-source
                            ' location divides the score by 16.
                            If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Location2 > -1 Then
                                If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Location2).Type).isSupplySource Then
                                    enemyD = enemyD / 16
                                End If
                            End If
                            ' Landscapes flagged FuzzyOwnerAssured divide the score by 8, so they
                            ' are strongly preferred.
                            If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).LandscapeType).FuzzyOwnerAssured Then
                                enemyD = enemyD / 8
                            End If
                            ' The comparison is strict, so on a tie the first hex found wins (x
                            ' outer loop, y inner). Hexes marked with type 2 in any of the three
                            ' pass lists are skipped.
                            If enemyD < LowestScore Then
                                If Not passList.Exists(x, y, 2) AndAlso Not tempPassList.Exists(x, y, 2) AndAlso Not tryPassList.Exists(x, y, 2) Then
                                    LowestScore = enemyD
                                    lowestX = x
                                    lowestY = y
                                End If
                            End If
                        End If
                    End If
                End If
            Next y
        Next x

        ' Scores can be negative after the importance bonus; any score under the sentinel counts
        ' as a found hex.
        If LowestScore < 9999 Then
            triedX = lowestX
            triedY = lowestY
            Dim MovedUnits As UnitList
            MovedUnits = New UnitList
            Dim MoveDone As Boolean
            Dim LowestScore2 As Integer
            Dim lowestUnitNr As Integer
            Dim lowestMoveNr As Integer
            Dim lowestUnit As Integer
            Dim lowestMoveFrom As Coordinate
            Dim moveFromHexEnemyDist As Integer
            Dim toHexEnemyDistOld As Integer
            Dim toHexEnemyDist As Integer
            Do
                MoveDone = False
                LowestScore2 = 9999
                ' Second pass: picks the unit with the lowest move cost to the chosen hex, but
                ' only among units whose score at the target beats their score at their current
                ' hex.
                For t = 0 To front.artUnits.counter Step 1
                    lowestUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(t))

                    If lowestUnit > -1 Then
                        ' Range defaults to 2. From Product 6 on it comes from the unit's max
                        ' artillery range, tapered at longer ranges. Example: 10 becomes 9, then
                        ' 8, then 6; 6 becomes 5, then 4; 4 becomes 3.
                        Dim range As Integer = 2
                        If TGame.Data.Product >= 6 Then
                            range = TGame.HandyFunctionsObj.GetMaxArtRange(lowestUnit, 0)
                            If range < 1 Then range = 1
                            If range > 3 Then range = range - 1
                            If range > 5 Then range = range - 1
                            If range > 7 Then range = range - 2
                            If range > 9 Then range = range - 2
                        End If
                        ' MovedUnits is new in this call, so on the first pass it holds no one.
                        If Not MovedUnits.CheckIfPresent(lowestUnit) Then
                            ' Cheap pre-filter: a unit can only win if its move cost to the target
                            ' is below the best cost so far.
                            If Me.MoveCostArtMove(t).Value(lowestX, lowestY) < LowestScore2 Then
                                ' With MoveToFrontline only units that have neither moved nor
                                ' attacked this turn qualify; otherwise any unit does.
                                If (Not MoveToFrontline) Or (Not ai.game.Data.UnitObj(lowestUnit).DidMove And Not ai.game.Data.UnitObj(lowestUnit).DidAttack) Then
                                    ' Unit position in matrix coordinates, for comparison with
                                    ' lowestX/lowestY.
                                    Dim UnitToX As Integer = GetMatrixX(ai.game.Data.UnitObj(lowestUnit).X)
                                    Dim UnitToY As Integer = ai.game.Data.UnitObj(lowestUnit).Y - Top
                                    ' A unit already on the target hex is never picked.
                                    If Not (UnitToX = lowestX And UnitToY = lowestY) Then
                                        ' Target score relative to this unit's range. Being too
                                        ' far costs 600 plus 150 per hex; being too close costs
                                        ' 500 plus 100 per hex. Example with range 4: distance 1
                                        ' scores 400 and distance 0 scores 900.
                                        If Me.enemyDistance.Value(lowestX, lowestY) = range Then
                                            enemyD = VAR_MOVE_SCORE_0
                                        ElseIf Me.enemyDistance.Value(lowestX, lowestY) = range - 1 Then
                                            enemyD = VAR_MOVE_SCORE_1
                                        ElseIf Me.enemyDistance.Value(lowestX, lowestY) = range - 2 Then
                                            enemyD = VAR_MOVE_SCORE_2
                                        ElseIf Me.enemyDistance.Value(lowestX, lowestY) = range - 3 Then
                                            enemyD = VAR_MOVE_SCORE_3
                                        ElseIf Me.enemyDistance.Value(lowestX, lowestY) > range Then
                                            enemyD = VAR_MOVE_SCORE_PENALTY_FAR + (Me.enemyDistance.Value(lowestX, lowestY) - range) * 150
                                        ElseIf Me.enemyDistance.Value(lowestX, lowestY) < range Then
                                            enemyD = VAR_MOVE_SCORE_PENALTY_CLOSE + (range - Me.enemyDistance.Value(lowestX, lowestY)) * 100
                                        Else
                                            enemyD = 999999
                                        End If
                                        ' Same scale for the hex the unit stands on now, so the
                                        ' two can be compared directly.
                                        If Me.enemyDistance.Value(UnitToX, UnitToY) = range Then
                                            moveFromHexEnemyDist = VAR_MOVE_SCORE_0
                                        ElseIf Me.enemyDistance.Value(UnitToX, UnitToY) = range - 1 Then
                                            moveFromHexEnemyDist = VAR_MOVE_SCORE_1
                                        ElseIf Me.enemyDistance.Value(UnitToX, UnitToY) = range - 2 Then
                                            moveFromHexEnemyDist = VAR_MOVE_SCORE_2
                                        ElseIf Me.enemyDistance.Value(UnitToX, UnitToY) = range - 3 Then
                                            moveFromHexEnemyDist = VAR_MOVE_SCORE_3
                                        ElseIf Me.enemyDistance.Value(UnitToX, UnitToY) > range Then
                                            moveFromHexEnemyDist = VAR_MOVE_SCORE_PENALTY_FAR + (Me.enemyDistance.Value(UnitToX, UnitToY) - range) * 150
                                        ElseIf Me.enemyDistance.Value(UnitToX, UnitToY) < range Then
                                            moveFromHexEnemyDist = VAR_MOVE_SCORE_PENALTY_CLOSE + (range - Me.enemyDistance.Value(UnitToX, UnitToY)) * 100
                                        Else
                                            moveFromHexEnemyDist = 999999
                                        End If

                                        moveFromHexEnemyDist = moveFromHexEnemyDist - CInt(Me.HexDefendImportance(UnitToX, UnitToY) / 10)
                                        enemyD = enemyD - CInt(Me.HexDefendImportance(lowestX, lowestY) / 10)
                                        ' Half the move cost is added to the target only, so a
                                        ' move must gain more than its travel cost to pay off.
                                        enemyD += CInt(Me.MoveCostArtMove(t).Value(lowestX, lowestY) / 2)
                                        toHexEnemyDistOld = moveFromHexEnemyDist
                                        toHexEnemyDist = enemyD
                                        ' Example with range 4: the current hex at distance 5
                                        ' scores 750, and a target at distance 4 with move cost 40
                                        ' scores 20. The unit qualifies if 40 is also below the
                                        ' best cost so far.
                                        If toHexEnemyDist < toHexEnemyDistOld And LowestScore2 > Me.MoveCostArtMove(t).Value(lowestX, lowestY) Then
                                            LowestScore2 = Me.MoveCostArtMove(t).Value(lowestX, lowestY)
                                            lowestUnitNr = lowestUnit
                                            lowestMoveFrom = Me.MoveFromArtMove(t).Value(lowestX, lowestY)
                                            lowestMoveNr = t
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next t
                ' A unit is accepted only with a cost under 999. Otherwise the target hex goes to
                ' tempPassList.
                If LowestScore2 < 999 Then
                    'add to movelist
                    MovedUnits.add(lowestUnitNr, lowestMoveNr, -1, -1)
                Else
                    tempPassList.AddCoord(lowestX, lowestY, 2)
                End If
                ' MoveDone is cleared before the Until test, so the Do body runs exactly once and
                ' at most one unit is added.
                MoveDone = False

            Loop Until MoveDone = False

            If MovedUnits.counter > -1 Then
                For t = 0 To MovedUnits.counter Step 1
                    lowestUnit = MovedUnits.unr(t)
                    ' data holds the artillery index t that was stored with the unit, so the
                    ' matching MoveCostArtMove/MoveFromArtMove maps are used.
                    lowestMoveNr = MovedUnits.data(t)

                    Dim toHex As Coordinate
                    toHex.onmap = True
                    toHex.x = lowestX
                    toHex.y = lowestY
                    ' For frontline moves, walks back along the move-from chain until the path
                    ' cost fits within the unit's lowest AP, capped at 99 steps. If a step leaves
                    ' the map, onmap goes False and no move is made.
                    If MoveToFrontline = True Then
                        i = 0
                        While toHex.onmap And i < 99
                            i += 1
                            If MoveCostArtMove(lowestMoveNr).Value(toHex.x, toHex.y) > ai.game.HandyFunctionsObj.GetLowestAp(lowestUnit, False) Then
                                toHex = MoveFromArtMove(lowestMoveNr).Value(toHex.x, toHex.y)
                            Else
                                Exit While
                            End If
                        End While
                        ' lowestX/lowestY are overwritten with the reachable hex, so later
                        ' iterations and the move below use the shortened destination.
                        lowestX = toHex.x
                        lowestY = toHex.y
                    End If

                    If toHex.onmap Then
                        Dim t2 As New AIMove
                        t2.UnitAIid = ai.game.Data.UnitObj(lowestUnit).AIid
                        t2.IsArt = True
                        ' Converts matrix coordinates back to map coordinates.
                        t2.MoveTo.x = GetRealX(lowestX)
                        t2.MoveTo.y = lowestY + Top
                        t2.MoveTo.onmap = True
                        MoveList.AddMove(t2)
                        ' ArtPresent marks the list as holding an artillery move.
                        MoveList.ArtPresent = True
                    End If

                Next t
            Else
                ' No unit could use the hex, so it is put in passList and later calls skip it.
                passList.AddCoord(lowestX, lowestY, 2)
            End If
        End If
        If MoveList.Counter > -1 Then
            ' Score = 200 minus the hex score minus twice stimulateDefend, floored at 0. Example:
            ' 200 - 28 - 2*10 = 152.
            Score = 200 - LowestScore - stimulateDefend * 2
            If Score < 0 Then Score = 0
        End If
    End Sub

    ''' <summary>
    ''' Finds the unit hex under the most enemy pressure within MaxDist. It then scores every
    ''' reachable owned hex for the unit standing there and emits a single move to the
    ''' lowest-scoring destination. It returns right after the first move it makes.
    ''' </summary>
    Public Sub SetRetreatDefendMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList, ByVal stimulateDefend As Integer, Optional MoveToFrontline As Boolean = False, Optional ByVal MaxDist As Integer = 3, Optional ByVal blockAlreadyMoved As Boolean = False) 'AI ORDERS
        Dim x As Integer, y As Integer
        Dim i As Integer
        Dim t As Integer
        ' Here LowestScore first tracks a maximum (pressure); later it is reused as a minimum for
        ' destination scores.
        Dim LowestScore As Integer = -9999
        Dim lowestX As Integer
        Dim lowestY As Integer
        Dim lowestScorePress2 As Integer
        Dim retreatMatrix As AIMatrix
        Dim pressure As Integer

        MoveList = New AIMoveList
        triedX = -1
        triedY = -1

        ' Builds a retreat weighting matrix. Fronts with stance 1 or 4 are merged into this
        ' front's id, every other value is zeroed, and this front becomes 1. The result then goes
        ' through the expand, mask, scale and average steps in this order.
        retreatMatrix = ai.SetFrontAreaMatrix(Me, Owner, front.FrontID, True, False, False)
        For i = 0 To Me.frontList.Counter Step 1
            If frontList.Front(i).Stance = 1 Or frontList.Front(i).Stance = 4 Then
                retreatMatrix.SetValueXToValueY(frontList.Front(i).FrontID, front.FrontID)
            End If
        Next i
        retreatMatrix.SetAllValuesNotValueXTo(0, front.FrontID)
        retreatMatrix.SetValueXToValueY(front.FrontID, 1)

        retreatMatrix.ExpandAndAddValueForSameRegime(99)
        retreatMatrix.RemoveValuesByMask(Owner, 2, -1)
        retreatMatrix.MultiplyAllValues(1000)
        retreatMatrix.RemoveValuesByMask(enemyDistance, 1, -1)
        retreatMatrix = retreatMatrix.AverageValuesForSameRegime(5, Owner, False, -1)

        ' Collects reference values from hexes with FriendlySupply below the 25% range and enemy
        ' distance 1 to 5. It tracks the highest and lowest positive retreat values on this front,
        ' the highest overall, and the average at enemy distance 1.
        Dim maxFrontVal As Integer = 0
        Dim minFrontVal As Integer = 999999
        Dim maxVal As Integer = 0
        Dim avFriend As Integer = 0
        Dim avNum As Integer = 0
        Dim x2 As Integer
        Dim y2 As Integer
        For x2 = 0 To Width Step 1
            For y2 = 0 To Height Step 1
                If Me.FriendlySupply.Value(x2, y2) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    If enemyDistance.Value(x2, y2) >= 1 And enemyDistance.Value(x2, y2) <= 5 Then
                        If Me.FrontArea.Value(x2, y2) = front.FrontID Then
                            If retreatMatrix.Value(x2, y2) > maxFrontVal Then maxFrontVal = retreatMatrix.Value(x2, y2)
                            If retreatMatrix.Value(x2, y2) > 0 And retreatMatrix.Value(x2, y2) < minFrontVal Then minFrontVal = retreatMatrix.Value(x2, y2)
                        End If
                        If retreatMatrix.Value(x2, y2) > maxVal Then maxVal = retreatMatrix.Value(x2, y2)
                        If Me.enemyDistance.Value(x2, y2) = 1 And retreatMatrix.Value(x2, y2) > 0 Then
                            avFriend += retreatMatrix.Value(x2, y2)
                            avNum += 1
                        End If
                    End If
                End If
            Next y2
        Next x2
        ' If no front hex had a positive value under those filters, rescans the whole matrix
        ' without them.
        If maxFrontVal = 0 Then
            For x2 = 0 To Width Step 1
                For y2 = 0 To Height Step 1
                    If Me.FrontArea.Value(x2, y2) = front.FrontID Then
                        If retreatMatrix.Value(x2, y2) > maxFrontVal Then maxFrontVal = retreatMatrix.Value(x2, y2)
                        If retreatMatrix.Value(x2, y2) > 0 And retreatMatrix.Value(x2, y2) < minFrontVal Then minFrontVal = retreatMatrix.Value(x2, y2)
                    End If
                    If retreatMatrix.Value(x2, y2) > maxVal Then maxVal = retreatMatrix.Value(x2, y2)
                Next y2
            Next x2
        End If
        ' These floors stop minFrontVal from being a tiny outlier. Example: front max 8000, front
        ' min 1000, average 6000, overall max 30000. The min is raised to 2000, the other two
        ' floors do not apply, and 100 is added for 2100.
        If avNum > 0 Then avFriend = avFriend / avNum
        If minFrontVal < maxFrontVal / 4 Then minFrontVal = maxFrontVal / 4
        If minFrontVal < avFriend / 4 Then minFrontVal = avFriend / 4
        If minFrontVal < maxVal / 24 And maxFrontVal * 3 < maxVal Then minFrontVal = maxVal / 24
        minFrontVal += 100

        LowestScore = -9999
        ' Chooses the origin hex. Only units found by AIid count, and they are skipped when
        ' blockAlreadyMoved is set and they already moved.
        For i = 0 To front.units.counter Step 1
            t = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
            If t = -1 Then Continue For
            x = GetMatrixX(ai.game.Data.UnitObj(t).X)
            y = ai.game.Data.UnitObj(t).Y - Top
            If (Not blockAlreadyMoved) Or (Not ai.game.Data.UnitObj(t).DidMove) Then
                ' Owner value 1 hexes always qualify; Owner value 3 hexes only for units that are
                ' not TempProtector.
                If Me.Owner.Value(x, y) = 1 Or (Me.Owner.Value(x, y) = 3 And Not ai.game.Data.UnitObj(t).TempProtector) Then
                    ' Strictly below MaxDist here, while destinations below allow distance equal
                    ' to MaxDist.
                    If Me.enemyDistance.Value(x, y) < MaxDist Then
                        ' Pressure score: full pressure plus half of EnemyPressure, raised by
                        ' retreatBackup/400, then by a quarter of sqrt(stack+1). Example: 100 + 20
                        ' = 120, backup 200 gives 180, one unit in the hex gives 180 + 64 = 244.
                        lowestScorePress2 = Me.enemyPressureFull.Value(x, y)
                        lowestScorePress2 += CInt(Me.EnemyPressure.Value(x, y) / 2)
                        lowestScorePress2 += CInt((lowestScorePress2 * Me.retreatBackup.Value(x, y)) / 400)
                        If ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Top).UnitCounter >= 0 Then
                            lowestScorePress2 += CInt((lowestScorePress2) * 0.25 * Math.Sqrt(ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Top).UnitCounter + 1))
                        End If
                        ' Strict comparison keeps the first unit on a tie; hexes in any pass list
                        ' are skipped.
                        If lowestScorePress2 > LowestScore Then
                            If Not passList.Exists(x, y, 2) AndAlso Not tempPassList.Exists(x, y, 2) AndAlso Not tryPassList.Exists(x, y, 2) Then
                                LowestScore = lowestScorePress2
                                lowestX = x
                                lowestY = y
                            End If
                        End If
                    End If
                End If
            End If
        Next i
        Dim lowpress As Integer = 0

        If LowestScore > -9999 Then

            lowpress = LowestScore
            triedX = lowestX
            triedY = lowestY

            ' Looks for the unit standing on the chosen hex. MoveCostMove(t) and MoveFromMove(t)
            ' are indexed in step with front.units.
            For t = 0 To front.units.counter Step 1
                Dim lowestUnit As Integer
                lowestUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(t))

                If lowestUnit > -1 Then
                    Dim toHexEnemyDist As Integer
                    Dim unitX As Integer, unitY As Integer
                    unitX = GetMatrixX(ai.game.Data.UnitObj(lowestUnit).X)
                    unitY = ai.game.Data.UnitObj(lowestUnit).Y - Top

                    Dim lowestX2 As Integer = -1, lowestY2 As Integer = -1
                    Dim toHex As Coordinate
                    Dim i2 As Integer

                    If (Not blockAlreadyMoved) Or (Not ai.game.Data.UnitObj(lowestUnit).DidMove) Then
                        If unitX = lowestX And unitY = lowestY And Not ai.game.Data.UnitObj(lowestUnit).TempProtector Then
                            ' Restarts LowestScore as a minimum search over destination scores.
                            LowestScore = 99999999
                            lowestX2 = -1
                            lowestY2 = -1
                            For x = 0 To Width Step 1
                                For y = 0 To Height Step 1
                                    If Me.Owner.Value(x, y) = 1 Then
                                        If Me.MoveCostMove(t).Value(x, y) <= 999 Then
                                            toHex = Nothing
                                            toHex.x = x
                                            toHex.y = y
                                            toHex.onmap = True
                                            toHex.map = 0
                                            i2 = 0
                                            ' Walks back from destination (x,y) through the
                                            ' move-from chain until the predecessor is the unit's
                                            ' own hex. toHex ends as the first step of the path.
                                            ' Example: unit to A to B to (x,y) ends with toHex =
                                            ' A. Bounds checks and a 99-step cap stop the walk,
                                            ' and onmap is used as the exit flag.
                                            Do While toHex.onmap And i2 < 99 And toHex.x <= Width And toHex.y <= Height
                                                If Me.MoveFromMove(t).Value(toHex.x, toHex.y).x = unitX And Me.MoveFromMove(t).Value(toHex.x, toHex.y).y = unitY Then
                                                    toHex.onmap = False
                                                Else
                                                    If Me.MoveFromMove(t).Value(toHex.x, toHex.y).onmap And Me.MoveFromMove(t).Value(toHex.x, toHex.y).x <= Width And Me.MoveFromMove(t).Value(toHex.x, toHex.y).y <= Height Then
                                                        toHex = Me.MoveFromMove(t).Value(toHex.x, toHex.y)
                                                    Else
                                                        toHex.onmap = False
                                                    End If
                                                End If
                                                i2 += 1
                                            Loop
                                            ' The first step must be reachable and within MaxDist
                                            ' of the enemy.
                                            If Me.MoveCostMove(t).Value(toHex.x, toHex.y) <= 999 Then
                                                If Me.enemyDistance.Value(toHex.x, toHex.y) <= MaxDist Then
                                                    ' Base score drops from 250 at enemy distance 1 to
                                                    ' 210 at 5 or more. Lower is better, so destinations
                                                    ' farther from the enemy start slightly ahead.
                                                    toHexEnemyDist = 250
                                                    If Me.enemyDistance.Value(x, y) = 1 Then
                                                        toHexEnemyDist = 250
                                                    ElseIf Me.enemyDistance.Value(x, y) = 2 Then
                                                        toHexEnemyDist = 240
                                                    ElseIf Me.enemyDistance.Value(x, y) = 3 Then
                                                        toHexEnemyDist = 230
                                                    ElseIf Me.enemyDistance.Value(x, y) = 4 Then
                                                        toHexEnemyDist = 220
                                                    ElseIf Me.enemyDistance.Value(x, y) >= 5 Then
                                                        toHexEnemyDist = 210
                                                    End If

                                                    If toHexEnemyDist < 100 Then toHexEnemyDist = 100
                                                    If toHexEnemyDist > 400 Then toHexEnemyDist = 400

                                                    ' Adds the square root of the square root of
                                                    ' troopsstrength at the first step; the unit's own
                                                    ' power is removed if that step is its own hex.
                                                    ' Example: 10000 gives 100, which adds 10.
                                                    pressure = Math.Sqrt(Me.troopsstrength.Value(toHex.x, toHex.y))
                                                    If toHex.x = unitX And toHex.y = unitY Then
                                                        pressure -= ai.game.Data.UnitObj(lowestUnit).TempUnitPowerAbs
                                                        If pressure < 0 Then pressure = 0
                                                    End If

                                                    If pressure > 0 Then toHexEnemyDist += CInt(Math.Sqrt(pressure))
                                                    ' Destinations and first steps marked by EvacuateHex
                                                    ' are made worse, since the lowest score wins.
                                                    If EvacuateHex(x, y) Then toHexEnemyDist = toHexEnemyDist * 3
                                                    If EvacuateHex(toHex.x, toHex.y) Then toHexEnemyDist = toHexEnemyDist * 1.3

                                                    ' Multiplier by destination retreat value relative
                                                    ' to minFrontVal. It is smallest (0.5) between 2.5
                                                    ' and 3.5 times minFrontVal and grows both ways, up
                                                    ' to 21 below half. Example: minFrontVal 2100 and
                                                    ' value 6000 fall in the 0.5 band.
                                                    If minFrontVal > 0 Then
                                                        If retreatMatrix.Value(x, y) < minFrontVal * 0.5 Then
                                                            toHexEnemyDist = toHexEnemyDist * 21
                                                        ElseIf retreatMatrix.Value(x, y) < minFrontVal * 0.65 Then
                                                            toHexEnemyDist = toHexEnemyDist * 16
                                                        ElseIf retreatMatrix.Value(x, y) < minFrontVal * 0.8 Then
                                                            toHexEnemyDist = toHexEnemyDist * 13
                                                        ElseIf retreatMatrix.Value(x, y) < minFrontVal * 0.95 Then
                                                            toHexEnemyDist = toHexEnemyDist * 9
                                                        ElseIf retreatMatrix.Value(x, y) < minFrontVal * 1.1 Then
                                                            toHexEnemyDist = toHexEnemyDist * 5
                                                        ElseIf retreatMatrix.Value(x, y) < minFrontVal * 1.25 Then
                                                            toHexEnemyDist = toHexEnemyDist * 4.25
                                                        ElseIf retreatMatrix.Value(x, y) < minFrontVal * 1.5 Then
                                                            toHexEnemyDist = toHexEnemyDist * 3.5
                                                        ElseIf retreatMatrix.Value(x, y) < minFrontVal * 1.75 Then
                                                            toHexEnemyDist = toHexEnemyDist * 2.75
                                                        ElseIf retreatMatrix.Value(x, y) < minFrontVal * 2 Then
                                                            toHexEnemyDist = toHexEnemyDist * 2
                                                        ElseIf retreatMatrix.Value(x, y) < minFrontVal * 2.5 Then
                                                            toHexEnemyDist = toHexEnemyDist * 1.25
                                                        ElseIf retreatMatrix.Value(x, y) < minFrontVal * 3.5 Then
                                                            toHexEnemyDist = toHexEnemyDist * 0.5
                                                        ElseIf retreatMatrix.Value(x, y) < minFrontVal * 4.5 Then
                                                            toHexEnemyDist = toHexEnemyDist * 1
                                                        ElseIf retreatMatrix.Value(x, y) < minFrontVal * 6 Then
                                                            toHexEnemyDist = toHexEnemyDist * 1.5
                                                        ElseIf retreatMatrix.Value(x, y) < minFrontVal * 8 Then
                                                            toHexEnemyDist = toHexEnemyDist * 2.5
                                                        Else
                                                            toHexEnemyDist = toHexEnemyDist * 4
                                                        End If
                                                    Else
                                                        toHexEnemyDist = toHexEnemyDist * 5
                                                    End If
                                                    ' Unless the front is in a real retreat, first steps
                                                    ' with low retreatBackup are penalised (x3 at 25 or
                                                    ' less, x2 at 50 or less, x1.5 at 75 or less).
                                                    If Not front.RealRetreat Then
                                                        If Me.retreatBackup.Value(toHex.x, toHex.y) <= 25 Then
                                                            toHexEnemyDist += Math.Abs(toHexEnemyDist) * 2
                                                        ElseIf Me.retreatBackup.Value(toHex.x, toHex.y) <= 50 Then
                                                            toHexEnemyDist += Math.Abs(toHexEnemyDist) * 1
                                                        ElseIf Me.retreatBackup.Value(toHex.x, toHex.y) <= 75 Then
                                                            toHexEnemyDist += Math.Abs(CInt(toHexEnemyDist * 0.5))
                                                        End If
                                                        ' -99999 takes the destination out of the running,
                                                        ' because the pick below needs a score above -9999.
                                                        ' This happens when the origin's backup is 50 or
                                                        ' less and lower than the first step's,
                                                        ' LowestRetreatModifierAllowed is 50 or less, and
                                                        ' the front meets any of the three size or strength
                                                        ' tests.
                                                        If Me.retreatBackup.Value(lowestX, lowestY) < Me.retreatBackup.Value(toHex.x, toHex.y) AndAlso (Me.retreatBackup.Value(lowestX, lowestY) <= 50 And Me.LowestRetreatModifierAllowed <= 50) AndAlso (front.UnitCountRatio >= 0.4 Or front.Strength <> 1 Or front.units.counter >= ai.VAR_FRONTLINE_MAX_LENGTH) Then
                                                            toHexEnemyDist = -99999
                                                        End If
                                                    End If
                                                    ' Moving to a hex with higher retreat weight that is
                                                    ' also farther from the enemy is penalised by
                                                    ' sqrt(stack+2) times the score. Example: two other
                                                    ' units on the first step triple the score.
                                                    If retreatMatrix.Value(x, y) > retreatMatrix.Value(unitX, unitY) AndAlso (Me.enemyDistance.Value(x, y) > Me.enemyDistance.Value(unitX, unitY) And Me.enemyDistance.Value(lowestX, lowestY) >= 1) Then
                                                        Dim stackhelp As Integer
                                                        stackhelp = ai.game.Data.MapObj(0).HexObj(Me.GetRealX(toHex.x), toHex.y + Top).UnitCounter
                                                        If toHex.x = unitX And toHex.y = unitY Then stackhelp -= 1
                                                        If stackhelp >= 0 Then
                                                            toHexEnemyDist += Math.Abs(CInt(toHexEnemyDist * Math.Sqrt(1 * (stackhelp + 2))))
                                                        End If
                                                    End If

                                                    ' Twice the move cost is added, so nearer
                                                    ' destinations win when other factors are equal.
                                                    toHexEnemyDist += Me.MoveCostMove(t).Value(x, y) * 2
                                                    If toHexEnemyDist > -9999 And toHexEnemyDist < LowestScore Then
                                                        lowestX2 = x
                                                        lowestY2 = y
                                                        LowestScore = toHexEnemyDist
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If 'owner
                                Next y
                            Next x

                            ' Emits a move only if a destination was found and differs from the
                            ' unit's hex.
                            If lowestX2 > -1 And Not (unitX = lowestX2 And unitY = lowestY2) Then
                                toHex = Nothing
                                toHex.x = lowestX2
                                toHex.y = lowestY2
                                toHex.onmap = True
                                toHex.map = 0
                                Dim toTileMoveCost As Integer = 0
                                If Not (toHex.x = unitX And toHex.y = unitY) Then
                                    Dim t2 As New AIMove
                                    t2.UnitAIid = ai.game.Data.UnitObj(lowestUnit).AIid
                                    t2.MoveTo.x = GetRealX(toHex.x)
                                    t2.MoveTo.y = toHex.y + Top
                                    t2.MoveTo.onmap = True

                                    ' Compresses the score into 0..1000 piecewise. Example: 1200
                                    ' becomes 1025, then 862 (CInt rounds 162.5 to even), so Score
                                    ' is 138.
                                    If LowestScore > 500 Then LowestScore = 500 + CInt((LowestScore - 500) * 0.75)
                                    If LowestScore > 700 Then LowestScore = 700 + CInt((LowestScore - 700) * 0.5)
                                    If LowestScore > 900 Then LowestScore = 900 + CInt((LowestScore - 900) * 0.25)
                                    If LowestScore > 950 Then LowestScore = 950 + CInt((LowestScore - 950) * 0.1)
                                    If LowestScore > 1000 Then LowestScore = 1000
                                    Score = 1000 - LowestScore
                                    MoveList.AddMove(t2)
                                    ' Exiting here keeps the Score just set; only one move is ever
                                    ' made per call.
                                    Exit Sub
                                End If
                            End If
                        End If
                    End If
                End If 'check if unit is here
            Next t ' loop units

            ' No unit on the chosen hex got a move, so the hex goes to passList for later calls.
            passList.AddCoord(lowestX, lowestY, 2)

        End If
        ' Reached only when no move was emitted.
        Score = 0

    End Sub

    ''' <summary>
    ''' Picks the front hex with enemy pressure and the lowest ForceRatio, then sends one unit
    ''' there. A unit is sent only if its origin keeps a strength ratio at least equal to the
    ''' target's after the move, with bottleneck and evacuation rules able to override that test.
    ''' </summary>
    Public Sub SetDefendMoveBACKUP(ByRef passList As PassHexList) 'AI ORDERS
        Dim x As Integer, y As Integer, stance As Integer
        Dim t As Integer
        Dim LowestScore As Integer = -9999
        Dim lowestX As Integer
        Dim lowestY As Integer
        Dim lowestScorePress3 As Integer
        Dim MoveDone As Boolean
        Dim MaxUnitsNew As Integer = 1
        Dim MovedWell As Boolean
        Dim pressure As Integer
        Dim moveFromPressure As Integer
        Dim pressureDiff(,) As Integer
        Dim pressureModif As Integer = 0

        MoveList = New AIMoveList
        For x = 0 To Width
            For y = 0 To Height
                If Me.Owner.Value(x, y) = 1 Then
                    If Me.FrontArea.Value(x, y) = front.FrontID Then
                        If Me.EnemyPressure.Value(x, y) > 0 Then

                            stance = 0
                            ' 100 * (10 / ForceRatio): ForceRatio 50 gives 20, ForceRatio 5 gives
                            ' 200, so weaker hexes score higher.
                            stance += CInt(100 * (10 / Me.ForceRatio.Value(x, y)))
                            If stance > LowestScore Then
                                If Not passList.Exists(x, y, 2) Then
                                    ' Hexes marked by EvacuateHex are never chosen as targets.
                                    If Not EvacuateHex(x, y) Then
                                        LowestScore = stance
                                        lowestX = x
                                        lowestY = y
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next y
        Next x

        If LowestScore > -1 Then

            Dim MovedUnits As UnitList
            MovedUnits = New UnitList

            pressure = Me.troopsstrength.Value(lowestX, lowestY)

            ' pressureDiff records strength already taken from each origin hex; pressureModif
            ' records strength already added to the target in this call.
            ReDim pressureDiff(Width, Height)
            Dim LowestScore2 As Integer
            Dim lowestUnitNr As Integer
            Dim lowestMoveNr As Integer
            Dim lowestUnit As Integer
            Dim lowestMoveFrom As Coordinate
            Dim pressDiff As Integer
            Dim toPressDiff As Integer
            Dim fromPressure As Integer
            Dim toPressure As Integer
            Dim UnitToX As Integer
            Dim UnitToY As Integer
            Do
                MoveDone = False
                LowestScore2 = 9999
                For t = 0 To front.units.counter Step 1
                    lowestUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(t))
                    If lowestUnit > -1 Then
                        If Not MovedUnits.CheckIfPresent(lowestUnit) Then
                            ' Only units cheaper to move than the current best are tested.
                            If Me.MoveCostMove(t).Value(lowestX, lowestY) < LowestScore2 Then
                                UnitToX = GetMatrixX(ai.game.Data.UnitObj(lowestUnit).X)
                                UnitToY = ai.game.Data.UnitObj(lowestUnit).Y - Top
                                If Not (UnitToX = lowestX And UnitToY = lowestY) Then
                                    MovedWell = True

                                    ' Origin ratio after leaving and target ratio after arriving,
                                    ' both as percent of enemy pressure; 999 when pressure is 0.
                                    ' Example: origin 300 - 100 against 100 gives 200, and target
                                    ' 50 + 100 against 100 gives 150, so the move is accepted.
                                    pressDiff = Me.EnemyPressure.Value(UnitToX, UnitToY)
                                    fromPressure = Me.troopsstrength.Value(UnitToX, UnitToY)
                                    fromPressure -= ai.game.Data.UnitObj(lowestUnit).TempUnitPower
                                    fromPressure -= pressureDiff(UnitToX, UnitToY)
                                    If pressDiff > 0 Then
                                        moveFromPressure = CInt(fromPressure / pressDiff * 100)
                                    Else
                                        moveFromPressure = 999
                                    End If

                                    toPressDiff = Me.EnemyPressure.Value(lowestX, lowestY)
                                    toPressure = Me.troopsstrength.Value(lowestX, lowestY)
                                    toPressure += pressureModif
                                    toPressure += ai.game.Data.UnitObj(lowestUnit).TempUnitPower
                                    If toPressDiff > 0 Then
                                        lowestScorePress3 = CInt(toPressure / toPressDiff * 100)
                                    Else
                                        lowestScorePress3 = 999
                                    End If


                                    If moveFromPressure < lowestScorePress3 Then MovedWell = False
                                    ' Overrides in order, the later ones winning. An empty target
                                    ' is accepted if the origin still holds strength. If both are
                                    ' left empty, the hex with the higher FriendlyBottleneck wins.
                                    ' A threefold bottleneck difference above 35 with ForceRatio
                                    ' under 50 also decides the case.
                                    If Me.troopsstrength.Value(lowestX, lowestY) = 0 And fromPressure > 0 Then MovedWell = True
                                    If Me.troopsstrength.Value(lowestX, lowestY) = 0 And fromPressure = 0 Then
                                        If Me.FriendlyBottleneck.Value(lowestX, lowestY) > Me.FriendlyBottleneck.Value(UnitToX, UnitToY) Then MovedWell = True
                                    End If
                                    If Me.troopsstrength.Value(lowestX, lowestY) > 0 And Me.FriendlyBottleneck.Value(lowestX, lowestY) > 35 And fromPressure = 0 Then
                                        If Me.FriendlyBottleneck.Value(lowestX, lowestY) / 3 > Me.FriendlyBottleneck.Value(UnitToX, UnitToY) AndAlso Me.ForceRatio.Value(lowestX, lowestY) < 50 Then
                                            MovedWell = True
                                        End If
                                    End If
                                    If Me.troopsstrength.Value(lowestX, lowestY) = 0 And Me.FriendlyBottleneck.Value(UnitToX, UnitToY) > 35 Then
                                        If Me.FriendlyBottleneck.Value(UnitToX, UnitToY) / 3 > Me.FriendlyBottleneck.Value(lowestX, lowestY) AndAlso Me.ForceRatio.Value(UnitToX, UnitToY) < 50 Then
                                            MovedWell = False
                                        End If
                                    End If
                                    ' A unit on an evacuation hex is always accepted for the first
                                    ' unit of the call.
                                    If EvacuateHex(UnitToX, UnitToY) And pressureModif = 0 Then
                                        MovedWell = True
                                    End If
                                    If MovedWell Then
                                        LowestScore2 = Me.MoveCostMove(t).Value(lowestX, lowestY)
                                        lowestUnitNr = lowestUnit
                                        lowestMoveFrom = Me.MoveFromMove(t).Value(lowestX, lowestY)
                                        lowestMoveNr = t
                                    End If

                                End If
                            End If
                        End If
                    End If
                Next t
                ' A cost under 999 is needed. The origin's pressureDiff is raised only when the
                ' path's last step does not come straight from the unit's hex.
                If LowestScore2 < 999 Then
                    'add to movelist
                    MovedUnits.add(lowestUnitNr, lowestMoveNr, -1, -1)
                    UnitToX = GetMatrixX(ai.game.Data.UnitObj(lowestUnitNr).X)
                    UnitToY = ai.game.Data.UnitObj(lowestUnitNr).Y - Top
                    If Not (lowestMoveFrom.x = UnitToX And lowestMoveFrom.y = UnitToY) Then
                        pressureDiff(UnitToX, UnitToY) += ai.game.Data.UnitObj(lowestUnitNr).TempUnitPower
                    End If
                    pressureModif += ai.game.Data.UnitObj(lowestUnitNr).TempUnitPower
                    MoveDone = True

                End If
                ' MaxUnitsNew is 1, so the loop stops after the first accepted unit.
                If MovedUnits.counter + 1 >= MaxUnitsNew Then MoveDone = False

            Loop Until MoveDone = False

            If MovedUnits.counter > -1 Then
                ' Every accepted unit is sent straight to the target hex.
                For t = 0 To MovedUnits.counter Step 1
                    lowestUnit = MovedUnits.unr(t)
                    lowestMoveNr = MovedUnits.data(t)

                    'add to movelist
                    Dim t2 As New AIMove
                    t2.UnitAIid = ai.game.Data.UnitObj(lowestUnit).AIid
                    t2.MoveTo.x = GetRealX(lowestX)
                    t2.MoveTo.y = lowestY + Top
                    t2.MoveTo.onmap = True
                    MoveList.AddMove(t2)
                Next t
            Else
                ' No unit suited the hex, so it is put in passList for later calls.
                passList.AddCoord(lowestX, lowestY, 2)
            End If
        End If
        If MoveList.Counter > -1 Then
            ' Score is the target's weakness value, doubled when the front has Stance 2.
            Score = LowestScore
            If front.Stance = 2 Then Score = Score * 2
        End If
    End Sub
End Class
