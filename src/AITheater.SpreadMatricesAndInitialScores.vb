' Builds per-hex score matrices that steer one front's AI and records baseline scores for that
' front. MakeSpreadMatrix turns troop counts and supply into friendly and enemy spread values,
' then lowers enemy values where the friendly spread overlaps them. MakeSchwerpunktMatrix first
' picks one or two road hexes next to the front line on the enemy side. It then walks from each
' one toward falling enemy supply, raising values along the way, and keeps the result only inside
' this front's area. The remaining methods sum troops, weight hexes by VP, roads, bridges and
' retreat values, and measure the share of troops beyond the maximum supply range, storing the
' results in the init fields. All of them read shared matrices such as Owner, allTroops,
' FrontArea, retreatBackup and the supply matrices, which must already hold this front's data when
' they run.
Imports System.Math

Partial Public Class AITheater


    ''' <summary>
    ''' Averages TempUnitPower over the front's units to get strengthmod. strengthmod is the fourth
    ''' root of that average, with a floor of 3, and it is added below as a flat bonus to enemy
    ''' cells.
    ''' </summary>
    Public Sub MakeSpreadMatrix()
        Dim unitsum As Integer = 0
        Dim strengthmod As Integer = 0
        Dim cnt, totalunits As Integer
        totalunits = 0
        ' Loops from 0 through front.units.counter inclusive. With a counter of -1 the loop is
        ' skipped and totalunits stays 0, so Max(1, ...) turns the division into a division by
        ' one.
        For cnt = 0 To front.units.counter
            unitsum += ai.game.Data.UnitObj(front.units.unr(cnt)).TempUnitPower
            totalunits += 1
        Next
        ' The +10 and the division give a rounded average. Powers 100, 200 and 300 give 610 / 3 =
        ' 203.33, stored as 203, and Sqrt(Sqrt(203)) is about 3.78, so strengthmod becomes 4. With
        ' no units the average is 10, whose fourth root rounds to 2, and the floor lifts that to
        ' 3.
        unitsum = (unitsum + 10) / Max(1, totalunits)
        strengthmod = CInt(Sqrt(Sqrt(unitsum)))
        If strengthmod < 3 Then strengthmod = 3
        ' Both fields are replaced by new matrices on every call, so nothing from an earlier run
        ' carries over into them.
        spreadMatrixEnemy = New AIMatrix(ai, Width, Height, Top, Left)
        spreadMatrixFriendly = New AIMatrix(ai, Width, Height, Top, Left)
        For xpos = 0 To Width
            For ypos = 0 To Height
                If Owner.Value(xpos, ypos) = 1 Then
                    ' Friendly cells get the fourth root of their troops times 100. For example,
                    ' 10000 troops give 1000 and 16 troops give 200, so large stacks grow the
                    ' value far more slowly than linearly.
                    spreadMatrixFriendly.Value(xpos, ypos) = CInt(Sqrt(Sqrt(allTroops.Value(xpos, ypos))) * 100)
                ElseIf Owner.Value(xpos, ypos) = 2 Then
                    ' Enemy cells start with the same fourth-root value. Occupied cells then gain
                    ' 2 × strengthmod plus a supply term chosen from enemySupply.
                    spreadMatrixEnemy.Value(xpos, ypos) = CInt(Sqrt(Sqrt(allTroops.Value(xpos, ypos))) * 100)
                    If allTroops.Value(xpos, ypos) > 0 Then spreadMatrixEnemy.Value(xpos, ypos) += strengthmod * 2
                    ' Enemy supply below the 25 percent range adds the full strengthmod, and
                    ' values up to 998 add half of it, rounded. From 999 up, the value is replaced
                    ' instead of added to.
                    If enemySupply.Value(xpos, ypos) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        spreadMatrixEnemy.Value(xpos, ypos) += strengthmod
                    ElseIf enemySupply.Value(xpos, ypos) < 999 Then
                        spreadMatrixEnemy.Value(xpos, ypos) += CInt(strengthmod / 2)
                    Else
                        ' For cells at 999 or more, the value is cut to a sixth but never below
                        ' strengthmod. For example, 1000 becomes 167, while 12 with a strengthmod
                        ' of 4 becomes 4.
                        spreadMatrixEnemy.Value(xpos, ypos) = Max(strengthmod, CInt(spreadMatrixEnemy.Value(xpos, ypos) / 6))
                    End If
                End If
            Next
        Next
        ' Stance 3 passes 3 instead of 4 as the last argument to both calls, and larger friendly
        ' factors (0.6 and 0.33 instead of 0.4 and 0.25). The enemy call is bounded by
        ' EnemyMoveLimit, while the friendly call passes Nothing there.
        If front.Stance = 3 Then
            spreadMatrixEnemy.ExpandValueForSpreadOut(enemySupplyIdeal, 0.7, 0.5, EnemyMoveLimit, 3)
            spreadMatrixFriendly.ExpandValueForSpreadOut(friendlySupplyIdeal, 0.6, 0.33, Nothing, 3)
        Else
            spreadMatrixEnemy.ExpandValueForSpreadOut(enemySupplyIdeal, 0.7, 0.5, EnemyMoveLimit, 4)
            spreadMatrixFriendly.ExpandValueForSpreadOut(friendlySupplyIdeal, 0.4, 0.25, Nothing, 4)
        End If
        ' spreadMatrixEnemyFull is taken after expansion but before the subtraction below, so it
        ' holds the enemy spread without the friendly reduction.
        spreadMatrixEnemyFull = spreadMatrixEnemy.Clone
        For xpos = 0 To Width
            For ypos = 0 To Height
                ' Where both spreads are positive, the friendly value is subtracted from the enemy
                ' value and the result is floored at 0. Enemy 50 with friendly 80 gives 0, and
                ' enemy 120 with friendly 80 gives 40. The friendly matrix itself is left
                ' unchanged.
                If spreadMatrixFriendly.Value(xpos, ypos) > 0 AndAlso spreadMatrixEnemy.Value(xpos, ypos) > 0 Then
                    spreadMatrixEnemy.Value(xpos, ypos) -= spreadMatrixFriendly.Value(xpos, ypos)
                    If 0 > spreadMatrixEnemy.Value(xpos, ypos) Then spreadMatrixEnemy.Value(xpos, ypos) = 0
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Scores candidate hexes as main and occupy targets and marks the winners in
    ''' schwerpunktMatrix. It then replaces the matrix with values raised along routes from those
    ''' targets toward falling enemy supply. If no road hex scores above zero in the first scan, the
    ''' matrix stays all zeros, because that scan clears every cell.
    ''' </summary>
    Public Sub MakeSchwerpunktMatrix()
        Dim cs, neigh, neigh2 As Coordinate
        Dim cc, nextHex As Coordinate
        Dim adjacent(,) As Integer
        Dim adjacentFriendlyFront(,) As Integer
        Dim xpos, ypos, cnt As Integer
        Dim cnt2, cnt3 As Integer
        Dim maxval, bestx, besty, bestval As Integer
        Dim bestx2, besty2, occupySupply As Integer
        Dim addAdvance As Boolean = False
        Dim addEnemyBottleneck As Boolean = False
        Dim addEnemyMoveLimit As Boolean = False
        Dim bestValFound As Boolean = False
        addAdvance = False
        addEnemyBottleneck = False
        addEnemyMoveLimit = False
        bestValFound = False
        ' Stronger fronts get the occupy target (bestValFound) at a lower UnitCountRatio: 0.33 at
        ' an average of 4.8 and up, 0.4 from 4.3, 0.5 from 4, and 1.0 below that. addAdvance adds the
        ' Advance value to the main score, addEnemyBottleneck adds the enemy bottleneck terms and addEnemyMoveLimit
        ' adds the enemy move limit terms. At 4.8 and up, addEnemyMoveLimit is never set and addAdvance is set
        ' only together with the occupy target.
        If front.AverageStrength >= 4.8 Then
            addEnemyBottleneck = True
            If front.UnitCountRatio >= 0.33 Then
                bestValFound = True
                addAdvance = True
            End If
        ElseIf front.AverageStrength >= 4.3 Then
            addEnemyBottleneck = True
            addEnemyMoveLimit = False
            If ai.VAR_ZONES_TYPE = 2 Then addEnemyMoveLimit = True
            If front.UnitCountRatio >= 0.4 Then
                bestValFound = True
                addAdvance = True
            End If
        ElseIf front.AverageStrength >= 4 Then
            addAdvance = True
            addEnemyBottleneck = True
            If ai.VAR_ZONES_TYPE = 2 Then addEnemyMoveLimit = True
            If front.UnitCountRatio >= 0.5 Then
                bestValFound = True
            End If
        Else
            addAdvance = True
            addEnemyMoveLimit = True
            If front.UnitCountRatio >= 1.0 Then
                bestValFound = True
            End If
        End If
        ' The matrix starts as Advance. The first scan therefore reads Advance values through it
        ' and clears each cell after reading it.
        schwerpunktMatrix = Advance.Clone
        ' Falls back to the general enemySupply matrix when no front-specific one is set, because
        ' the route walk below reads enemySupplyOwnFront.
        If IsNothing(enemySupplyOwnFront) Then enemySupplyOwnFront = enemySupply
        ' adjacent keeps, for each enemy hex next to the front line, the lowest FriendlySupply
        ' among friendly neighbours that reach it by road. 999 is the starting value, and any
        ' smaller supply replaces it. adjacentFriendlyFront flags those enemy hexes.
        ReDim adjacentFriendlyFront(Width, Height)
        ReDim adjacent(Width, Height)
        For xpos = 0 To Width
            For ypos = 0 To Height
                adjacent(xpos, ypos) = 999
            Next
        Next
        ' bestx and bestx2 at -1 mean no main or occupy target has been found yet. maxval and
        ' occupySupply start at 0, so only strictly positive scores can win.
        bestx = -1
        maxval = 0
        bestx2 = -1
        occupySupply = 0
        For xpos = 0 To Width
            For ypos = 0 To Height
                ' check for neighbouring friendly units
                If enemyDistance.Value(xpos, ypos) = 1 AndAlso Owner.Value(xpos, ypos) = 1 Then
                    ' Only friendly hexes at enemy distance 1 take part here. cnt runs over the
                    ' six neighbour directions 1 to 6, and the hex's road, river and bridge arrays
                    ' are indexed with cnt - 1.
                    cnt = 1
                    Do
                        neigh = ai.game.HandyFunctionsObj.HexNeighbour(xpos, ypos, 0, cnt)
                        ' A neighbour must be on the map and inside this front's matrix window
                        ' before any of its cells are read.
                        If neigh.onmap = True And neigh.x >= 0 And neigh.y >= 0 And neigh.x <= Width And neigh.y <= Height Then
                            If Owner.Value(neigh.x, neigh.y) = 2 Then ' enemy unit detected
                                adjacentFriendlyFront(neigh.x, neigh.y) = 1
                                ' A friendly hex only lowers the enemy neighbour's value if a road
                                ' leaves it in that direction. If that side also has a river and
                                ' no bridge, the stored value is doubled, so supply 12 becomes 24.
                                If adjacent(neigh.x, neigh.y) > FriendlySupply.Value(xpos, ypos) AndAlso ai.game.Data.MapObj(0).HexObj(GetRealX(xpos), ypos + Top).RoadType(cnt - 1) > -1 Then
                                    ' closer supply source
                                    adjacent(neigh.x, neigh.y) = FriendlySupply.Value(xpos, ypos)
                                    If ai.game.Data.MapObj(0).HexObj(GetRealX(xpos), ypos + Top).RiverType(cnt - 1) > -1 AndAlso ai.game.Data.MapObj(0).HexObj(GetRealX(xpos), ypos + Top).Bridge(cnt - 1) = False Then
                                        ' if road wades a river it is more valuable supply source - if it has no bridge marker then bridge must be destroyed in which case supply source is even more valuable
                                        adjacent(neigh.x, neigh.y) = FriendlySupply.Value(xpos, ypos) * 2
                                    End If
                                End If
                            End If
                        End If
                        cnt += 1
                    Loop While cnt <= 6
                End If
                ' check for locations on a road
                If ai.game.Data.MapObj(0).HexObj(GetRealX(xpos), ypos + Top).Location > -1 And ai.game.HandyFunctionsObj.HasHexRoad(GetRealX(xpos), ypos + Top, 0) Then
                    ' Only hexes with a location and a road reach this scoring. cs serves as a
                    ' pair of scratch scores: cs.x is the main score and cs.y is the occupy score.
                    cs.x = 0
                    cs.y = 0
                    ' Example with all three flags set: Advance 60, BaseEnemyMoveLimit 40 and
                    ' EnemyBottleneckOwnFrontOnly 16 give cs.x = 60 + 20 + 8 = 88 and cs.y = 60 +
                    ' 16 = 76. The move-limit and bottleneck terms are added only where the
                    ' Advance value is positive.
                    If addAdvance Then cs.x += schwerpunktMatrix.Value(xpos, ypos)
                    If addEnemyMoveLimit And schwerpunktMatrix.Value(xpos, ypos) > 0 Then
                        cs.x += CInt((100 - BaseEnemyMoveLimit.Value(xpos, ypos)) / 3)
                        cs.y += (100 - BaseEnemyMoveLimit.Value(xpos, ypos))
                    End If
                    If addEnemyBottleneck And schwerpunktMatrix.Value(xpos, ypos) > 0 Then
                        cs.x += CInt(Sqrt(EnemyBottleneckOwnFrontOnly.Value(xpos, ypos)) * 2)
                        cs.y += CInt(Sqrt(EnemyBottleneckOwnFrontOnly.Value(xpos, ypos)) * 4)
                    End If
                    ' A hex that becomes the new main best is not also offered as the occupy
                    ' target. The occupy target is tracked only when bestValFound is set. Every
                    ' branch clears the cell, so after the scan the matrix holds zeros everywhere
                    ' until the targets are set below.
                    If cs.x > maxval Then
                        maxval = cs.x
                        bestx = xpos
                        besty = ypos
                        schwerpunktMatrix.Value(xpos, ypos) = 0
                    ElseIf cs.y > occupySupply And bestValFound Then
                        bestx2 = xpos
                        besty2 = ypos
                        occupySupply = cs.y
                        schwerpunktMatrix.Value(xpos, ypos) = 0
                    Else
                        schwerpunktMatrix.Value(xpos, ypos) = 0
                    End If
                Else
                    schwerpunktMatrix.Value(xpos, ypos) = 0
                End If
            Next
        Next
        ' Both first-scan targets get 1000, and the matrix is spread over roads with factor 0.9.
        ' Those spread values then rank the flagged enemy hexes in the next search.
        If bestx > -1 Then
            schwerpunktMatrix.Value(bestx, besty) = 1000
            If bestx2 > -1 Then
                schwerpunktMatrix.Value(bestx2, besty2) = 1000
            End If
            schwerpunktMatrix.ExpandValueForAnyRegimeOverRoadOnly_Dc4version(0.9, Nothing)
            ' The best positions are reset, so a first-scan target survives only if it also passes
            ' the stricter filters below. Those filters require a flagged enemy hex, this front's
            ' area, a road-linked supply below the 25 percent range and a road.
            bestx = -1
            maxval = 0
            bestx2 = -1
            occupySupply = 0
            For xpos = 0 To Width
                For ypos = 0 To Height
                    If adjacentFriendlyFront(xpos, ypos) = 1 AndAlso FrontArea.Value(xpos, ypos) = front.FrontID And adjacent(xpos, ypos) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        If schwerpunktMatrix.Value(xpos, ypos) > maxval AndAlso ai.game.HandyFunctionsObj.HasHexRoad(GetRealX(xpos), ypos + Top, 0) Then
                            maxval = schwerpunktMatrix.Value(xpos, ypos)
                            bestx = xpos
                            besty = ypos
                        End If
                    End If
                Next
            Next
            ' intermediary hexes for occupy value
            If bestValFound And bestx > -1 Then
                ' Clears the main target, its ring of neighbours and the ring beyond that, then
                ' halves the next ring out. This pushes the occupy target chosen below away from
                ' the main one. A cell reached from several cleared hexes is halved once per path,
                ' so 400 reached twice becomes 100.
                schwerpunktMatrix.Value(bestx, besty) = 0
                cnt = 1
                Do
                    neigh = ai.game.HandyFunctionsObj.HexNeighbour(bestx, besty, 0, cnt)
                    If neigh.onmap = True And neigh.x >= 0 And neigh.y >= 0 And neigh.x <= Width And neigh.y <= Height Then
                        schwerpunktMatrix.Value(neigh.x, neigh.y) = 0
                        cnt2 = 1

                        Do
                            cs = ai.game.HandyFunctionsObj.HexNeighbour(neigh.x, neigh.y, 0, cnt2)
                            If cs.onmap = True And cs.x >= 0 And cs.y >= 0 And cs.x <= Width And cs.y <= Height Then
                                schwerpunktMatrix.Value(cs.x, cs.y) = 0
                                cnt3 = 1
                                Do
                                    neigh2 = ai.game.HandyFunctionsObj.HexNeighbour(cs.x, cs.y, 0, cnt3)
                                    If neigh2.onmap = True And neigh2.x >= 0 And neigh2.y >= 0 And neigh2.x <= Width And neigh2.y <= Height Then
                                        schwerpunktMatrix.Value(neigh2.x, neigh2.y) /= 2
                                    End If
                                    cnt3 += 1
                                Loop While cnt3 <= 6
                            End If
                            cnt2 += 1
                        Loop While cnt2 <= 6
                    End If
                    cnt += 1
                Loop While cnt <= 6


                ' Uses the same filters as the main search, but the winner becomes the occupy
                ' target. It must exceed occupySupply, which is 0 after the reset, so if every
                ' flagged hex has been cleared there is no occupy target.
                For xpos = 0 To Width
                    For ypos = 0 To Height
                        If adjacentFriendlyFront(xpos, ypos) = 1 AndAlso FrontArea.Value(xpos, ypos) = front.FrontID And adjacent(xpos, ypos) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            If schwerpunktMatrix.Value(xpos, ypos) > occupySupply AndAlso ai.game.HandyFunctionsObj.HasHexRoad(GetRealX(xpos), ypos + Top, 0) Then
                                occupySupply = schwerpunktMatrix.Value(xpos, ypos)
                                bestx2 = xpos
                                besty2 = ypos
                            End If
                        End If
                    Next
                Next
            End If
            ' The matrix is cleared and rebuilt from 100 at each target, then spread over roads
            ' with BaseEnemyMoveLimit passed in.
            schwerpunktMatrix.SetAllValuesTo(0)
            If bestx > -1 Then
                ' occupy & go for the big stuff
                schwerpunktMatrix.Value(bestx, besty) = 100
                If bestx2 > -1 Then
                    schwerpunktMatrix.Value(bestx2, besty2) = 100
                End If
                schwerpunktMatrix.ExpandValueForAnyRegimeOverRoadOnly_Dc4version(0.9, BaseEnemyMoveLimit)
                ' maxval is reused as the number of route walks: 1, or 2 when an occupy target
                ' exists.
                maxval = 1
                If bestx2 > -1 Then maxval = 2
                ' enemySupplySetAdjacent is shared by both walks. A hex on both routes is
                ' therefore mirrored only once, and each later visit adds 10.
                Dim enemySupplySetAdjacent((Width), (Height)) As Boolean
                For cnt = 1 To maxval
                    cs.x = 0
                    cs.y = 0
                    If cnt = 1 Then
                        cc.x = bestx
                        cc.y = besty
                    Else
                        cc.x = bestx2
                        cc.y = besty2

                    End If
                    cc.onmap = True
                    ' cs is reused again. cs.y counts steps, and cs.x becomes 1 once more than
                    ' Width + Height steps have been taken, which ends the walk. Steps only go in
                    ' a direction whose neighbour was checked to be on the map.
                    Do While cs.x = 0 And cc.onmap = True
                        ' route kiezen van richting vijanden
                        cs.y += 1
                        ' Each step first looks for a neighbour with lower enemySupplyOwnFront and
                        ' the smallest drop. From 20, neighbours at 18 and 12 give drops of 2 and
                        ' 8, so the neighbour at 18 is chosen.
                        occupySupply = 9999
                        bestval = 0
                        For cnt2 = 1 To 6
                            nextHex = ai.game.HandyFunctionsObj.HexNeighbour(cc.x, cc.y, 0, cnt2)
                            If nextHex.onmap = True And nextHex.x >= 0 And nextHex.y >= 0 And nextHex.x <= Width And nextHex.y <= Height Then
                                If enemySupplyOwnFront.Value(nextHex.x, nextHex.y) < (enemySupplyOwnFront.Value(cc.x, cc.y)) AndAlso occupySupply > enemySupplyOwnFront.Value(cc.x, cc.y) - enemySupplyOwnFront.Value(nextHex.x, nextHex.y) Then
                                    occupySupply = enemySupplyOwnFront.Value(cc.x, cc.y) - enemySupplyOwnFront.Value(nextHex.x, nextHex.y)
                                    bestval = cnt2
                                End If
                            End If
                        Next
                        ' If no neighbour lowers enemy supply, the fallback takes the neighbour
                        ' with the smallest rise in friendlySupplyIdeal. That rise times 10 is
                        ' compared against 9999, because the first pass left occupySupply
                        ' unchanged.
                        If bestval = 0 Then
                            For cnt2 = 1 To 6
                                nextHex = ai.game.HandyFunctionsObj.HexNeighbour(cc.x, cc.y, 0, cnt2)
                                If nextHex.onmap = True And nextHex.x >= 0 And nextHex.y >= 0 And nextHex.x <= Width And nextHex.y <= Height Then
                                    If friendlySupplyIdeal.Value(nextHex.x, nextHex.y) > friendlySupplyIdeal.Value(cc.x, cc.y) Then
                                        If occupySupply > 10 * (friendlySupplyIdeal.Value(nextHex.x, nextHex.y) - friendlySupplyIdeal.Value(cc.x, cc.y)) Then
                                            occupySupply = 10 * (friendlySupplyIdeal.Value(nextHex.x, nextHex.y) - friendlySupplyIdeal.Value(cc.x, cc.y))
                                            bestval = cnt2
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        ' If neither pass finds a direction, cc stays where it is and the walk
                        ' repeats on the same hex until the step limit ends it.
                        If bestval > 0 Then
                            cc = ai.game.HandyFunctionsObj.HexNeighbour(cc.x, cc.y, 0, bestval)
                            ' On the first visit a positive value is mirrored around 100, so 90
                            ' becomes 110 and 60 becomes 140. Later visits add 10. Cells at 0 are
                            ' left alone.
                            If schwerpunktMatrix.Value(cc.x, cc.y) > 0 Then
                                If enemySupplySetAdjacent(cc.x, cc.y) = False Then
                                    ' set reverse order
                                    schwerpunktMatrix.Value(cc.x, cc.y) = 200 - schwerpunktMatrix.Value(cc.x, cc.y)
                                    enemySupplySetAdjacent(cc.x, cc.y) = True
                                Else
                                    schwerpunktMatrix.Value(cc.x, cc.y) = schwerpunktMatrix.Value(cc.x, cc.y) + 10
                                End If
                            End If
                        End If
                        If cs.y > Width + Height Then cs.x = 1
                    Loop
                Next
                ' Inside this front's area, friendly hexes with a positive enemy distance are
                ' divided by 1 + that distance, so 120 at distance 3 becomes 30. Every cell
                ' outside the area is cleared.
                For xpos = 0 To Width
                    For ypos = 0 To Height
                        If FrontArea.Value(xpos, ypos) = front.FrontID Then
                            If Owner.Value(xpos, ypos) = 1 And enemyDistance.Value(xpos, ypos) > 0 Then schwerpunktMatrix.Value(xpos, ypos) /= 1 + enemyDistance.Value(xpos, ypos)
                        Else
                            schwerpunktMatrix.Value(xpos, ypos) = 0
                        End If
                    Next
                Next
                schwerpunktMatrix = schwerpunktMatrix.AverageValuesForAnyRegime(1, False)
            End If
        End If
    End Sub
#Region "init values etc"
    ''' <summary>
    ''' Records baseline scores for owner 1: weighted hex scores inside the front area and over the
    ''' whole window. It also records the share of enemy troop strength beyond the maximum supply
    ''' range, both overall and within this front's attack area.
    ''' </summary>
    Public Sub getInitialScores2()
        ' calculate initial values here
        InitHexes = GetInitialFrontAreaHexes(allTroops, Owner, 1)
        initHexesTot = GetInitialHexes(allTroops, Owner, 1)
        initEncRatio3 = GetTroopsRatioOutOfSupply(enemySupply, troopsstrength, Owner, 2)
        initEncRatio4 = GetTroopsFrontRatioOutOfSupply(enemySupply, troopsstrength, Owner, 2)

    End Sub

    ''' <summary>
    ''' Records friendly baselines: out-of-supply troop shares under the current FriendlySupply,
    ''' whole and front troop totals, and the same shares under FriendlySupplyAfterEnemyMove. It
    ''' also counts enemy units in this front's area.
    ''' </summary>
    Public Sub GetInitialScores()
        Dim xpos, ypos As Integer
        Dim razMatrix, razMatrix2 As AIMatrix

        ' The new matrix must go through Setsupplymatrix before initEncRatio1 and initEncRatio2
        ' read it, and the order below keeps that.
        FriendlySupplyAfterEnemyMove = New AIMatrix(ai, Width, Height, Top, Left)
        ' calculate initial values here
        initEncRatio5 = GetTroopsRatioOutOfSupply(FriendlySupply, allTroops, Owner, 1)
        initEncRatio6 = GetTroopsFrontRatioOutOfSupply(FriendlySupply, allTroops, Owner, 1)


        razMatrix = Owner.Clone
        razMatrix2 = allTroops.Clone
        InitTotalTroops = GetInitialTotalTroops(razMatrix2, razMatrix, 1)
        initFrontTroops = GetInitialFrontTroops(razMatrix2, razMatrix, 1)
        Setsupplymatrix(FriendlySupplyAfterEnemyMove, razMatrix, 1, False, 0, -1)
        initEncRatio1 = GetTroopsRatioOutOfSupply(FriendlySupplyAfterEnemyMove, razMatrix2, razMatrix, 1)
        initEncRatio2 = GetTroopsFrontRatioOutOfSupply(FriendlySupplyAfterEnemyMove, razMatrix2, razMatrix, 1)


        ' Counts enemy units in this front's area by adding UnitCounter + 1 per enemy hex, so a
        ' counter of 2 adds 3. Hexes with a counter of -1 are skipped.
        initOrigEnemyUnits = 0
        For xpos = 0 To Width
            For ypos = 0 To Height
                If ai.game.Data.MapObj(0).HexObj(GetRealX(xpos), Top + ypos).UnitCounter > -1 AndAlso FrontArea.Value(xpos, ypos) = front.FrontID And Owner.Value(xpos, ypos) = 2 Then
                    initOrigEnemyUnits += ai.game.Data.MapObj(0).HexObj(GetRealX(xpos), Top + ypos).UnitCounter + 1
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Sums tTroops over every cell owned by USEOWNER across the whole matrix, and returns 0 when
    ''' there are none.
    ''' </summary>
    Public Function GetInitialTotalTroops(ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer) As Integer
        Dim xpos, ypos, orityp As Integer
        Dim tempVal As Single
        Dim firsttroops As Integer
        Dim supTroops As Integer
        supTroops = 0

        For xpos = 0 To tTroops.Width
            For ypos = 0 To tTroops.Height
                If tOwner.Value(xpos, ypos) = USEOWNER Then
                    firsttroops = tTroops.Value(xpos, ypos)
                    supTroops += firsttroops


                End If
            Next
        Next
        Return supTroops

    End Function

    ''' <summary>
    ''' Computes the same sum as GetInitialTotalTroops, restricted to cells in this front's
    ''' FrontArea.
    ''' </summary>
    Public Function GetInitialFrontTroops(ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer) As Integer
        Dim xpos, ypos, orityp As Integer
        Dim tempVal As Single
        Dim firsttroops As Integer
        Dim supTroops As Integer
        supTroops = 0

        For xpos = 0 To tTroops.Width
            For ypos = 0 To tTroops.Height
                If tOwner.Value(xpos, ypos) = USEOWNER Then
                    If FrontArea.Value(xpos, ypos) = front.FrontID Then
                        firsttroops = tTroops.Value(xpos, ypos)
                        supTroops += firsttroops
                    End If

                End If
            Next
        Next
        Return supTroops

    End Function


    ''' <summary>
    ''' Scores USEOWNER hexes whose friendlySupplyIdeal is below the 25 percent range, when the
    ''' stance is 3 or retreatBackup is at most 200. Hexes in this front's area get a full weighted
    ''' score, while other qualifying hexes add only a small VP term. tTroops only sets the loop
    ''' bounds.
    ''' </summary>
    Public Function GetInitialFrontAreaHexes(ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer) As Integer
        Dim xpos, ypos, orityp As Integer
        Dim tempVal As Single
        Dim supTroops As Integer
        Dim tempscore As Integer
        Dim dc4 As Integer
        Dim leveloflandscape As Integer
        supTroops = 0

        For xpos = 0 To tTroops.Width
            For ypos = 0 To tTroops.Height
                If tOwner.Value(xpos, ypos) = USEOWNER AndAlso (front.Stance = 3 Or retreatBackup.Value(xpos, ypos) <= 200) Then
                    If friendlySupplyIdeal.Value(xpos, ypos) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        If FrontArea.Value(xpos, ypos) = front.FrontID Then
                            ' In the first tier test, And binds tighter than OrElse. A hex
                            ' therefore qualifies by being this front in ai.frontMatrix, or by
                            ' belonging to a regime other than the current turn's while
                            ' frontlinesMatrix is 0. With VP 2 the tiers give 1 + 24 + 16 = 41, 1
                            ' + 24 + 14 = 39 and 1 + 8 + 6 = 15.
                            tempscore = 1
                            '2.6.12 tempscore should always be 1 in front area and strongly placed
                            If ai.frontMatrix.Value(GetRealX(xpos), ypos + Top) = front.FrontID OrElse ai.game.HandyFunctionsObj.GetRegime(ai.game.Data.MapObj(0).HexObj(GetRealX(xpos), ypos + Top).Regime) <> ai.game.HandyFunctionsObj.GetRegime(ai.game.Data.Turn) And ai.frontlinesMatrix.Value(GetRealX(xpos), ypos + Top) = 0 Then
                                ' friendly hexes that are ENDANGERED Or not immediately adjacent to frontlines which could be seen to retake
                                ' 8 = level of vp -> 80%, 24 -> 95%, 40 -> 99% 
                                ' 3 = level -> 15%, 10 -> 55% 20 -> 86%, 30 -> 97%
                                If ai.map.HexObj(GetRealX(xpos), ypos + Top).VP > 0 Then tempscore += 24
                                If ai.map.HexObj(GetRealX(xpos), ypos + Top).VP > 0 Then tempscore += 8 * ai.map.HexObj(GetRealX(xpos), ypos + Top).VP
                            ElseIf frontAreaForExtraDefend.Value(xpos, ypos) = front.FrontID Then
                                ' friendly hexes that are important enough to be in FrontFriendlyHexesScoreExtraDefend 
                                ' 4 = level -> 25% -> 92%, 28 ->99.6%
                                ' 3 = level -> 15%, 10 -> 55% 20 -> 86%, 30 -> 97%
                                If ai.map.HexObj(GetRealX(xpos), ypos + Top).VP > 0 Then tempscore += 24
                                If ai.map.HexObj(GetRealX(xpos), ypos + Top).VP > 0 Then tempscore += 7 * ai.map.HexObj(GetRealX(xpos), ypos + Top).VP
                            Else
                                'friendly hexes that are important enough to be in FrontFriendlyHexesScore, 3 = level -> 15%, 10 -> 55%, 20 -> 86%, 30 -> 97%
                                If ai.map.HexObj(GetRealX(xpos), ypos + Top).VP > 0 Then tempscore += 8
                                If ai.map.HexObj(GetRealX(xpos), ypos + Top).VP > 0 Then tempscore += 3 * ai.map.HexObj(GetRealX(xpos), ypos + Top).VP
                            End If
                            ' When the front is not in a real retreat, a retreatBackup between 1
                            ' and 99 scales the score by 100 / retreatBackup, so 41 at 25 becomes
                            ' 164.
                            If front.RealRetreat = False And tempscore > 0 And retreatBackup.Value(xpos, ypos) > 0 And retreatBackup.Value(xpos, ypos) < 100 Then tempscore *= 100 / retreatBackup.Value(xpos, ypos)
                            ' On road hexes, each bottleneck value above 10 multiplies the score
                            ' by that value / 10, and the two factors compound. For example, 164
                            ' with friendly 30 and enemy 20 becomes 492 and then 984.
                            If ai.game.HandyFunctionsObj.HasHexRoad(GetRealX(xpos), ypos + Top, 0) Then
                                If FriendlyBottleneckIdealOwnFrontOnly.Value(xpos, ypos) > 10 Then tempscore = tempscore * FriendlyBottleneckIdealOwnFrontOnly.Value(xpos, ypos) / 10
                                If EnemyBottleneckOwnFrontOnly.Value(xpos, ypos) > 10 Then tempscore = tempscore * EnemyBottleneckOwnFrontOnly.Value(xpos, ypos) / 10
                            End If
                            If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(GetRealX(xpos), ypos + Top).LandscapeType).FuzzyOwnerAssured = True Then tempscore += 8
                            dc4 = ai.game.HandyFunctionsObj.HexRoadCount(GetRealX(xpos), ypos + Top, 0)
                            leveloflandscape = ai.game.HandyFunctionsObj.HexLowestRulevar99moveCost(GetRealX(xpos), ypos + Top, 0)
                            ' Stance 3 rewards road count and leveloflandscape 1 or 2 more
                            ' strongly. When ai.VAR_ZONES_TYPE is 1, it also adds cumulative
                            ' bonuses as strengthModifier falls; below 40 all four apply, for 10 +
                            ' 20 + 40 + 80 = 150.
                            If front.Stance = 3 Then
                                If dc4 >= 5 Then
                                    tempscore += 16
                                    If leveloflandscape = 1 Then tempscore += 10
                                    If leveloflandscape = 2 Then tempscore += 5
                                ElseIf dc4 >= 4 Then
                                    tempscore += 12
                                    If leveloflandscape = 1 Then tempscore += 8
                                    If leveloflandscape = 2 Then tempscore += 4
                                ElseIf dc4 >= 3 Then
                                    tempscore += 6
                                ElseIf dc4 > 0 Then
                                    tempscore += 1
                                End If
                                If leveloflandscape = 1 Then tempscore += 4
                                If leveloflandscape = 2 Then tempscore += 2
                                If front.strengthModifier < 100 And ai.VAR_ZONES_TYPE = 1 Then
                                    tempscore += 10
                                End If
                                If front.strengthModifier < 80 And ai.VAR_ZONES_TYPE = 1 Then
                                    tempscore += 20
                                End If
                                If front.strengthModifier < 60 And ai.VAR_ZONES_TYPE = 1 Then
                                    tempscore += 40
                                End If
                                If front.strengthModifier < 40 And ai.VAR_ZONES_TYPE = 1 Then
                                    tempscore += 80
                                End If
                            Else
                                If dc4 >= 5 Then
                                    tempscore += 6
                                ElseIf dc4 >= 4 Then
                                    tempscore += 4
                                ElseIf dc4 >= 3 Then
                                    tempscore += 2
                                ElseIf dc4 > 0 Then
                                    tempscore += 1
                                End If
                                If leveloflandscape = 1 Then tempscore += 4
                                If leveloflandscape = 2 Then tempscore += 2
                            End If

                            ' Bridge hexes gain 10. With retreatBackup exactly 25 the score is
                            ' tripled here and doubled again below, six times in all.
                            If ai.game.HandyFunctionsObj.HasHexBridge(GetRealX(xpos), ypos + Top, 0) Then
                                tempscore += 10
                                If retreatBackup.Value(xpos, ypos) = 25 Then tempscore *= 3
                            End If

                            If retreatBackup.Value(xpos, ypos) = 25 Then tempscore *= 2
                            ' The reset to 1 for retreatBackup of 999 or more can only take effect
                            ' under stance 3. Under any other stance such hexes already fail the
                            ' outer retreatBackup <= 200 test.
                            If retreatBackup.Value(xpos, ypos) >= 999 Then tempscore = 1
                            tempscore *= 10
                            ' Everything is scaled by 10. Under stance 3 a quarter of the score is
                            ' then weighted by Advance / 100, so 200 with Advance 40 gives 150 +
                            ' 20 = 170.
                            If front.Stance = 3 Then tempscore = CInt(tempscore * 0.75) + CInt(tempscore * 0.25 * Advance.Value(xpos, ypos) / 100)
                            supTroops += tempscore

                        Else

                            ' Outside this front's area only VP counts, as 3 + 2 × VP, so VP 2
                            ' adds 7. These hexes do not get the ×10 scaling.
                            If ai.map.HexObj(GetRealX(xpos), ypos + Top).VP > 0 Then supTroops += 3
                            If ai.map.HexObj(GetRealX(xpos), ypos + Top).VP > 0 Then supTroops += 2 * ai.map.HexObj(GetRealX(xpos), ypos + Top).VP

                        End If
                    End If
                End If
            Next
        Next
        Return supTroops

    End Function


    ''' <summary>
    ''' Works like GetInitialFrontAreaHexes, but over every qualifying hex regardless of front area.
    ''' Here the VP term includes the current regime's AIVP layer, and three bottleneck matrices
    ''' compound on road hexes. A supply-source location adds a large term, and there is no Advance
    ''' weighting.
    ''' </summary>
    Public Function GetInitialHexes(ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer) As Integer
        Dim xpos, ypos, orityp As Integer
        Dim tempVal As Single
        Dim supTroops As Integer
        Dim dc3, dc4 As Integer
        Dim leveloflandscape As Integer
        supTroops = 0

        For xpos = 0 To tTroops.Width
            For ypos = 0 To tTroops.Height
                If front.Stance = 3 Or retreatBackup.Value(xpos, ypos) <= 200 Then
                    If tOwner.Value(xpos, ypos) = USEOWNER And friendlySupplyIdeal.Value(xpos, ypos) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        ' If VP plus AIVP is positive it becomes 24 + 8 × sum, and then 1 is
                        ' added. VP 1 and AIVP 2 give 24 + 24 + 1 = 49, while a zero sum leaves 1.
                        dc3 = ai.map.HexObj(GetRealX(xpos), ypos + Top).VP
                        dc3 += ai.game.Data.RegimeObj(ai.game.Data.Turn).AIVP(0).Value(GetRealX(xpos), ypos + Top)
                        If dc3 > 0 Then dc3 = 24 + dc3 * 8
                        dc3 += 1
                        If dc3 > 0 And front.RealRetreat = False AndAlso retreatBackup.Value(xpos, ypos) > 0 And retreatBackup.Value(xpos, ypos) < 100 Then dc3 *= 100 / retreatBackup.Value(xpos, ypos)
                        If ai.game.HandyFunctionsObj.HasHexRoad(GetRealX(xpos), ypos + Top, 0) Then
                            If front.Stance = 3 Then
                                dc3 += 5
                            Else
                                dc3 += 2
                            End If
                            ' The three bottleneck factors compound. A score of 10 with
                            ' FriendlyBottleneckIdeal 20, FriendlyBottleneck 15 and
                            ' EnemyBottleneck 30 becomes 20, then 30, then 90.
                            If FriendlyBottleneckIdeal.Value(xpos, ypos) > 10 Then dc3 = dc3 * FriendlyBottleneckIdeal.Value(xpos, ypos) / 10
                            If FriendlyBottleneck.Value(xpos, ypos) > 10 Then dc3 = dc3 * FriendlyBottleneck.Value(xpos, ypos) / 10
                            If EnemyBottleneck.Value(xpos, ypos) > 10 Then dc3 = dc3 * EnemyBottleneck.Value(xpos, ypos) / 10
                        End If
                        If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(GetRealX(xpos), ypos + Top).LandscapeType).FuzzyOwnerAssured = True Then dc3 += 8
                        ' A Location2 whose location type is a supply source multiplies the score
                        ' by 4 and adds 600, so 49 becomes 796.
                        If ai.game.Data.MapObj(0).HexObj(GetRealX(xpos), ypos + Top).Location2 > -1 AndAlso ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(GetRealX(xpos), ypos + Top).Location2).Type).isSupplySource = True Then
                            dc3 *= 4
                            dc3 += 600
                        End If
                        dc4 = ai.game.HandyFunctionsObj.HexRoadCount(GetRealX(xpos), ypos + Top, 0)
                        leveloflandscape = ai.game.HandyFunctionsObj.HexLowestRulevar99moveCost(GetRealX(xpos), ypos + Top, 0)
                        If front.Stance = 3 Then
                            If dc4 >= 5 Then
                                dc3 += 16
                                If leveloflandscape = 1 Then dc3 += 10
                                If leveloflandscape = 2 Then dc3 += 5
                            ElseIf dc4 >= 4 Then
                                dc3 += 12
                                If leveloflandscape = 1 Then dc3 += 8
                                If leveloflandscape = 2 Then dc3 += 4
                            ElseIf dc4 >= 3 Then
                                dc3 += 6
                            ElseIf dc4 > 0 Then
                                dc3 += 1
                            End If
                            ' Under stance 3, leveloflandscape 1 earns 4 + 25 = 29 on top of the
                            ' road-count bonus, and level 2 earns 2 + 10 = 12.
                            If leveloflandscape = 1 Then dc3 += 4
                            If leveloflandscape = 2 Then dc3 += 2
                            If leveloflandscape = 1 Then dc3 += 25
                            If leveloflandscape = 2 Then dc3 += 10

                            If front.strengthModifier < 100 And ai.VAR_ZONES_TYPE = 1 Then
                                dc3 += 10
                            End If
                            If front.strengthModifier < 80 And ai.VAR_ZONES_TYPE = 1 Then
                                dc3 += 20
                            End If
                            If front.strengthModifier < 60 And ai.VAR_ZONES_TYPE = 1 Then
                                dc3 += 40
                            End If
                            If front.strengthModifier < 40 And ai.VAR_ZONES_TYPE = 1 Then
                                dc3 += 80
                            End If
                        Else
                            If dc4 >= 5 Then
                                dc3 += 6
                            ElseIf dc4 >= 4 Then
                                dc3 += 4
                            ElseIf dc4 >= 3 Then
                                dc3 += 2
                            ElseIf dc4 > 0 Then
                                dc3 += 1
                            End If
                            If leveloflandscape = 1 Then dc3 += 4
                            If leveloflandscape = 2 Then dc3 += 2
                        End If
                        If ai.game.HandyFunctionsObj.HasHexBridge(GetRealX(xpos), ypos + Top, 0) Then
                            dc3 += 10
                            If retreatBackup.Value(xpos, ypos) = 25 Then dc3 *= 3
                        End If

                        If retreatBackup.Value(xpos, ypos) = 25 Then dc3 *= 2
                        If retreatBackup.Value(xpos, ypos) >= 999 Then dc3 = 1
                        dc3 *= 10
                        supTroops += dc3

                    End If
                End If
            Next
        Next
        Return supTroops

    End Function
    ''' <summary>
    ''' Returns the share of USEOWNER's troops on cells whose tSupply exceeds
    ''' ai.VAR_SUPPLY_MAXIMUM_RANGE, so 300 of 1200 gives 0.25. isOOS starts at the default 0. With
    ''' no troops the method returns 0 instead of dividing by zero.
    ''' </summary>
    Public Function GetTroopsRatioOutOfSupply(ByRef tSupply As AIMatrix, ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer) As Single
        Dim xpos, ypos, isOOS As Integer
        Dim supTroops, supTroops2 As Integer
        ' find first the total friendly object of specifc regime in area in our supply
        supTroops = 0
        supTroops2 = 0
        For xpos = 0 To tSupply.Width
            For ypos = 0 To tSupply.Height
                If tOwner.Value(xpos, ypos) = USEOWNER Then
                    supTroops2 = tTroops.Value(xpos, ypos)
                    supTroops += supTroops2
                    If tSupply.Value(xpos, ypos) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then isOOS += supTroops2
                End If
            Next
        Next
        If supTroops <= 0 Then Return 0
        Return isOOS / supTroops
    End Function
    ''' <summary>
    ''' Computes the same share as GetTroopsRatioOutOfSupply, limited to one front. Owner 1 counts
    ''' cells in FrontArea, and any other owner counts cells in FrontAreaForAttack.
    ''' </summary>
    Public Function GetTroopsFrontRatioOutOfSupply(ByRef tSupply As AIMatrix, ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer) As Single
        Dim xpos, ypos, isOOS As Integer
        Dim supTroops, firsttroops As Integer
        ' find first the total friendly object of specifc regime in area in our supply
        supTroops = 0
        firsttroops = 0
        For xpos = 0 To tSupply.Width
            For ypos = 0 To tSupply.Height
                If tOwner.Value(xpos, ypos) = USEOWNER Then
                    If USEOWNER = 1 Then
                        If FrontArea.Value(xpos, ypos) = front.FrontID Then
                            firsttroops = tTroops.Value(xpos, ypos)
                            supTroops += firsttroops
                            If tSupply.Value(xpos, ypos) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then isOOS += firsttroops
                        End If
                    Else
                        If FrontAreaForAttack.Value(xpos, ypos) = front.FrontID Then
                            firsttroops = tTroops.Value(xpos, ypos)
                            supTroops += firsttroops
                            If tSupply.Value(xpos, ypos) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then isOOS += firsttroops
                        End If
                    End If
                End If
            Next
        Next
        If supTroops <= 0 Then Return 0
        Return isOOS / supTroops
    End Function

#End Region
End Class
