' Estimates how much of the AI's own territory the enemy's units could take back next turn, and
' returns that estimate as a summed integer score. It first marks hexes held by strong friendly
' units as blockers in ptemp2 and pmatrix. Then, for each unit listed in the enemy movement
' matrix, it scans own hexes near that unit and scores each one the unit can reach along an
' unblocked path. Regimes whose production bonus is at least 100 get a second pass that uses a
' fresh move prediction. Claimed hexes are flagged in ptemp and handed to the enemy regime in
' TempCounterOwner, and isolated unguarded land hexes next to them are handed over too.
Imports System.Math
Imports irrKlang
Partial Public Class NewAIClass
    ''' <summary>
    ''' Corners of the map window that every scan here is clipped to: CMS1 is the low x,y corner and
    ''' CMS2 the high one, as the Max/Min clipping of the per-unit box shows.
    ''' </summary>
    Public CMS1 As Coordinate
    Public CMS2 As Coordinate
    ''' <summary>
    ''' makelog turns on an AddLog line for every hex that adds to the returned score.
    ''' </summary>
    Function GetCounterMoveScore(ByRef tempMove As SimpleList, makelog As Boolean) As Integer
        'let's see what the AI can do about the last turn's enemy move
        '(the move was recorded by the SimpleList
        Dim x As Integer
        Dim i As Integer
        Dim y As Integer
        Dim sum As Integer
        Dim u As Integer
        Dim tCMS1 As Coordinate
        Dim tCMS2 As Coordinate
        Dim movescore As Integer
        Dim movescore100 As Integer
        Dim BestScore As Integer
        Dim CMS As Integer
        Dim tcamefrom As Coordinate
        Dim prevHex As sCoordinate
        Dim tempCho2 As Coordinate
        Dim tempCho As Coordinate
        Dim y2 As Integer
        Dim edist As Integer
        Dim CheckHex As Boolean
        Dim THQ As Integer
        Dim pos As Integer
        Dim ma As Integer
        ' THQ is only read later, for the HQ's AIAttackStyle in the strong-AI pass. CMS starts as
        ' the six-hex search radius and is reused as a neighbour direction 1 to 6 in the final
        ' pass.
        THQ = GetGroupHQ(Me.OpGroup)
        CMS = 6
        MakeFriendlyPowerDispersed()
        sum = 0


        ' The bounds are inclusive, so these arrays must cover MapWidth+1 by MapHeight+1. ptemp
        ' marks claimed hexes, ptemp2 counts blockers, and pmatrix mirrors ptemp2 as a boolean.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ptemp(x, y) = 0
                ptemp2(x, y) = 0
                pmatrix.Value(x, y) = False
            Next
        Next
        If makelog Then AddLog("Enemy Counter Moves")
        ' Only friendly units (PreDef -1, current turn's regime) with more than 10 absolute power
        ' points become blockers. Units of the planned group count at their planned TempX/TempY.
        ' Other units count only where AIDefend or AIFallback equals their hex's AreaMatrixNarrow.
        ' In both cases the hex must still be ours in TempCounterOwner, which this call rewrites
        ' further down.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                If GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                    If game.Data.UnitObj(i).AIGroup = Me.OpGroup Then


                        If game.Data.UnitObj(i).TempX > -1 Then
                            If GetRegime(TempCounterOwner(game.Data.UnitObj(i).TempX, game.Data.UnitObj(i).TempY)) = GetGameDataTurn() Then
                                'one can travel thorugh this unit
                                If game.HandyFunctionsObj.GetPowerPtsAbsolute(i, True, False) > 10 Then
                                    ptemp2(game.Data.UnitObj(i).TempX, game.Data.UnitObj(i).TempY) += 1
                                    pmatrix.Value(game.Data.UnitObj(i).TempX, game.Data.UnitObj(i).TempY) = True
                                End If
                            End If
                        End If
                    Else
                        If game.Data.UnitObj(i).X > -1 Then
                            If GetRegime(TempCounterOwner(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y)) = GetGameDataTurn() Then
                                If game.Data.UnitObj(i).AIDefend = AreaMatrixNarrow(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) Or game.Data.UnitObj(i).AIFallback = AreaMatrixNarrow(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) Then
                                    If game.HandyFunctionsObj.GetPowerPtsAbsolute(i, True, False) > 10 Then
                                        ptemp2(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) += 1
                                        pmatrix.Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' For each enemy unit, a box of plus or minus CMS (6) hexes is clipped to the window. For
        ' example, a unit at x=3 with CMS1.x=0 scans x from 0 to 9, as long as CMS2.x allows.
        For ma = 1 To Me.EnemyMatrixCounter
            u = EnemyMatrixUnit(ma)
            tCMS1.x = Max(game.Data.UnitObj(u).X - CMS, CMS1.x)
            tCMS2.x = Min(game.Data.UnitObj(u).X + CMS, CMS2.x)
            tCMS1.y = Max(game.Data.UnitObj(u).Y - CMS, CMS1.y)
            tCMS2.y = Min(game.Data.UnitObj(u).Y + CMS, CMS2.y)



            For x = tCMS1.x To tCMS2.x
                For y = tCMS1.y To tCMS2.y
                    ' Only own hexes with no blocker that no earlier enemy unit has claimed are
                    ' scored, so each hex adds to sum at most once in this pass.
                    If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn() And ptemp2(x, y) <= 0 Then
                        If ptemp(x, y) = 0 Then
                            CheckHex = False
                            pos = 0

                            ' CheckHex chooses whether the hex is valued by GetTscore or by a flat
                            ' 10. It is set for hexes with AdvanceAxisMatrix 0, hexes with a
                            ' location or bridge, supply hexes at distance 0 and front-line hexes.
                            If AdvanceAxisMatrix(x, y) = 0 Then CheckHex = True
                            If game.Data.MapObj(0).HexObj(x, y).Location > -1 Or game.HandyFunctionsObj.HasHexBridge(x, y, 0) = True Then CheckHex = True
                            If SupplyMatrix(x, y) > -1 And SupplyMatrixDistance(x, y) = 0 Then CheckHex = True
                            If FrontlineArea(x, y) = 1 Then CheckHex = True
                            pos = 1
                            tcamefrom.x = x
                            tcamefrom.y = y
                            tcamefrom.onmap = True
                            ' BestScore raises the enemy's allowed reach when it has the local
                            ' upper hand. For example, enemy 60 against friendly 100 fails the
                            ' >100 and >75 tests but passes >50, giving 200. Only the first test
                            ' skips CInt.
                            If EnemyPowerDispersed(x, y) > FriendlyPowerDispersed(x, y) * 1 Then
                                BestScore = 300
                            ElseIf EnemyPowerDispersed(x, y) > CInt(FriendlyPowerDispersed(x, y) * 0.75) Then
                                BestScore = 250
                            ElseIf EnemyPowerDispersed(x, y) > CInt(FriendlyPowerDispersed(x, y) * 0.5) Then
                                BestScore = 200
                            ElseIf EnemyPowerDispersed(x, y) > CInt(FriendlyPowerDispersed(x, y) * 0.4) Then
                                BestScore = 175
                            ElseIf EnemyPowerDispersed(x, y) > CInt(FriendlyPowerDispersed(x, y) * 0.3) Then
                                BestScore = 150
                            ElseIf EnemyPowerDispersed(x, y) > CInt(FriendlyPowerDispersed(x, y) * 0.2) Then
                                BestScore = 125
                            ElseIf EnemyPowerDispersed(x, y) > CInt(FriendlyPowerDispersed(x, y) * 0.1) Then
                                BestScore = 100
                            Else
                                BestScore = 75
                            End If

                            ' movescore is the largest movement cost the enemy is assumed to
                            ' spend. With SupplyConsume 100, no attack, average readiness 80 and
                            ' BestScore 200, it is Min(200, 105) = 105, plus 15 = 120. Any hex
                            ' whose EnemyMatrix cost exceeds 120 is then dropped, and dropped
                            ' hexes stay open to later enemy units.
                            If game.Data.UnitObj(u).SupplyConsume > 80 Then
                                If game.Data.UnitObj(u).DidAttack = True Then
                                    movescore = Min(75, game.HandyFunctionsObj.GetAverageRdn(u) - 25)
                                Else
                                    movescore = Min(BestScore, game.HandyFunctionsObj.GetAverageRdn(u) + 25)
                                End If
                            ElseIf game.Data.UnitObj(u).SupplyConsume > 50 Then
                                movescore = Max(10, game.HandyFunctionsObj.GetAverageRdn(u) - 25)
                            Else
                                movescore = Max(10, game.HandyFunctionsObj.GetAverageRdn(u) - 50)
                            End If
                            movescore += 15
                            If EnemyMatrix(ma, x, y) > movescore Then pos = 0 'not worth to counter
                            ' Units for which HasUnitAirSF is true never claim hexes in this pass.
                            If game.HandyFunctionsObj.HasUnitAirSF(u, False, False, False) = True Then pos = 0

                            'the units location should be able to be ignored if we want to look whether this hex can be visited by a 
                            If GetRegime(TempOwner(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y)) <> GetGameDataTurn() Or game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                                ' The loop follows EnemyMatrixCameFrom one step per pass, from the
                                ' target back to the unit. A hex with no recorded predecessor ends
                                ' the loop with pos 0, and any step that lands on a hex counted in
                                ' ptemp2 also cancels the hex.
                                Do While pos = 1 And (tcamefrom.x <> game.Data.UnitObj(u).X Or tcamefrom.y <> game.Data.UnitObj(u).Y)
                                    pos = 0 'go at max back one step
                                    If EnemyMatrixCameFrom(ma, tcamefrom.x, tcamefrom.y).onmap = True Then 'so if it has been reached this way
                                        prevHex = EnemyMatrixCameFrom(ma, tcamefrom.x, tcamefrom.y)
                                        tcamefrom.x = prevHex.x
                                        tcamefrom.y = prevHex.y
                                        tcamefrom.onmap = prevHex.onmap
                                        tcamefrom.onmap = True
                                        pos = 1
                                    Else
                                        tcamefrom.onmap = False
                                        tcamefrom.x = -1
                                    End If

                                    If tcamefrom.onmap = True Then
                                        If ptemp2(tcamefrom.x, tcamefrom.y) > 0 Then pos = 0 'this only works if the terrain between enemy and hex is passable
                                    End If
                                Loop
                            End If

                            If pos = 1 Then
                                ' Only hexes with tArea above 0 add to sum, but every reachable
                                ' hex is still claimed below.
                                If tArea(x, y) > 0 Then
                                    If CheckHex = True Then
                                        edist = GetTscore(x, y, -1, True, False)
                                    Else
                                        edist = 10
                                    End If
                                    ' Trace with CheckHex false: Sqrt(10)*4 = 12.65, stored as 13
                                    ' in the Integer. If the hex is not ours, halving gives 6.5,
                                    ' which rounds to the even 6, and the final Sqrt yields 24
                                    ' instead of 36. A bottleneck value of 27 multiplies by
                                    ' CInt(3*Sqrt(9)) = 9, and this factor tops out at 30 from a
                                    ' value of 300 upward.
                                    edist = Sqrt(edist) * 4
                                    If GetRegime(TempOwner(x, y)) <> GetGameDataTurn() Then edist = edist / 2
                                    If BottleNeckMatrix(x, y) > 0 Then edist = edist * CInt(3 * Sqrt(Min(100, BottleNeckMatrix(x, y) / 3)))
                                    ' When rule 265 is positive and the regime's VP minus this
                                    ' hex's VP falls below that rule value, the score gets 200
                                    ' added and is multiplied by 10 before the final square root.
                                    If game.Data.RuleVar(265) > 0 Then
                                        If game.HandyFunctionsObj.GetRegimeVP(GetGameDataTurn()) - game.Data.MapObj(0).HexObj(x, y).VP < game.Data.RuleVar(265) Then
                                            edist = edist + 200
                                            edist = edist * 10
                                        End If
                                    End If

                                    edist = Sqrt(edist) * 10
                                    If makelog Then AddLog("Enemy counter move on <" + Str(x) + "," + Str(y) + "> give " + Str(edist) + "pts. with unit: " + game.Data.UnitObj(u).Name)

                                    sum += edist

                                End If

                                ' Claiming sets ptemp so that later enemy units and the strong
                                ' pass skip this hex, and records the enemy's regime in
                                ' TempCounterOwner. Hexes with pos 0 leave both untouched.
                                ptemp(x, y) = 1
                                TempCounterOwner(x, y) = game.Data.UnitObj(u).Regime
                            End If
                        End If
                    End If
                Next
            Next
        Next


        ' This extra pass runs only when the current regime's ProdBonus is 100 or more. It scans
        ' the whole CMS1 to CMS2 window, not the six-hex box, for hexes the first pass left
        ' unclaimed.
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then
            'for strong AIs let's bruteforce better predict enemy movement
            movescore = 0

            For ma = 1 To Me.EnemyMatrixCounter
                u = EnemyMatrixUnit(ma)
                ' The reach budget is average readiness, plus 30 when SupplyIn is positive, capped
                ' at 100. For example, readiness 85 with supply gives 115, which is cut to 100.
                movescore100 = game.HandyFunctionsObj.GetAverageRdn(u)
                If game.Data.UnitObj(u).SupplyIn > 0 Then movescore100 += 30
                If movescore100 > 100 Then movescore100 = 100

                ' pmatrix passes the blocker hexes into the prediction. The costs then read from
                ' EditObj.TempValue(0) are compared with the budget.
                game.HandyFunctionsObj.MakeMovePrediction3(u, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0, True, False, False, False, False, 0, False, False, False, False, False, False, False, -1, 0, pmatrix, 9999, Nothing)

                For x = CMS1.x To CMS2.x
                    For y = CMS1.y To CMS2.y
                        If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn() AndAlso ptemp(x, y) = 0 Then
                            If game.EditObj.TempValue(0).Value(x, y) <= movescore100 Then
                                ptemp(x, y) = 1
                                TempCounterOwner(x, y) = game.Data.UnitObj(u).Regime

                                ' The hex scores half its GetTscore, times 1.5 when the group HQ's
                                ' AIAttackStyle is 1. Storing the result in the Integer edist
                                ' rounds it.
                                edist = GetTscore(x, y, -1, True, False) / 2
                                If game.Data.UnitObj(THQ).AIAttackStyle = 1 Then edist = edist * 1.5
                                If makelog Then AddLog("Enemy counter move on (AI slow calc mode) <" + Str(x) + "," + Str(y) + "> give " + Str(edist) + "pts. with unit: " + game.Data.UnitObj(u).Name)
                                sum += edist

                            End If
                        End If
                    Next
                Next

            Next
        End If


        ' Claims spread to land neighbours of claimed hexes. A neighbour that is ours, has no
        ' location, and has no unit or blocker on it or on any of its six neighbours goes to the
        ' enemy regime. This pass changes TempCounterOwner only, not sum.
        For x = CMS1.x To CMS2.x
            For y = CMS1.y To CMS2.y
                If ptemp(x, y) = 1 Then
                    For CMS = 1 To 6
                        tempCho2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, CMS)
                        If tempCho2.onmap Then
                            If game.Data.LandscapeTypeObj(game.Data.MapObj(tempCho2.map).HexObj(tempCho2.x, tempCho2.y).LandscapeType).IsSea = False Then
                                ' ma is reused here as a count of friendly presence around the
                                ' neighbour.
                                ma = 0


                                If game.Data.MapObj(0).HexObj(tempCho2.x, tempCho2.y).Location <= -1 And GetRegime(game.Data.MapObj(0).HexObj(tempCho2.x, tempCho2.y).Regime) = GetGameDataTurn() Then
                                    ' A unit or blocker on the neighbour itself, or on any of its
                                    ' own-regime neighbours, is enough to keep the hex.
                                    If game.Data.MapObj(0).HexObj(tempCho2.x, tempCho2.y).UnitCounter > -1 Or ptemp2(tempCho2.x, tempCho2.y) > 0 Then ma += 1
                                    For y2 = 1 To 6
                                        tempCho = game.HandyFunctionsObj.HexNeighbour(tempCho2.x, tempCho2.y, 0, y2)
                                        If tempCho.onmap = True Then
                                            If GetRegime(game.Data.MapObj(0).HexObj(tempCho.x, tempCho.y).Regime) = GetGameDataTurn() Then


                                                If game.Data.MapObj(0).HexObj(tempCho.x, tempCho.y).UnitCounter > -1 Or ptemp2(tempCho.x, tempCho.y) > 0 Then ma += 1

                                            End If
                                        End If
                                    Next
                                    ' u still holds the last enemy unit handled in the loops
                                    ' above, so that unit's regime is written for every hex
                                    ' changed here.
                                    If ma = 0 Then TempCounterOwner(tempCho2.x, tempCho2.y) = game.Data.UnitObj(u).Regime
                                End If
                            End If

                        End If
                    Next
                End If
            Next
        Next

        ' sum only gathers the scores of the two scoring passes.
        Return sum
    End Function
End Class
