' Builds the movement-cost grids and target-area grids that the AI uses to score hexes for its
' operational group. CompleteMoveMatrix and CompleteEnemyMoveMatrix take a slot whose cost grid
' already holds seed values below 9999. They relax costs outward across hex neighbours until
' nothing improves, recording the neighbour each hex was reached from. SetTArea classifies every
' hex by the group HQ's attack, defend, follow-up and fallback areas or its supply zone, marks
' frontline hexes, and spreads ring distances of up to 10 from both. GetTScore2 combines those
' grids with location, VP, advance-axis and supply-prognosis data into a desirability score.
' GetTscore only reads TscoreMatrix or TscoreCounterMatrix.
Partial Public Class NewAIClass
    ''' <summary>
    ''' Number of distinct hexes that SetTArea marked in FrontlineArea. GetTScore2 divides by it
    ''' only when it is positive.
    ''' </summary>
    Public FrontlineCount As Integer


    Sub CompleteMoveMatrix(ByVal Slot As Integer)
        Dim a, ua As Integer
        Dim nCurrentMove As Coordinate
        Dim ix, iy, n, steps, steps2, j As Integer
        Dim RangeList(,) As Integer
        ' RangeList holds the pass number in which a hex is due to be expanded. Seeded hexes start
        ' at 1; every other hex stays 0 and is never expanded unless a pass improves it.
        ReDim RangeList(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For ix = 0 To game.Data.MapObj(0).MapWidth
            For iy = 0 To game.Data.MapObj(0).MapHeight
                If MoveMatrix(Slot, ix, iy) < 9999 Then RangeList(ix, iy) = 1
            Next iy
        Next ix
        ua = MoveMatrixUnit(Slot)
        a = 30
        Dim nCMS1 As Coordinate
        Dim nCMS2 As Coordinate
        nCMS1.x = Math.Max(game.Data.UnitObj(ua).X - a, CMS1.x)
        nCMS2.x = Math.Min(game.Data.UnitObj(ua).X + a, CMS2.x)
        nCMS1.y = Math.Max(game.Data.UnitObj(ua).Y - a, CMS1.y)
        nCMS2.y = Math.Min(game.Data.UnitObj(ua).Y + a, CMS2.y)
        n = 1
        ' Repeats passes while the previous pass lowered any cost. This ends because each update
        ' strictly lowers a value that is bounded below.
        Do While n = 1
            n = 0
            steps = steps + 1
            For ix = 0 To game.Data.MapObj(0).MapWidth
                For iy = 0 To game.Data.MapObj(0).MapHeight
                    nCurrentMove.x = ix
                    nCurrentMove.y = iy
                    nCurrentMove.map = 0
                    nCurrentMove.onmap = True
                    ' Only hexes improved in the previous pass are expanded (seeds on the first
                    ' pass). A hex improved again later gets a higher pass number and is expanded
                    ' again, so every cost settles at its minimum.
                    If RangeList(ix, iy) = steps Then
                        j = 1
                        Do
                            Dim nextxy As Coordinate = game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, j)
                            If nextxy.onmap = True Then
                                steps2 = 0
                                ' The cost depends on who owns the target hex: own or allied,
                                ' hostile, or anything else, which is impassable at 9999.
                                ' Math.Max(105, ...) floors the total cost, not the step. From a
                                ' seed of 0 the first step always costs 105, and from 105 a road
                                ' step costs 110.
                                If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(nextxy.x, nextxy.y).Regime), GetGameDataTurn(), False) = True Then
                                    ' RoadType(j - 1) is the edge leading to neighbour j. On own
                                    ' or allied ground a road adds 5, landscape type 6 adds 100,
                                    ' sea blocks, and other land adds STRATEGY_MOVEDIVIDER.
                                    If game.Data.MapObj(0).HexObj(ix, iy).RoadType(j - 1) > -1 Then
                                        steps2 = Math.Max(100 + 5, MoveMatrix(Slot, ix, iy) + 5)
                                    ElseIf game.Data.MapObj(0).HexObj(nextxy.x, nextxy.y).LandscapeType = 6 Then
                                        steps2 = Math.Max(100 + 5, MoveMatrix(Slot, ix, iy) + 100)
                                    ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(nextxy.x, nextxy.y).LandscapeType).IsSea = True Then
                                        steps2 = 9999
                                    Else
                                        steps2 = Math.Max(100 + 5, MoveMatrix(Slot, ix, iy) + STRATEGY_MOVEDIVIDER)
                                    End If
                                ElseIf game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, game.Data.MapObj(0).HexObj(nextxy.x, nextxy.y).Regime) = True Then
                                    ' On hostile ground an occupied hex adds 125 whatever its
                                    ' terrain; otherwise sea blocks, a road adds 33, landscape
                                    ' type 6 adds 100, and other land adds 50.
                                    If game.Data.MapObj(0).HexObj(nextxy.x, nextxy.y).UnitCounter > -1 Then
                                        steps2 = Math.Max(100 + 5, MoveMatrix(Slot, ix, iy) + 125)
                                    ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(nextxy.x, nextxy.y).LandscapeType).IsSea = True Then
                                        steps2 = 9999
                                    ElseIf game.Data.MapObj(0).HexObj(ix, iy).RoadType(j - 1) > -1 Then
                                        steps2 = Math.Max(100 + 5, MoveMatrix(Slot, ix, iy) + 33)
                                        ' A total above 300 is blocked when the hex being left has
                                        ' FullAdvanceMatrix 0 and a non-positive TscoreMatrix. For
                                        ' example, 280 plus a road gives 313, which is blocked.
                                        ' The test runs before the river penalty.
                                        If steps2 > 300 And FullAdvanceMatrix(ix, iy) = 0 And TscoreMatrix(ix, iy) <= 0 Then steps2 = 9999
                                    ElseIf game.Data.MapObj(0).HexObj(nextxy.x, nextxy.y).LandscapeType = 6 Then
                                        steps2 = Math.Max(100 + 5, MoveMatrix(Slot, ix, iy) + 100)
                                        If steps2 > 300 And FullAdvanceMatrix(ix, iy) = 0 And TscoreMatrix(ix, iy) <= 0 Then steps2 = 9999
                                    Else
                                        steps2 = Math.Max(100 + 5, MoveMatrix(Slot, ix, iy) + 50)
                                        If steps2 > 300 And FullAdvanceMatrix(ix, iy) = 0 And TscoreMatrix(ix, iy) <= 0 Then steps2 = 9999
                                    End If
                                Else
                                    steps2 = 9999
                                End If


                                ' An unbridged river on the crossed edge adds 140 after every
                                ' branch. An allied road step of 125 becomes 265, while a blocked
                                ' 9999 becomes 10139 and still fails the next test.
                                If game.Data.MapObj(0).HexObj(nCurrentMove.x, nCurrentMove.y).RiverType(j - 1) > -1 And game.Data.MapObj(0).HexObj(nCurrentMove.x, nCurrentMove.y).Bridge(j - 1) = False Then steps2 = steps2 + 140

                                ' Only strict improvements are accepted. CType to Byte throws
                                ' OverflowException for coordinates above 255, so came-from
                                ' entries need map coordinates in 0–255.
                                If steps2 < MoveMatrix(Slot, nextxy.x, nextxy.y) And steps2 < 9999 Then
                                    MoveMatrix(Slot, nextxy.x, nextxy.y) = steps2
                                    MoveMatrixCameFrom(Slot, nextxy.x, nextxy.y).x = CType(nCurrentMove.x, Byte)
                                    MoveMatrixCameFrom(Slot, nextxy.x, nextxy.y).y = CType(nCurrentMove.y, Byte)
                                    MoveMatrixCameFrom(Slot, nextxy.x, nextxy.y).onmap = nCurrentMove.onmap
                                    n = 1
                                    ' Schedules the improved neighbour for expansion in the next
                                    ' pass.
                                    RangeList(nextxy.x, nextxy.y) = steps + 1
                                End If
                            End If
                            j = j + 1
                        Loop Until j = 6 + 1
                    End If
                Next iy
            Next ix
        Loop
    End Sub

    ''' <summary>
    ''' Same relaxation as CompleteMoveMatrix, but over EnemyMatrix for the slot's enemy unit.
    ''' Ownership is ignored: sea blocks, a road adds 25, landscape type 6 adds 100, and other land
    ''' adds 40, with the same 105 floor. An unbridged river adds 40. For example, a road step from
    ''' 105 gives 130.
    ''' </summary>
    Sub CompleteEnemyMoveMatrix(ByVal Slot As Integer)
        Dim a, ua As Integer
        Dim nCurrentMove As Coordinate
        Dim ix, iy, j, n, steps, steps2 As Integer
        Dim RangeList(,) As Integer
        ReDim RangeList(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For ix = 0 To game.Data.MapObj(0).MapWidth
            For iy = 0 To game.Data.MapObj(0).MapHeight
                If EnemyMatrix(Slot, ix, iy) < 9999 Then RangeList(ix, iy) = 1
            Next iy
        Next ix
        ua = EnemyMatrixUnit(Slot)
        ' Only hexes within 10 hexes of the enemy unit, clamped to the map, are
        ' expanded. Neighbours just outside the box can receive a cost but never spread it.
        a = 10
        Dim xmin As Integer = Math.Max(game.Data.UnitObj(ua).X - a, 0)
        Dim xmax As Integer = Math.Min(game.Data.UnitObj(ua).X + a, game.Data.MapObj(0).MapWidth)
        Dim ymin As Integer = Math.Max(game.Data.UnitObj(ua).Y - a, 0)
        Dim ymax As Integer = Math.Min(game.Data.UnitObj(ua).Y + a, game.Data.MapObj(0).MapHeight)
        n = 1
        ' Each pass expands only hexes inside the box whose RangeList equals the pass number. The
        ' loop stops after a pass with no improvement.
        Do While n = 1
            n = 0
            steps = steps + 1
            For ix = xmin To xmax
                For iy = ymin To ymax
                    nCurrentMove.x = ix
                    nCurrentMove.y = iy
                    nCurrentMove.map = 0
                    nCurrentMove.onmap = True
                    If RangeList(ix, iy) = steps Then
                        j = 1
                        Do
                            Dim nextxy As Coordinate = game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, j)
                            If nextxy.onmap = True Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(nextxy.x, nextxy.y).LandscapeType).IsSea = True Then
                                    steps2 = 9999
                                ElseIf game.Data.MapObj(0).HexObj(ix, iy).RoadType(j - 1) > -1 Then
                                    steps2 = Math.Max(100 + 5, EnemyMatrix(Slot, ix, iy) + 25)
                                ElseIf game.Data.MapObj(0).HexObj(nextxy.x, nextxy.y).LandscapeType = 6 Then
                                    steps2 = Math.Max(100 + 5, EnemyMatrix(Slot, ix, iy) + 100)
                                Else
                                    steps2 = Math.Max(100 + 5, EnemyMatrix(Slot, ix, iy) + 40)
                                End If

                                If game.Data.MapObj(0).HexObj(nCurrentMove.x, nCurrentMove.y).RiverType(j - 1) > -1 And game.Data.MapObj(0).HexObj(nCurrentMove.x, nCurrentMove.y).Bridge(j - 1) = False Then steps2 = steps2 + 40
                                ' Strict improvement only, with the same Byte range rule for
                                ' EnemyMatrixCameFrom as in CompleteMoveMatrix.
                                If steps2 < EnemyMatrix(Slot, nextxy.x, nextxy.y) And steps2 < 9999 Then
                                    EnemyMatrix(Slot, nextxy.x, nextxy.y) = steps2
                                    EnemyMatrixCameFrom(Slot, nextxy.x, nextxy.y).x = CType(nCurrentMove.x, Byte)
                                    EnemyMatrixCameFrom(Slot, nextxy.x, nextxy.y).y = CType(nCurrentMove.y, Byte)
                                    EnemyMatrixCameFrom(Slot, nextxy.x, nextxy.y).onmap = nCurrentMove.onmap
                                    n = 1
                                    RangeList(nextxy.x, nextxy.y) = steps + 1
                                End If
                            End If
                            j = j + 1
                        Loop Until j = 6 + 1
                    End If
                Next iy
            Next ix
        Loop

    End Sub

    ''' <summary>
    ''' Fills tArea, DistToTArea, DistFromTArea, FrontlineArea, EnemyFrontlineArea and
    ''' DistFromFrontline from the group HQ's area assignments. GetTScore2 then reads these grids.
    ''' </summary>
    Public Sub SetTArea()
        Dim n, k, ix, iy, j As Integer
        Dim opgrouphq As Integer = GetGroupHQ(OpGroup)
        ' ReDim zeroes these grids on each call. tArea is only overwritten, so it must already be
        ' map-sized.
        ReDim DistToTArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim DistFromTArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim FrontlineArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim EnemyFrontlineArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim DistFromFrontline(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        FrontlineCount = 0
        For k = 0 To game.Data.MapObj(0).MapWidth
            For n = 0 To game.Data.MapObj(0).MapHeight
                tArea(k, n) = 0
                DistToTArea(k, n) = 9999
                DistFromFrontline(k, n) = 9999
                ' Narrow areas are tested before wide ones, so a narrow match decides the code.
                ' The codes are 1 for AIAttack, 2 for AIDefend, 5 for AIFollowup, 6 for AIFallback
                ' and 3 for the group's supply zone.
                If AreaMatrixNarrow(k, n) = game.Data.UnitObj(opgrouphq).AIAttack Then
                    tArea(k, n) = 1
                    DistToTArea(k, n) = 0
                ElseIf AreaMatrixNarrow(k, n) = game.Data.UnitObj(opgrouphq).AIDefend Then
                    tArea(k, n) = 2
                    DistToTArea(k, n) = 0
                    ' Counts hostile, non-sea neighbours of this defend hex and marks each one in
                    ' EnemyFrontlineArea.
                    Dim eEnemyCounter As Integer = 0
                    j = 1
                    Do
                        Dim nextxy As Coordinate = game.HandyFunctionsObj.HexNeighbour(k, n, 0, j)
                        If nextxy.onmap = True Then
                            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.MapObj(0).HexObj(nextxy.x, nextxy.y).Regime, game.Data.Turn) = True Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(nextxy.x, nextxy.y).LandscapeType).IsSea = False Then
                                    eEnemyCounter = eEnemyCounter + 1
                                    EnemyFrontlineArea(nextxy.x, nextxy.y) = 1
                                End If
                            End If
                        End If
                        j = j + 1
                    Loop Until j = 6 + 1
                    ' One to three such neighbours give frontline level 1; four to six give level
                    ' 2. Each hex is visited once, so FrontlineCount rises at most once per hex.
                    If eEnemyCounter > 0 And eEnemyCounter <= 3 Then
                        If FrontlineArea(k, n) = 0 Then FrontlineCount = FrontlineCount + 1
                        FrontlineArea(k, n) = 1
                        DistFromFrontline(k, n) = 0
                    ElseIf eEnemyCounter >= 4 Then
                        If FrontlineArea(k, n) = 0 Then FrontlineCount = FrontlineCount + 1
                        FrontlineArea(k, n) = 2
                        DistFromFrontline(k, n) = 0
                    End If
                ElseIf AreaMatrixNarrow(k, n) = game.Data.UnitObj(opgrouphq).AIFollowup Then
                    tArea(k, n) = 5
                    DistToTArea(k, n) = 0
                ElseIf AreaMatrixNarrow(k, n) = game.Data.UnitObj(opgrouphq).AIFallback Then
                    tArea(k, n) = 6
                    DistToTArea(k, n) = 0
                    ' Fallback hexes count neighbours inside the narrow AIAttack area, not hostile
                    ' hexes, to decide their frontline level.
                    Dim eEnemyCounter As Integer = 0
                    j = 1
                    Do
                        Dim nextxy As Coordinate = game.HandyFunctionsObj.HexNeighbour(k, n, 0, j)
                        If nextxy.onmap = True Then
                            If AreaMatrixNarrow(nextxy.x, nextxy.y) = game.Data.UnitObj(opgrouphq).AIAttack Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(nextxy.x, nextxy.y).LandscapeType).IsSea = False Then
                                    eEnemyCounter = eEnemyCounter + 1
                                End If
                            End If
                        End If
                        j = j + 1
                    Loop Until j = 6 + 1
                    If eEnemyCounter > 0 And eEnemyCounter <= 3 Then
                        If FrontlineArea(k, n) = 0 Then FrontlineCount = FrontlineCount + 1
                        FrontlineArea(k, n) = 1
                        DistFromFrontline(k, n) = 0
                    ElseIf eEnemyCounter >= 4 Then
                        If FrontlineArea(k, n) = 0 Then FrontlineCount = FrontlineCount + 1
                        FrontlineArea(k, n) = 2
                        DistFromFrontline(k, n) = 0
                    End If
                ElseIf AreaMatrixWide(k, n) = game.Data.UnitObj(opgrouphq).AIAttack Then
                    tArea(k, n) = 1
                    DistToTArea(k, n) = 0
                ElseIf AreaMatrixWide(k, n) = game.Data.UnitObj(opgrouphq).AIDefend Then
                    tArea(k, n) = 2
                    DistToTArea(k, n) = 0
                ElseIf AreaMatrixWide(k, n) = game.Data.UnitObj(opgrouphq).AIFollowup Then
                    tArea(k, n) = 5
                    DistToTArea(k, n) = 0
                ElseIf AreaMatrixWide(k, n) = game.Data.UnitObj(opgrouphq).AIFallback Then
                    tArea(k, n) = 6
                    DistToTArea(k, n) = 0
                ElseIf SupplyMatrix(k, n) = OpGroup Then
                    tArea(k, n) = 3
                    DistToTArea(k, n) = 0
                End If
            Next n
        Next k
        ' Multi-source ring fill for k from 0 to 9, so hexes within 10 steps get DistToTArea 1–10.
        ' Farther hexes keep 9999 and a DistFromTArea of 0. DistFromTArea carries the tArea code
        ' of the source. When two sources sit at the same distance, the later one in scan order
        ' wins, because a value of k+1 already set still passes the > k test.
        k = 0
        Do
            For ix = 0 To game.Data.MapObj(0).MapWidth
                For iy = 0 To game.Data.MapObj(0).MapHeight
                    If DistToTArea(ix, iy) = k Then
                        n = 1
                        Do
                            Dim nextxy As Coordinate = game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, n)
                            If nextxy.onmap = True Then
                                If DistToTArea(nextxy.x, nextxy.y) > k Then
                                    DistToTArea(nextxy.x, nextxy.y) = k + 1
                                    If k > 0 Then
                                        DistFromTArea(nextxy.x, nextxy.y) = DistFromTArea(ix, iy)
                                    Else
                                        DistFromTArea(nextxy.x, nextxy.y) = tArea(ix, iy)
                                    End If
                                End If
                            End If
                            n = n + 1
                        Loop Until n = 6 + 1
                    End If
                Next iy
            Next ix
            k = k + 1
        Loop Until k = 9 + 1
        ' The same 10-ring fill from frontline hexes, without tracking which source was nearest.
        k = 0
        Do
            For ix = 0 To game.Data.MapObj(0).MapWidth
                For iy = 0 To game.Data.MapObj(0).MapHeight
                    If DistFromFrontline(ix, iy) = k Then
                        n = 1
                        Do
                            Dim nextxy As Coordinate = game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, n)
                            If nextxy.onmap = True Then
                                If DistFromFrontline(nextxy.x, nextxy.y) > k Then
                                    DistFromFrontline(nextxy.x, nextxy.y) = k + 1
                                End If
                            End If
                            n = n + 1
                        Loop Until n = 6 + 1
                    End If
                Next iy
            Next ix
            k = k + 1
        Loop Until k = 9 + 1
    End Sub


    ''' <summary>
    ''' Returns 0 for every hex.
    ''' </summary>
    Public Function GetLoseHexScore(ByVal ix As Integer, ByVal iy As Integer) As Integer
        Return 0

    End Function

    ''' <summary>
    ''' j is an edge index from 0 to 5. An unbridged or bridged river on that edge quarters the
    ''' stored score. Assigning back to Integer rounds half to even, so 150 becomes 38 and 10
    ''' becomes 2.
    ''' </summary>
    Public Function GetTscore(ByVal ix As Integer, ByVal iy As Integer, Optional ByVal j As Integer = -1, Optional ByVal IsCounterAttack As Boolean = False, Optional ByVal MakeLog As Boolean = False) As Integer
        Dim nreturn As Integer
        If IsCounterAttack = True Then nreturn = TscoreCounterMatrix(ix, iy) Else nreturn = TscoreMatrix(ix, iy)
        If j > -1 Then
            If game.Data.MapObj(0).HexObj(ix, iy).RiverType(j) > -1 Then
                nreturn = nreturn * 0.25
            End If
        End If
        Return nreturn
    End Function

    ''' <summary>
    ''' Give hex a score of how much tactical desirableness.
    ''' </summary>
    Public Function GetTScore2(ByVal ix As Integer, ByVal iy As Integer, Optional ByVal IsCounterAttack As Boolean = False, Optional ByVal MakeLog As Boolean = False) As Integer
        ' The HQ comes from TempGroupHQ, whereas SetTArea uses GetGroupHQ.
        Dim a, opgrouphq As Integer
        opgrouphq = TempGroupHQ(OpGroup)
        Dim ReturnVal As Integer = 0
        ' Attack styles 2 and 3 take a base value from the hex's tArea code. Only one code applies
        ' per hex. Styles other than 1–3 leave 0, so none of the later multipliers run.
        If game.Data.UnitObj(opgrouphq).AIAttackStyle = 3 Or game.Data.UnitObj(opgrouphq).AIAttackStyle = 2 Then
            If FrontlineArea(ix, iy) > 0 Then ix = ix
            If tArea(ix, iy) = 1 Then
                ReturnVal = 100
            End If
            If tArea(ix, iy) = 5 Then
                If IsCounterAttack = True Then
                    ReturnVal = 100
                Else
                    ReturnVal = 50
                End If
            End If
            If tArea(ix, iy) = 2 Then
                If game.Data.UnitObj(opgrouphq).AIDefend > -1 Then
                    If IsCounterAttack = True Then
                        ReturnVal = 150
                    Else
                        ReturnVal = 50
                    End If
                End If
                ' Frontline level-1 defend hexes are scaled by 1 + MoveMatrixCounter /
                ' FrontlineCount. For example, 50 with 6 and 4 becomes 125.
                If MoveMatrixCounter > 0 And FrontlineCount > 0 Then
                    If FrontlineArea(ix, iy) = 1 Then
                        ReturnVal = ReturnVal + ReturnVal * (MoveMatrixCounter / FrontlineCount)
                    End If
                End If
            End If
            If tArea(ix, iy) = 6 Then
                ReturnVal = 0
                If IsCounterAttack = True Then
                    ReturnVal = 225
                Else
                    ReturnVal = 35
                End If
            End If
            ' Supply-zone hexes fade with supply distance; at distance 4 the score is 10.
            If tArea(ix, iy) = 3 Then ReturnVal = 50 / (SupplyMatrixDistance(ix, iy) + 1)
            ' Any hex on the advance axis scores at least 100.
            If AdvanceAxisMatrix(ix, iy) > 0 And ReturnVal < 100 Then
                ReturnVal = 100
            End If
            ' Hexes near an area, outside counterattacks, take a value by the nearest area's code
            ' divided by ring distance. An attack area 3 rings away gives 33. This replaces the
            ' advance-axis floor set just above.
            If tArea(ix, iy) = 0 And DistToTArea(ix, iy) < 10 And DistToTArea(ix, iy) > 0 And IsCounterAttack = False Then
                If DistFromTArea(ix, iy) = 1 Then ReturnVal = 100 / DistToTArea(ix, iy)
                If DistFromTArea(ix, iy) = 5 Then ReturnVal = 50 / DistToTArea(ix, iy)
                If DistFromTArea(ix, iy) = 2 Then ReturnVal = 50 / DistToTArea(ix, iy)
            End If
        ElseIf game.Data.UnitObj(opgrouphq).AIAttackStyle = 1 Then
            If tArea(ix, iy) = 2 Then ReturnVal = 50
            If tArea(ix, iy) = 6 Then ReturnVal = STRATEGY_MOVEDIVIDER
            If game.Data.UnitObj(opgrouphq).AIDefend > -1 And game.Data.UnitObj(opgrouphq).AIDefend <= AreaCount Then
                If AreaCenter(game.Data.UnitObj(opgrouphq).AIDefend).x = ix Then
                    If AreaCenter(game.Data.UnitObj(opgrouphq).AIDefend).y = iy Then
                        ReturnVal = 100
                    End If
                End If
            End If

            If tArea(ix, iy) = 3 Then ReturnVal = 24 / (SupplyMatrixDistance(ix, iy) + 1)
            If tArea(ix, iy) = 0 And DistToTArea(ix, iy) < 10 And DistToTArea(ix, iy) > 0 And IsCounterAttack = False Then
                If DistFromTArea(ix, iy) = 6 Then ReturnVal = STRATEGY_MOVEDIVIDER / DistToTArea(ix, iy)
                If DistFromTArea(ix, iy) = 2 Then ReturnVal = 50 / DistToTArea(ix, iy)
            End If
        End If
        ' Multipliers apply only to positive scores. ReturnVal is an Integer, so each step rounds.
        If ReturnVal > 0 Then
            ' Style 1 defend hexes with a road on the hex are raised to at least 50 and then
            ' multiplied by 1.5. Failing that, a road on any neighbour raises them to at least 25
            ' and then multiplies by 1.25.
            If game.Data.UnitObj(opgrouphq).AIAttackStyle = 1 And tArea(ix, iy) = 2 Then
                Dim ClosertoRoad As Integer = 0
                Dim ClosertoTownRoad As Integer = 0
                For a = 0 To 5
                    If game.Data.MapObj(0).HexObj(ix, iy).RoadType(a) > -1 Then ClosertoRoad = 1
                    Dim nextxy As Coordinate = game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, a + 1)
                    If nextxy.onmap = True Then
                        For aa = 0 To 5
                            If game.Data.MapObj(0).HexObj(nextxy.x, nextxy.y).RoadType(aa) > -1 Then ClosertoTownRoad = 1
                        Next aa
                    End If
                Next a
                If ClosertoRoad = 1 Then
                    If ReturnVal < 50 Then ReturnVal = 50
                    ReturnVal = ReturnVal * 1.5
                ElseIf ClosertoTownRoad = 1 Then
                    If ReturnVal < 25 Then ReturnVal = 25
                    ReturnVal = ReturnVal * 1.25
                End If
            End If
            ' A location or bridge on the hex multiplies the score by 1.5, and by 3.75 in a
            ' counterattack.
            If game.Data.MapObj(0).HexObj(ix, iy).Location > -1 Or game.HandyFunctionsObj.HasHexBridge(ix, iy, 0) = True Then
                ReturnVal = ReturnVal * 1.5
                If IsCounterAttack = True Then
                    ReturnVal = ReturnVal * 2.5
                End If
            Else
                ' Otherwise every neighbouring location compounds the score by 1.25. A location
                ' whose VP exceeds AverageVP also multiplies by 1 + VP / AverageVP, so VP 20
                ' against an average of 10 gives an extra factor of 3.
                a = 0
                Do
                    Dim nextxy As Coordinate = game.HandyFunctionsObj.HexNeighbour(ix, iy, 0, a + 1)
                    If nextxy.onmap = True Then
                        If game.Data.MapObj(0).HexObj(nextxy.x, nextxy.y).Location > -1 Then
                            ReturnVal = ReturnVal * 1.25
                            Dim LocationVP As Integer = game.Data.MapObj(0).HexObj(nextxy.x, nextxy.y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(nextxy.x, nextxy.y)
                            If LocationVP > AverageVP And ReturnVal > 0 Then
                                ReturnVal = ReturnVal * (1 + (LocationVP / AverageVP))
                            Else
                                ReturnVal = ReturnVal * 1
                            End If
                            If IsCounterAttack = True Then ReturnVal = ReturnVal * 1
                        End If
                    End If
                    a = a + 1
                Loop Until a = 5 + 1
            End If

            ' Together with the factor above, a location hex gets ×3 overall, or ×7.5 in a
            ' counterattack.
            If game.Data.MapObj(0).HexObj(ix, iy).Location > -1 Then ReturnVal = ReturnVal * 2
            ' Hex VP plus AI VP above average multiplies by 2 + 2 × VP / AverageVP, so 30 against
            ' 10 gives ×8. Otherwise the factor is ×2.
            If game.Data.MapObj(0).HexObj(ix, iy).VP > 0 Or game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(ix, iy) > 0 Then
                Dim ObjectVP As Integer = game.Data.MapObj(0).HexObj(ix, iy).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(ix, iy)
                If ObjectVP > AverageVP And ReturnVal > 0 Then
                    ReturnVal = ReturnVal * (2 + (ObjectVP / AverageVP) * 2)
                Else
                    ReturnVal = ReturnVal * 2
                End If
            End If

            ' Being the centre of an assigned area doubles the score and adds 200 in style 1 or
            ' 1000 otherwise, so 100 becomes 400 or 1200. A hex that centres several assigned
            ' areas gets this once per area.
            Dim ag As Integer
            ag = game.Data.UnitObj(opgrouphq).AIAttack
            If ag > -1 Then
                If ag <= AreaCount Then
                    If AreaCenter(ag).x = ix And AreaCenter(ag).y = iy Then
                        If game.Data.UnitObj(opgrouphq).AIAttackStyle = 1 Then
                            ReturnVal = ReturnVal * 2 + 200
                        Else
                            ReturnVal = ReturnVal * 2 + 1000
                        End If
                    End If
                End If
            End If
            ag = game.Data.UnitObj(opgrouphq).AIDefend
            If ag > -1 Then
                If ag <= AreaCount Then
                    If AreaCenter(ag).x = ix And AreaCenter(ag).y = iy Then
                        If game.Data.UnitObj(opgrouphq).AIAttackStyle = 1 Then
                            ReturnVal = ReturnVal * 2 + 200
                        Else
                            ReturnVal = ReturnVal * 2 + 1000
                        End If
                    End If
                End If
            End If
            ag = game.Data.UnitObj(opgrouphq).AIFollowup
            If ag > -1 Then
                If ag <= AreaCount Then
                    If AreaCenter(ag).x = ix And AreaCenter(ag).y = iy Then
                        If game.Data.UnitObj(opgrouphq).AIAttackStyle = 1 Then
                            ReturnVal = ReturnVal * 2 + 200
                        Else
                            ReturnVal = ReturnVal * 2 + 1000
                        End If
                    End If
                End If
            End If
            ag = game.Data.UnitObj(opgrouphq).AIFallback
            If ag > -1 Then
                If ag <= AreaCount Then
                    If AreaCenter(ag).x = ix And AreaCenter(ag).y = iy Then
                        If game.Data.UnitObj(opgrouphq).AIAttackStyle = 1 Then
                            ReturnVal = ReturnVal * 2 + 200
                        Else
                            ReturnVal = ReturnVal * 2 + 1000
                        End If
                    End If
                End If
            End If

            ' Advance-axis multipliers by style. Style 3 gives 2, 1.8 or 1.6 for axis values 1, 2
            ' and 3 or more. Style 2 gives 1.25 off the axis and 4, 3 or 1.5 on it. Style 1 is
            ' unchanged.
            If game.Data.UnitObj(opgrouphq).AIAttackStyle = 3 Then
                If AdvanceAxisMatrix(ix, iy) = 0 Then
                    ReturnVal = ReturnVal * 1
                End If
                If AdvanceAxisMatrix(ix, iy) = 1 Then
                    ReturnVal = ReturnVal * 2
                End If
                If AdvanceAxisMatrix(ix, iy) = 2 Then
                    ReturnVal = ReturnVal * 1.8
                End If
                If AdvanceAxisMatrix(ix, iy) >= 3 Then
                    ReturnVal = ReturnVal * 1.6
                End If
            ElseIf game.Data.UnitObj(opgrouphq).AIAttackStyle = 2 Then
                If AdvanceAxisMatrix(ix, iy) = 0 Then
                    ReturnVal = ReturnVal * 1.25
                End If
                If AdvanceAxisMatrix(ix, iy) = 1 Then
                    ReturnVal = ReturnVal * 4
                End If
                If AdvanceAxisMatrix(ix, iy) = 2 Then
                    ReturnVal = ReturnVal * 3
                End If
                If AdvanceAxisMatrix(ix, iy) >= 3 Then
                    ReturnVal = ReturnVal * 1.5
                End If
            ElseIf game.Data.UnitObj(opgrouphq).AIAttackStyle = 1 Then
            End If
            ' Counterattacks double hexes that are off the advance axis.
            If IsCounterAttack = True Then
                If AdvanceAxisMatrix(ix, iy) = 0 Then
                    ReturnVal = ReturnVal * 2
                End If
            End If

            ' The thresholds are tested harshest first. Prognosis above RuleVar(53) zeroes the
            ' score, above RuleVar(52) keeps 75%, and above RuleVar(51) keeps 50%.
            If game.Data.RuleVar(53) < SupplyMatrixPrognosisEasyRoads(ix, iy) Then
                ReturnVal = 0
            ElseIf game.Data.RuleVar(52) < SupplyMatrixPrognosisEasyRoads(ix, iy) Then
                ReturnVal = ReturnVal * (42 / 56)
            ElseIf game.Data.RuleVar(51) < SupplyMatrixPrognosisEasyRoads(ix, iy) Then
                ReturnVal = ReturnVal * (28 / 56)
            End If
        End If
        If MakeLog = True Then AddLog("Final score = " & Str(ReturnVal))
        Return ReturnVal
    End Function

End Class
