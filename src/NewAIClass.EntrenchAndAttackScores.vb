' Scores one candidate AI plan for the operational group (OpGroup) as integer points, covering hex
' occupation and movement markers, entrenchment gains and overstacking penalties, and air,
' artillery and ground attacks against marked hexes. Scorers share the module-level grids
' HexOccupyMatrix, ptemp, ptemp2, ptemp3 and TempOwner, and each clears the grids it uses before
' reading them. They also share per-unit temporary fields such as TempX/TempY and TempAttacked.
' GetScoreForAttacks resets TempAttacked and GetScoreForAttack sets it, so entrenchment
' predictions in GetScoreForEntrench reflect attacks only when attack scoring runs first. With
' Option Strict Off, Double results are implicitly rounded into Integer variables, and much of the
' arithmetic depends on that rounding.
Option Strict Off
Option Explicit On

Partial Public Class NewAIClass


    ''' <summary>
    ''' Adds movement-marker points to the running total pts and returns it. The mode depends on the
    ''' group HQ's AIAttackStyle. For any style but 1, weight-2 markers on hexes held by another
    ''' regime and flagged in HexOccupyMatrix score sqrt(Data5). For style 1, weight-3 markers score
    ''' sqrt(Data5) once per hex that some move-matrix unit's TempX/TempY lands on.
    ''' </summary>
    Function getscoreforhexoccupation_movemarkers(ByVal pts As Integer, ByVal makelog As Boolean) As Integer

        Dim i As Integer
        Dim ix As Integer
        Dim iy As Integer
        Dim x As Integer
        Dim y As Integer
        Dim c As Integer
        Dim b As Coordinate
        Dim m As Integer
        Dim n As Integer
        Dim opHQ As Integer = GetGroupHQ(OpGroup)

        'Movement
        If game.Data.UnitObj(opHQ).AIAttackStyle <> 1 Then
            For i = 0 To MarkerList.Counter
                If MarkerList.Weight(i) = 2 Then
                    b.x = MarkerList.Data1(i)
                    b.y = MarkerList.Data2(i)
                    ' Only hexes owned by a regime other than the side to move count.
                    ' HexOccupyMatrix is zeroed in GetScoreForHexOccupationAndHQ2 before this
                    ' helper runs, so only entries set after that reset matter.
                    If GetRegime(game.Data.MapObj(0).HexObj(b.x, b.y).Regime) <> GetGameDataTurn() Then
                        If HexOccupyMatrix(b.x, b.y) > 0 Then
                            ' x is an Integer, so the square root is rounded: Data5 = 50 gives
                            ' sqrt 7.07, stored as 7.
                            x = Math.Sqrt(MarkerList.Data5(i))
                            If game.Data.RuleVar(266) > 0.0# Then
                                ' If taking the hex would lift the regime's VP total above
                                ' RuleVar(266), the value becomes (x + 200) * 10, so x = 7 becomes
                                ' 2070. A RuleVar(266) of zero or less disables this bonus.
                                If game.HandyFunctionsObj.GetRegimeVP(GetGameDataTurn()) + game.Data.MapObj(0).HexObj(b.x, b.y).VP > game.Data.RuleVar(266) Then
                                    x += 200
                                    x *= 10
                                End If
                            End If

                            ' RuleVar(359) acts as a percentage (50 halves 2070 to 1035). Values
                            ' of zero or less leave x unscaled.
                            If game.Data.RuleVar(359) > 0.0# Then
                                x = x * game.Data.RuleVar(359) / 100.0!
                            End If
                            pts += x
                            ' The log line shows the raw Data5 value, not the scaled points
                            ' actually added.
                            If makelog Then AddLog("(" & Str(b.x) & "," & Str(b.y) & ") = " & Str(MarkerList.Data5(i)) & " pts")
                        End If
                    End If
                End If
            Next i
        End If
        ' ptemp is cleared here so the style-1 branch below can mark each hex it credits.
        For ix = 0 To game.Data.MapObj(0).MapWidth
            For iy = 0 To game.Data.MapHeight
                ptemp(ix, iy) = 0
            Next iy
        Next ix
        If game.Data.UnitObj(opHQ).AIAttackStyle = 1 Then
            For i = 0 To MarkerList.Counter
                If MarkerList.Weight(i) = 3 Then
                    b.X = MarkerList.Data1(i)
                    b.Y = MarkerList.Data2(i)
                    ' The ptemp check here and again inside the unit loop lets a hex be credited
                    ' at most once, however many markers or units share it.
                    If ptemp(b.X, b.Y) = 0 Then
                        ' Move-matrix units are indexed from 1 to MoveMatrixCounter throughout
                        ' this file.
                        For y = 1 To MoveMatrixCounter
                            m = MoveMatrixUnit(y)
                            If ptemp(b.X, b.Y) = 0 Then
                                If game.Data.UnitObj(m).TempX = b.X And game.Data.UnitObj(m).TempY = b.Y Then
                                    x = Math.Sqrt(MarkerList.Data5(i))
                                    If game.Data.RuleVar(360) > 0.0# Then
                                        x = x * game.Data.RuleVar(360) / 100.0!
                                    End If
                                    pts += x
                                    ptemp(b.X, b.Y) = 1
                                    If makelog Then AddLog("(" & Str(b.X) & "," & Str(b.Y) & ") = " & Str(MarkerList.Data5(i)) & " SQRT")
                                End If
                            End If
                        Next y
                    End If
                End If
            Next i

        End If
        Return pts
    End Function
    ''' <summary>
    ''' Prepares the occupation grids and then chains the HQ, enemy-distance and movement-marker
    ''' scorers, each taking and returning the running total starting from 0.
    ''' </summary>
    Function GetScoreForHexOccupationAndHQ2(ByRef TempMove As SimpleList, ByVal makelog As Boolean) As Integer

        ' ReDim without Preserve drops old contents. That is harmless because every cell in the
        ' map range is zeroed just below. The array only grows when either dimension is smaller
        ' than the map.
        If HexOccupyMatrix.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Then
            ReDim HexOccupyMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ElseIf HexOccupyMatrix.GetUpperBound(1) < game.Data.MapObj(0).MapHeight Then
            ReDim HexOccupyMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        End If

        Dim i As Integer
        Dim ix As Integer
        Dim iy As Integer
        Dim x As Integer
        Dim y As Integer
        Dim c As Integer
        Dim b As Coordinate
        Dim m As Integer
        Dim n As Integer
        Dim pts As Integer = 0
        Dim opHQ As Integer = GetGroupHQ(OpGroup)


        ' TempOwner is reloaded from real hex ownership here. This discards conquest marks written
        ' by an earlier prognosis run of GetScoreForAttack.
        For ix = 0 To game.Data.MapObj(0).MapWidth
            For iy = 0 To game.Data.MapObj(0).MapHeight
                HexOccupyMatrix(ix, iy) = 0
                ptemp(ix, iy) = 0
                ptemp2(ix, iy) = 0
                TempOwner(ix, iy) = game.Data.MapObj(0).HexObj(ix, iy).Regime
            Next iy
        Next ix

        Dim inf As Integer


        ' Runs after the grids are cleared and before the three scoring helpers.
        getscoreforhexoccupation_setmove()

        inf = -1
        For y = 1 To MoveMatrixCounter
            If game.Data.UnitObj(m).IsHQ = True And game.Data.UnitObj(m).AIGroup > -1 Then
                inf = m
            End If
        Next y

        ' Order matters only for state: the movement-marker helper clears ptemp itself, so it
        ' discards whatever ptemp held after the earlier helpers.
        pts = getscoreforhexoccupation_hq(pts, makelog)
        pts = getscoreforhexoccupation_enemydistance(pts, makelog)
        pts = getscoreforhexoccupation_movemarkers(pts, makelog)

        Return pts
    End Function
    ''' <summary>
    ''' For every move-matrix unit, scores the entrenchment it would gain at its planned hex and
    ''' subtracts a penalty for overstacking. The planned hex is TempX/TempY, or the real X/Y when
    ''' TempX is -1. Only units with TempCategory 1 or 2 earn entrenchment points, but every unit is
    ''' checked for stacking.
    ''' </summary>
    Function GetScoreForEntrench(ByRef TempMove As SimpleList, ByVal makelog As Boolean) As Integer

        If HexOccupyMatrix.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Then
            ReDim HexOccupyMatrix(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        End If
        Dim pts As Integer = 0

        Dim i As Integer
        Dim ix As Integer
        Dim iy As Integer
        Dim x As Integer
        Dim y As Integer
        Dim c As Integer
        Dim enemy As Integer
        Dim ally As Integer
        Dim stack As Integer
        Dim q As Single
        Dim w As Integer
        Dim b As Coordinate
        Dim m As Integer
        Dim n As Integer
        Dim c1 As Integer
        Dim c2 As Integer
        Dim g As Integer
        Dim a As Integer
        Dim opHQ As Integer
        Dim ux As Integer
        Dim uy As Integer

        ' ptemp2 accumulates entrenchment points per hex and drives the diminishing returns
        ' applied further down.
        For ix = 0 To game.Data.MapObj(0).MapWidth
            For iy = 0 To game.Data.MapObj(0).MapHeight
                HexOccupyMatrix(ix, iy) = 0
                ptemp(ix, iy) = 0
                ptemp2(ix, iy) = 0
            Next iy
        Next ix

        opHQ = GetGroupHQ(OpGroup)


        enemy = GetAverageEnemyUnitPowerPointsAbsolute()
        ally = GetAverageUnitPowerPointsAbsolute()
        For a = 1 To MoveMatrixCounter
            x = a
            If x > -1 Then

                m = MoveMatrixUnit(x)




                ' TempX = -1 means the unit has no planned destination, so its current hex is used
                ' instead.
                c1 = game.Data.UnitObj(m).TempX
                c2 = game.Data.UnitObj(m).TempY
                If c1 = -1 Then
                    c1 = game.Data.UnitObj(m).X
                    c2 = game.Data.UnitObj(m).Y

                End If
                ' uy receives X and ux receives Y. The comparison below pairs them accordingly, so
                ' it tests whether the unit stays where it is.
                If game.Data.UnitObj(m).TempCategory = 1 Or game.Data.UnitObj(m).TempCategory = 2 Then
                    uy = game.Data.UnitObj(m).X
                    ux = game.Data.UnitObj(m).Y

                    ' A unit that stays put is predicted with the flag True, unless
                    ' GetScoreForAttack marked it TempAttacked. In that case, as for moving units,
                    ' the prediction uses False.
                    If uy = c1 And ux = c2 Then
                        n = game.HandyFunctionsObj.GetAverageEntrenchPredict(m, True)
                        If game.Data.UnitObj(m).TempAttacked = True Then n = game.HandyFunctionsObj.GetAverageEntrenchPredict(m, False)
                    Else
                        n = game.HandyFunctionsObj.GetAverageEntrenchPredict(m, False)
                    End If
                    ' Scales the prediction by the unit's power relative to the group average. n =
                    ' 20 for a unit with power 150 against an average of 100 gives 30.
                    If GetAverageUnitPowerPointsAbsolute() > 0 Then
                        n = n * (game.HandyFunctionsObj.GetPowerPtsAbsolute(m, False, True) / ally)
                    End If
                    ' n becomes the gain over current entrenchment. It can be negative; a negative
                    ' gain skips the ptemp2 update but is still weighted and added to pts below.
                    n = n - game.HandyFunctionsObj.GetAverageEntrench(m)

                    ' Inside area types 2 and 6 the gain counts in full. Elsewhere it is divided
                    ' by twice DistToTArea, so n = 30 at distance 3 becomes 5. A distance of 0
                    ' outside those areas zeroes it.
                    If tArea(c1, c2) = 2 Or tArea(c1, c2) = 6 Then
                    Else
                        If DistToTArea(c1, c2) > 0 Then
                            n = n / (2 * DistToTArea(c1, c2))
                        Else
                            n = 0
                        End If
                    End If
                    ' Diminishing returns once a hex's accumulated total passes 200. With ptemp2 =
                    ' 180 and n = 50, w = 20, and the 30 excess becomes CInt(sqrt(30^1.5)) = 13,
                    ' giving n = 33. If the hex is already at 200 or more, n becomes n^0.75, so 50
                    ' gives 19.
                    If n > 0 Then
                        If ptemp2(c1, c2) + n > 200 Then
                            If ptemp2(c1, c2) < 200 Then
                                w = 200 - ptemp2(c1, c2)
                                n = w + CInt(Math.Sqrt(Math.Max(0, n - w) ^ 1.5))
                            Else
                                n = (Math.Sqrt(n)) ^ 1.5
                            End If
                        End If
                        ptemp2(c1, c2) += n
                    End If

                    ' Attack style 3 weights entrenchment by RuleVar(377)% (default 10%) and other
                    ' styles by RuleVar(378)% (default 50%). Under style 3, a
                    ' CounterAttackPossible value below 100 keeps 25% plus a proportional share of
                    ' the other 75%: n = 40 at 40 gives 10 + 12 = 22.
                    If game.Data.UnitObj(opHQ).AIAttackStyle = 3 Then

                        If game.Data.RuleVar(377) > 0.0# Then
                            n = n * game.Data.RuleVar(377) / 100.0!
                        Else
                            n = n * 0.1
                        End If
                        If CounterAttackPossible(c1, c2) < 100 Then
                            n = CInt(n * 0.25) + CInt(n * 0.75 * (CounterAttackPossible(c1, c2) / 100.0#))
                        End If
                    Else
                        If game.Data.RuleVar(378) > 0.0# Then
                            n = n * game.Data.RuleVar(378) / 100.0!
                        Else
                            n = n * 0.5
                        End If
                    End If


                    ' TempEncircled 1 cuts the gain to an eighth, and 2 removes it entirely.
                    If game.Data.UnitObj(m).TempEncircled = 1 Then
                        n = n / 8
                    ElseIf game.Data.UnitObj(m).TempEncircled = 2 Then
                        n = 0
                    End If
                    If makelog Then AddLog("<" & game.Data.UnitObj(m).Name & "> get " & Str(n) & " for entrenchment")
                    pts += n

                End If


                'Adds extra value for reducing stacking, based on weight of unit 
                stack = game.HandyFunctionsObj.GetHexStackPtsPrognosed(c1, c2, game.Data.Turn)
                ' The stacking penalty applies above 1.33 times RuleVar(30). With RuleVar(30) =
                ' 100 and prognosed stack points of 173, the excess is 40. For a unit of average
                ' power that gives 40 / 5 = 8 points, optionally rescaled by RuleVar(379)%.
                If stack > game.Data.RuleVar(30) * 1.33 Then
                    n = stack - (game.Data.RuleVar(30) * 1.33)
                    n = n * (game.HandyFunctionsObj.GetPowerPtsAbsolute(m, False, True) / ally)


                    n = n / 5.0#
                    If n > 0 Then
                        ' The penalty is charged only when the planned hex equals the unit's
                        ' FinalX/FinalY.
                        If (game.Data.UnitObj(m).TempX = game.Data.UnitObj(m).FinalX And game.Data.UnitObj(m).TempY = game.Data.UnitObj(m).FinalY) Then


                            If game.Data.RuleVar(379) > 0.0# Then
                                n = n * game.Data.RuleVar(379) / 100.0!
                            End If

                            If makelog Then AddLog("PENALTY <" & game.Data.UnitObj(m).Name & "> get " & Str(n) & " for stacking")
                            pts = pts - n
                        End If
                    End If
                End If

            End If


        Next a


        Return pts
    End Function
    ''' <summary>
    ''' Sums attack points over three marker passes: air, artillery, then ground. Each pass reads
    ''' target coordinates from Data3/Data4 and uses ptemp3 so a target hex is scored at most once
    ''' per pass. Data5 then adjusts each score.
    ''' </summary>
    Function GetScoreForAttacks(ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer


        Dim ix As Integer
        Dim iy As Integer
        Dim c As Integer
        Dim d As Integer
        Dim n As Integer
        Dim pts As Integer
        Dim i As Integer
        Dim a As Coordinate
        Dim s As Integer

        For i = 0 To game.Data.UnitCounter
            ' Clears the per-unit attack flags so TempAttacked reflects only this evaluation.
            ' GetScoreForAttack and the containment fallback set them again.
            game.Data.UnitObj(i).TempArtDam = 0
            game.Data.UnitObj(i).TempAttacked = False
        Next i

        ' ptemp3 is cleared before each pass, so one hex can still be scored once by air, once by
        ' artillery and once by ground.
        For ix = 0 To game.Data.MapObj(0).MapWidth
            For iy = 0 To game.Data.MapObj(0).MapHeight
                ptemp3(ix, iy) = 0
            Next iy
        Next ix
        'Air attacks
        For i = 0 To AirMarkerList.Counter
            If AirMarkerList.Weight(i) = 1 Then
                a.x = AirMarkerList.Data3(i)
                a.y = AirMarkerList.Data4(i)
                ' Air markers with a negative target coordinate are skipped.
                If a.x > -1 And a.y > -1 Then
                    If ptemp3(a.x, a.y) = 0 Then
                        ptemp3(a.x, a.y) = 1
                        s = GetScoreForAirAttack(a.x, a.y, Prognosis, MakeLog)

                        ' Data5 acts as a percentage on the air score: s = 80 with Data5 = 50
                        ' gives 40.
                        s = s * (AirMarkerList.Data5(i) / 100.0#)
                        If s > 0 Then
                            If MakeLog Then AddLog("After score modifcation air= " & Str(s))
                        End If
                        pts += s
                    End If
                End If
            End If
        Next i

        For ix = 0 To game.Data.MapObj(0).MapWidth
            For iy = 0 To game.Data.MapObj(0).MapHeight
                ptemp3(ix, iy) = 0
            Next iy
        Next ix
        'Art attacks
        For i = 0 To ArtMarkerList.Counter
            If ArtMarkerList.Weight(i) = 1 Then
                a.x = ArtMarkerList.Data3(i)
                a.y = ArtMarkerList.Data4(i)
                If ptemp3(a.x, a.y) = 0 Then
                    ptemp3(a.x, a.y) = 1
                    s = GetScoreForArtAttack(a.x, a.y, Prognosis, MakeLog)
                    'Lower real score for ground attack based on how many units moved
                    s = s * (ArtMarkerList.Data5(i) / 100.0#)
                    If s > 0 And MakeLog = True Then AddLog("After score modifcation art= " & Str(s))
                    pts += s
                End If
            End If
        Next i

        For ix = 0 To game.Data.MapObj(0).MapWidth
            For iy = 0 To game.Data.MapObj(0).MapHeight
                ptemp3(ix, iy) = 0
            Next iy
        Next ix
        'Ground attacks
        For i = 0 To MarkerList.Counter
            ' Ground markers need weight 1 and a positive Data5, since Data5 later drives the
            ' score multiplier.
            If MarkerList.Weight(i) = 1 AndAlso MarkerList.Data5(i) > 0 Then
                a.x = MarkerList.Data3(i)
                a.y = MarkerList.Data4(i)
                If ptemp3(a.x, a.y) = 0 Then

                    ptemp3(a.x, a.y) = 1
                    s = GetScoreForAttack(a.x, a.y, Prognosis, MakeLog)
                    ' When a real attack scores nothing but the enemy's supply there exceeds
                    ' RuleVar(3) and average supply consumption is above 90, a containment score
                    ' is used instead. The units in game.EditObj.TempUnitList are then flagged as
                    ' attacking.
                    If s = 0 And SupplyMatrixEnemyReal(a.x, a.y) > game.Data.RuleVar(3) And GetAverageSupplyConsume(a.x, a.y) > 90 Then
                        s = GetScoreForContainment(a.x, a.y, MakeLog)
                        For d = 0 To game.EditObj.TempUnitList.counter
                            game.Data.UnitObj(game.EditObj.TempUnitList.unr(d)).TempAttacked = True
                        Next
                    End If

                    If s > 0 Then
                        'Lower real score for ground attack based on how many units moved
                        n = MarkerList.Data5(i)
                        ' n is compressed above 300 and floored at 30. Data5 = 400 gives 300 +
                        ' sqrt(100) = 310, and Data5 = 10 is raised to 30.
                        If n > 300 Then
                            n = 300 + Math.Sqrt(n - 300)
                        End If
                        If n < 30 Then
                            n = 30
                        End If

                        If AreaMatrixNarrow(a.x, a.y) > 0 AndAlso AreaIsExtra(AreaMatrixNarrow(a.x, a.y)) = True Then

                            n += 75
                        End If

                        ' Final ground score: s = 100 with n = 310 gives 310 + 155 = 465, and with
                        ' n = 30 it gives 30 + 15 = 45. The n / 2 term therefore adds points even
                        ' for weak raw scores.
                        s = CInt(s * (n / 100.0#)) + CInt(n / 2.0#)


                        If s > 0 And MakeLog = True Then AddLog("After score modifcation norm= " & Str(s))
                        pts += s
                    End If
                End If
            End If
        Next i

        Return pts
    End Function

    ''' <summary>
    ''' Returns 0 to 50 points for holding an enemy hex in check. The score is the prognosed land
    ''' attack power over the current defence, capped at 1 and times 50: attack 30 against defence
    ''' 60 gives 25. It returns 0 if either power is zero.
    ''' </summary>
    Function GetScoreForContainment(ByVal ix As Integer, ByVal iy As Integer, ByVal makelog As Boolean) As Integer

        Dim nn As Integer

        Dim plant As Integer
        Dim pdef As Integer

        Dim pts As Integer = 0


        plant = GetPrognosedLandAttackPowerPointsOn(ix, iy, False, True, True)
        pdef = GetCurrentDefendingPowerPointsOn(ix, iy, False, True, False)
        nn = GetGroupHQ(OpGroup)

        If plant > 0 And pdef > 0 Then

            pts = (Math.Min(1, plant / pdef)) * 50
            If makelog Then AddLog("Containment on Hex <" & Str(ix) & "," & Str(iy) & ">, Att= " & Str(plant) & ", Def= " & Str(pdef) & ". Gave points for hypothetical attack = " & Str(pts))
        End If

        Return pts

    End Function

    ''' <summary>
    ''' Rates one ground attack on hex (ix, iy). It converts the attack-to-defence ratio into base
    ''' points t, tests t against a supply-scaled minimum, then applies multipliers for group ratio,
    ''' stacking, target contents, prior bombardment, target size and supply distress. Prognosis
    ''' chooses between predicted and real attacker stacks. The units in TempUnitList are flagged
    ''' TempAttacked, and the hex may be marked conquered in TempOwner.
    ''' </summary>
    Function GetScoreForAttack(ByVal ix As Integer, ByVal iy As Integer, ByVal Prognosis As Boolean, ByVal MakeLog As Boolean) As Integer


        Dim mAttack As Single
        Dim thatmuch As Integer

        Dim p As Integer
        Dim plant As Integer
        Dim pdef As Integer
        Dim ad As Coordinate
        Dim t As Integer
        Dim enemy As Integer
        Dim pdefonlypower As Integer
        Dim mdefbuilding As Single
        Dim temp As Integer
        Dim temp2 As Integer
        Dim temp3 As Integer
        Dim nn As Integer
        Dim r As Integer
        Dim minimumattack As Integer

        Dim pts As Integer = 0



        plant = 0
        enemy = 0
        If Prognosis = True Then
            plant = GetPrognosedLandAttackPowerPointsOn(ix, iy, True, False, False)
            ad = GetPrognosedLandAttackStackOn(ix, iy, True, False, False)
            ' enemy is filled by the same call as plant, so it keeps plant's value before the
            ' adjustments below. mdefbuilding therefore uses the unadjusted ratio.
            enemy = GetPrognosedLandAttackPowerPointsOn(ix, iy, True, False, False)
        ElseIf Prognosis = False Then
            plant = GetRealLandAttackPowerPointsOn(ix, iy, True)
            ad = GetRealLandAttackStackOn(ix, iy, True)
            enemy = GetRealLandAttackPowerPointsOn(ix, iy, True)
        End If
        pdef = GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, False, False)
        pdefonlypower = GetCurrentDefendingPowerPointsOn(ix, iy, Prognosis, True, False)
        temp3 = GetCurrentDefendingStackOn(ix, iy, Prognosis, False)
        'Attack
        If plant = 0 Then
            pts = 0
        Else
            ' Attacks into an "extra" narrow area get 1.5 times attack power.
            If AreaMatrixNarrow(ix, iy) > 0 AndAlso AreaIsExtra(AreaMatrixNarrow(ix, iy)) = True Then
                plant = plant * 1.5
            End If
            ' As attacker, a prior-damage percentage above 100 scales attack power up, so 150
            ' gives 1.5 times.
            If Attacker = True Then
                nn = GetCurrentDefendingPowerPointstempdampercent(ix, iy, True)
                If nn > 100 Then
                    plant = plant * (nn / 100.0#)
                End If
            End If
            ' An empty hex with no defence earns a flat 100. This branch skips the odds test, does
            ' not flag units as attacking and does not mark conquest.
            If pdef = 0 And game.Data.MapObj(0).HexObj(ix, iy).UnitCounter = -1 Then
                If MakeLog = True Then AddLog("Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(plant) & ", Defender =" & Str(pdef))

                If MakeLog = True Then AddLog("No Defenders. Attack gives 100 pts.")
                pts += 100
            Else

                ' ReDim Preserve resizes the array to GroupCounter and keeps existing ratios, so
                ' CorpsTopRatio(OpGroup) is in range while OpGroup does not exceed GroupCounter.
                ReDim Preserve CorpsTopRatio(GroupCounter)
                If Attacker = True Then
                    'Max cap on ratio
                    If CorpsTopRatio(OpGroup) > 1.0# Then
                        ' With a group ratio above 1, the defence used for odds becomes the larger
                        ' of the average of pdefonlypower and pdef, and pdef divided by the square
                        ' root of the ratio. pdef = 100, pdefonlypower = 60 and ratio 4 give
                        ' max(80, 50) = 80.
                        pdef = Math.Max((pdefonlypower + pdef) / 2, pdef / Math.Sqrt(CorpsTopRatio(OpGroup)))
                    End If
                End If

                ' Odds above 1.5 are compressed to 1.5 plus the square root of the excess and
                ' capped at 8, then times 20. A ratio of 3 gives 2.72, so t = 54. The cap is
                ' reached at a raw ratio of 43.75.
                mAttack = plant / pdef
                If mAttack > 1.5 Then
                    mAttack = 1.5 + CSng(Math.Sqrt(mAttack - 1.5))
                End If
                If mAttack > 8.0# Then
                    mAttack = 8.0#
                End If
                t = Int(mAttack * 20.0!)

                ' Odds above 2.5 are remapped to 1 plus the square root of the excess, so a ratio
                ' of 3 gives 1.71 and thatmuch = 34. Only thatmuch drives the conquest check near
                ' the end.
                mdefbuilding = (enemy / pdef)
                If mdefbuilding > 2.5 Then
                    mdefbuilding = 1.0# + Math.Sqrt(mdefbuilding - 2.5)
                End If
                If mdefbuilding > 8 Then
                    mdefbuilding = 8.0#
                End If

                thatmuch = Int(mdefbuilding * 20.0!)

                ' Every branch shown assigns ATTACK_MINIMUM_ACTUAL_ATTACK, so attack style does
                ' not change the threshold.
                minimumattack = ATTACK_MINIMUM_ACTUAL_ATTACK

                r = GetGroupHQ(OpGroup)
                If game.Data.UnitObj(r).AIAttackStyle = 1 Then
                    minimumattack = ATTACK_MINIMUM_ACTUAL_ATTACK
                End If
                If game.Data.UnitObj(r).AIAttackStyle = 3 Then
                    minimumattack = ATTACK_MINIMUM_ACTUAL_ATTACK
                End If

                ' The more of its units the enemy has moved, the more t is raised. Above 60% it is
                ' times 1.6, so t = 54 becomes 86 after rounding.
                If Attacker = True Then
                    'If enemy moves let up more with ratio
                    If GetPercentTempUnits() > 60 Then
                        t *= 1.6
                    ElseIf GetPercentTempUnits() > 40 Then
                        t *= 1.4
                    ElseIf GetPercentTempUnits() > STRATEGY_MOVEDIVIDER Then
                        t *= 1.2
                    End If
                End If

                If Attacker = True Then
                    'Max cap on ratio
                    If CorpsTopRatio(OpGroup) > 1.0# Then
                        ' A strong group ratio lowers the threshold by up to a factor of 3, since
                        ' the ratio is capped at 9 before the square root.
                        minimumattack = minimumattack / Math.Sqrt(Math.Min(9.0#, CorpsTopRatio(OpGroup)))
                    End If
                End If
                ' The threshold is scaled by AverageSupplyPercentage / 75 but never raised above
                ' minimumattack. At 30% supply it falls to 40% of the minimum; at 75% or more it
                ' stays unchanged.
                If t >= Math.Min(minimumattack, CInt(minimumattack * (AverageSupplyPercentage / (50 * 1.5)))) Then
                    ' Within each ratio band the two checks run in sequence. A t below the
                    ' constant is multiplied first, and if that lifts it to the constant or above,
                    ' the second multiplier applies too.
                    If Attacker = True Then
                        If CorpsTopRatio(OpGroup) > 10.0# Then
                            If t < ATTACK_MINIMUM_ACTUAL_ATTACK Then
                                t *= 3
                            End If
                            If t >= ATTACK_MINIMUM_ACTUAL_ATTACK Then
                                t *= 5
                            End If
                        ElseIf CorpsTopRatio(OpGroup) > 7.0# Then
                            If t < ATTACK_MINIMUM_ACTUAL_ATTACK Then
                                t *= 2
                            End If
                            If t >= ATTACK_MINIMUM_ACTUAL_ATTACK Then
                                t *= 4
                            End If
                        ElseIf CorpsTopRatio(OpGroup) > 5.0# Then
                            If t < ATTACK_MINIMUM_ACTUAL_ATTACK Then
                                t *= 2
                            End If
                            If t >= ATTACK_MINIMUM_ACTUAL_ATTACK Then
                                t *= 2
                            End If
                        ElseIf CorpsTopRatio(OpGroup) > 3.0# Then
                            If t < ATTACK_MINIMUM_ACTUAL_ATTACK Then
                                t *= 1.25
                            End If
                            If t >= ATTACK_MINIMUM_ACTUAL_ATTACK Then
                                t *= 2
                            End If
                        End If
                    End If

                    ' When ad.x exceeds ad.y and supply is above 50%, t keeps 20% plus 80% scaled
                    ' by ad.y / ad.x. t = 100 at a ratio of 0.5 gives 20 + 40 = 60.
                    If ad.x > ad.y AndAlso AverageSupplyPercentage > 50 Then
                        If MakeLog = True Then AddLog("Stacking mod " & Str(ad.y / ad.x))
                        t = CInt(0.2 * t) + CInt(0.8 * (t * (ad.y / ad.x)))
                    End If

                    ' Called only when logging is on.
                    If MakeLog Then GetPrognosedLandUnitOn(ix, iy)
                    If MakeLog = True Then AddLog("Attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(plant) & ", Defender =" & Str(pdef))

                    If MakeLog = True Then AddLog("Attack gives " & Str(t) & " pts.")


                    ' Multipliers apply once per matching unit and compound. Two artillery units
                    ' give about 1.56 times, with rounding after each step.
                    For p = 0 To game.Data.MapObj(0).HexObj(ix, iy).UnitCounter
                        r = game.Data.MapObj(0).HexObj(ix, iy).UnitList(p)
                        If game.Data.UnitObj(r).TempCategory = 2 Or game.Data.UnitObj(r).TempCategory = 4 Then 'Arty
                            t = t * 1.25
                            If MakeLog = True Then AddLog("Attack pts *1.25 cause artillery here")
                        End If
                        If game.Data.UnitObj(r).TempCategory = 3 Then 'Air
                            t = t * 2
                            If MakeLog = True Then AddLog("Attack pts *2 cause air here")
                        End If
                        If game.Data.UnitObj(r).IsHQ = True Then
                            t = t * 2
                            If MakeLog = True Then AddLog("Attack pts *2 cause HQ here")
                        End If
                    Next p

                    ' Same prior-damage bonus as above, now applied to points and read with the
                    ' Prognosis flag.
                    nn = GetCurrentDefendingPowerPointstempdampercent(ix, iy, Prognosis)
                    If nn > 100 Then
                        t = t * (nn / 100.0#)
                        If MakeLog = True Then AddLog("Attack gets bonus for supporting an artillery/air attack " & Str(nn) & "%")
                    End If

                    ' Target size compares the defender's power-only strength nn with 80, or
                    ' RuleVar(384) if positive. With the value 80, nn = 160 doubles t. Below 10 t
                    ' drops to 20% and below 20 to 50%, but never below minimumattack + 3 or + 1
                    ' respectively.
                    nn = GetRealDefendingPowerPointsOnOnlyPower(ix, iy)
                    temp2 = 80
                    If game.Data.RuleVar(384) > 0.0# Then
                        temp2 = game.Data.RuleVar(384)

                    End If

                    'Large Target Bonus
                    If nn > temp2 Then
                        t = t * (nn / temp2)
                        If MakeLog = True Then AddLog("Large Target Bonus. " & Str(100.0# * (nn / temp2) - 100.0#) & "% extra pts!")
                    ElseIf nn < temp2 / 8 Then
                        t = System.Math.Max(minimumattack + 3, t * 0.2)
                        If MakeLog = True Then AddLog("Super small bigunit/8 unit. -80% of pts. ")
                    ElseIf nn < temp2 / 4 Then
                        t = System.Math.Max(minimumattack + 1, t * 0.5)
                        If MakeLog = True Then AddLog("small bigunit/4 unit. -50% of pts. ")

                    End If
                    ' The nearer the hex is to a supplied hex, the larger the multiplier for low
                    ' average supply. The lowest band is below 10.
                    If DistanceFromSuppliedHex(ix, iy) <= 1 Then
                        If AverageSupplyPercentage < 10 Then
                            t = t * 8
                            If MakeLog Then AddLog("points multiplied due to out of supply situation *8")
                        ElseIf AverageSupplyPercentage < 30 Then
                            t = t * 4
                            If MakeLog Then AddLog("points multiplied due to out of supply situation *4")
                        ElseIf AverageSupplyPercentage < 50 Then
                            t = t * 2
                            If MakeLog Then AddLog("points multiplied due to out of supply situation *2")
                        End If
                    ElseIf DistanceFromSuppliedHex(ix, iy) <= 2 Then
                        If AverageSupplyPercentage < 10 Then
                            t = t * 4
                            If MakeLog Then AddLog("points multiplied due to out of supply situation *4")
                        ElseIf AverageSupplyPercentage < 30 Then
                            t = t * 2
                            If MakeLog Then AddLog("points multiplied due to out of supply situation *2")
                        End If
                    ElseIf DistanceFromSuppliedHex(ix, iy) <= 3 Then
                        If AverageSupplyPercentage < 10 Then
                            t = t * 2
                            If MakeLog Then AddLog("points multiplied due to out of supply situation *2")
                        End If
                    End If


                    If MakeLog = True Then AddLog("Attack after mods gives " & Str(t) & " pts.")
                    If t = 0 Then
                        If MakeLog = True Then AddLog("ATTACK CANCELLED. 0 PTS.")
                    End If
                    ' Units are flagged TempAttacked even when t ends up 0. GetScoreForEntrench
                    ' reads this flag.
                    For p = 0 To game.EditObj.TempUnitList.counter
                        game.Data.UnitObj(game.EditObj.TempUnitList.unr(p)).TempAttacked = True
                    Next
                    ' Under prognosis, an odds value thatmuch of at least 1.5 times minimumattack
                    ' marks the hex as owned by the side to move.
                    If Prognosis = True And thatmuch >= minimumattack * 1.5 Then
                        TempOwner(ix, iy) = GetGameDataTurn()
                        If MakeLog = True Then AddLog("****** attack leads to conquest of hex!")
                    End If

                Else
                    ' Below the threshold the attack scores nothing. The listing of committed
                    ' units is logged only if t was positive before being zeroed.
                    If t > 0 Then
                        If MakeLog = True Then AddLog("To little forces for attack on (" & Str(ix) & "," & Str(iy) & ") Attacker = " & Str(plant) & ", Defender =" & Str(pdef))

                        For p = 0 To game.EditObj.TempUnitList.counter
                            If MakeLog = True Then AddLog("-" & game.Data.UnitObj(game.EditObj.TempUnitList.unr(p)).Name)
                        Next
                    End If
                    t = 0
                End If

                pts += t
            End If
        End If

        Return pts
    End Function

    ''' <summary>
    ''' Returns the share of the listed units' power that stands in the HQ's defend area or attack
    ''' area, such as 150 of 200 giving 0.75. Each area and each unit position is taken from
    ''' AreaMatrixNarrow, falling back to AreaMatrixWide when that is 0. The result is 0 when there
    ''' is no defend area, when the given hex has no area, or when the total power is 0.
    ''' </summary>
    Function IsDefendingAndAttackingAtRightPlace(ByVal ophq As Integer, ByVal ix As Integer, ByVal iy As Integer, ByVal UL As UnitList) As Single

        Dim i As Integer
        Dim Expression As Integer
        Dim Expression2 As Integer
        Dim b As Integer

        Dim attackcenter As Integer
        Dim defendcenter As Integer
        Dim mypos As Integer

        Dim tempdef As Integer
        Dim tempatt As Integer
        Dim tot As Integer
        Dim j As Integer

        Dim pdef As Single

        If game.Data.UnitObj(ophq).AIAttack > -1 Then
            attackcenter = AreaMatrixNarrow(AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
            If attackcenter = 0 Then
                attackcenter = AreaMatrixWide(AreaCenter(game.Data.UnitObj(ophq).AIAttack).x, AreaCenter(game.Data.UnitObj(ophq).AIAttack).y)
            End If
        End If


        If game.Data.UnitObj(ophq).AIDefend > -1 Then
            defendcenter = AreaMatrixNarrow(AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
            If defendcenter = 0 Then
                defendcenter = AreaMatrixWide(AreaCenter(game.Data.UnitObj(ophq).AIDefend).x, AreaCenter(game.Data.UnitObj(ophq).AIDefend).y)
            End If
        End If

        mypos = AreaMatrixNarrow(ix, iy)
        If mypos = 0 Then
            mypos = AreaMatrixWide(ix, iy)
        End If

        If defendcenter > 0 And mypos > 0 Then
            For i = 0 To UL.counter
                Expression = 0
                Expression = AreaMatrixNarrow(game.Data.UnitObj(UL.unr(i)).X, game.Data.UnitObj(UL.unr(i)).Y)
                If Expression = 0 Then
                    Expression = AreaMatrixWide(game.Data.UnitObj(UL.unr(i)).X, game.Data.UnitObj(UL.unr(i)).Y)
                End If
                ' When the HQ has no attack area, attackcenter stays 0 and only units in the
                ' defend area count toward tempatt.
                If Expression <> defendcenter And (Expression <> attackcenter Or attackcenter = 0) Then
                    tot += GetUnitPower(UL.unr(i), True, -1, -1, -1, -1, False, 5.0F, False, False, False)
                Else
                    tot += GetUnitPower(UL.unr(i), True, -1, -1, -1, -1, False, 5.0F, False, False, False)
                    tempatt += GetUnitPower(UL.unr(i), True, -1, -1, -1, -1, False, 5.0F, False, False, False)

                End If

            Next i
        End If

        If tot > 0 Then
            pdef = tempatt / tot
        Else
            pdef = 0
        End If

        Return pdef

    End Function


End Class
