' Chooses one marker for each unit slot of the current operational group (the units in
' MoveMatrixUnit) so that GetMoveScore rates the whole plan as high as possible, and leaves the
' winning plan in BestMove. The method first caches unit power, derives bounding boxes and an
' average supply percentage, and returns early when historical units already hold matching
' targets. Otherwise it runs MaxMove iterations. Early iterations build plans from doctrines or
' random markers, and later ones copy or mutate plans from a score history kept in sorted order.
' Regimes with a ProdBonus of at least 100 then get a systematic pass that tries single-unit
' marker swaps and massed attacks on each target.
Partial Public Class NewAIClass

    Public Sub FindBestMove()

        Dim ArtChance, AirChance, Counter, CounterDoNotMove, CounterCenterTargetDoctrine, counterClostestTargetDoctrine, CounterDefendAreaDoctrine, RandMoveStart, MarkerNr As Integer
        Dim markerlist1 As SimpleList
        Dim MarkerCounter As Integer
        ' Logging is set True here and again before the search, so every AddLog2 call guarded by
        ' it is made. The block at the end writes the collected lines out.
        Dim Logging As Boolean = True
        ' Resets the secondary log counter for this call. The final block writes LogTxt2 to file
        ' only if this counter has risen above -1 by then.
        LogCounter2 = -1
        Dim BestMoveScore As Integer
        Dim TestMove As SimpleList
        Dim CurrentMoveScore, LastScoreDoNotMove, LastScoreCenterTargetDoctrine, LastScoreClostestTarget, LastScoreDefendDoctrine As Integer
        Dim DoctrineRnd, ShockAndAweRnd, SpareRnd1, SpareRnd2 As Single
        Dim HistoryNr, HistoricalNr, t As Integer
        Dim BiggestArmy As Boolean
        Dim x, y, q, MaxDistance, lvl, lvl2, scorevariance, MaxMove, Move, MyMoveAttackT0, MoveHistoricalFound, NeedMarker, ActivateSameType As Integer
        Dim TempMoveLogging As Boolean
        Dim RNDRes As System.Random
        Dim ComputeAllAIFromScratch As Boolean
        Dim MutationTreshHold, TopScore, DiceRoll As Single
        Dim BestMoveList As SimpleList
        Dim TempCounterAP, SupplyCounter, SupplyCounterNeed, DoctrineScope, Direction1, Direction2, DoctrineType, DoctrineChoice As Integer
        Dim NormalDefensiveCenterToMarker, NormalFallBackCenterToMarker, NormalCenterMarker, SupportUnit, SupportMarker As Integer
        Dim TempSimpleList As SimpleList
        Dim SafeToCoordinateX, SafeToCoordinateY, LastMoveUnitFound, UnitNr, TargetMarker, i2, MUnit As Integer
        Dim MaxScore As Single
        Dim Attack, Direction, MarkerX, MarkerY, MarkerID2, TempLoc, AttackCount, DoctrineTimeAPMoveCost As Integer
        Dim ChosenArray() As Boolean
        Dim ChosenArray2() As Boolean

        ' Goes through every unit index from 0 to UnitCounter, but only placed units (X above -1)
        ' with PreDef = -1 get values. Power and combat improvement are stored on each unit object
        ' before any plan is scored in this method.
        Dim maxunitnr As Integer = game.Data.UnitCounter
        For t = 0 To maxunitnr
            If game.Data.UnitObj(t).X > -1 And game.Data.UnitObj(t).PreDef = -1 Then
                game.Data.UnitObj(t).TempUnitPower = GetUnitPower(t, False, -1, -1, -1, -1, False, 5.0F, False, False, False)
                game.Data.UnitObj(t).TempCombatImprovePercent = game.HandyFunctionsObj.GetCombatImprovePercent(t)
                If OpGroup = 1 Then AddLog2(game.Data.UnitObj(t).Name & " TEMPUNITPOWER = " & Str(game.Data.UnitObj(t).TempUnitPower) & " , COMBATIMPRPERCENT=" & Str(game.Data.UnitObj(t).TempCombatImprovePercent))
            End If
        Next t

        ' AAM1 starts at the far map corner and AAM2 at -1, so after the scan they are the lowest
        ' and highest x and y of any cell with a FullAdvanceMatrix value above 0. If no cell
        ' qualifies, the box stays inverted, with AAM1 at the map size and AAM2 at -1.
        AAM1.x = game.Data.MapObj(0).MapWidth : AAM1.y = game.Data.MapObj(0).MapHeight
        AAM2.x = -1 : AAM2.y = -1
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If FullAdvanceMatrix(x, y) > 0 Then
                    If x < AAM1.x Then AAM1.x = x
                    If y < AAM1.y Then AAM1.y = y
                    If x > AAM2.x Then AAM2.x = x
                    If y > AAM2.y Then AAM2.y = y
                End If
            Next y
        Next x

        'lets create the bounderies for possible markers for the move
        CMS1.x = game.Data.MapObj(0).MapWidth : CMS1.y = game.Data.MapObj(0).MapHeight
        CMS2.x = -1 : CMS2.y = -1
        ' Each enemy and each moving unit widens the box by 10 on every side, clamped to
        ' the map. For a margin of 3, a unit at x = 2 covers 0 to 5.
        For t = 1 To EnemyMatrixCounter
            ' Enemy units are read from index 1 up to EnemyMatrixCounter. The Math.Max and
            ' Math.Min calls keep the widened corners inside 0 and the map width or height.
            q = EnemyMatrixUnit(t)
            x = game.Data.UnitObj(q).X : y = game.Data.UnitObj(q).Y
            If Math.Max(0, x - 10) < CMS1.x Then CMS1.x = Math.Max(0, x - 10)
            If Math.Max(0, y - 10) < CMS1.y Then CMS1.y = Math.Max(0, y - 10)
            If Math.Min(game.Data.MapObj(0).MapWidth, x + 10) > CMS2.x Then CMS2.x = Math.Min(game.Data.MapObj(0).MapWidth, x + 10)
            If Math.Min(game.Data.MapObj(0).MapHeight, y + 10) > CMS2.y Then CMS2.y = Math.Min(game.Data.MapObj(0).MapHeight, y + 10)
        Next t

        SupplyCounter = 0 : SupplyCounterNeed = 0
        ' This loop starts at index 0, while the planning loops below start at slot 1. It sums the
        ' supply delivered and the supply required over the moving units, and widens the CMS box
        ' the same way as for enemies.
        For t = 0 To MoveMatrixCounter
            q = MoveMatrixUnit(t)
            SupplyCounter = SupplyCounter + game.Data.UnitObj(q).SupplyIn
            SupplyCounterNeed = SupplyCounterNeed + game.Data.UnitObj(q).SupplyInReq
            x = game.Data.UnitObj(q).X : y = game.Data.UnitObj(q).Y
            If Math.Max(0, x - 10) < CMS1.x Then CMS1.x = Math.Max(0, x - 10)
            If Math.Max(0, y - 10) < CMS1.y Then CMS1.y = Math.Max(0, y - 10)
            If Math.Min(game.Data.MapObj(0).MapWidth, x + 10) > CMS2.x Then CMS2.x = Math.Min(game.Data.MapObj(0).MapWidth, x + 10)
            If Math.Min(game.Data.MapObj(0).MapHeight, y + 10) > CMS2.y Then CMS2.y = Math.Min(game.Data.MapObj(0).MapHeight, y + 10)
        Next t
        ' Adding 1 to the requirement keeps the division defined when no unit needs supply, and it
        ' slightly lowers the ratio. For example, 45 supply against a need of 89 gives 100 * 45 /
        ' 90 = 50. The value is not capped, so oversupplied groups get more than 100.
        SupplyCounterNeed = SupplyCounterNeed + 1
        AverageSupplyPercentage = CInt(100 * (SupplyCounter / SupplyCounterNeed))

        'Check historicals. If found, use their targets
        MoveHistoricalFound = 0
        ' Shortcut: a unit whose historical record already carries a target (TempTargetX above -1)
        ' is sent to the marker at that target, and the search below is skipped entirely.
        TestMove = New SimpleList
        For t = 0 To MoveMatrixCounter
            UnitNr = MoveMatrixUnit(t)
            If game.Data.UnitObj(UnitNr).Historical > -1 Then
                HistoricalNr = game.Data.UnitObj(UnitNr).Historical
                If game.Data.HistoricalUnitObj(HistoricalNr).TempTargetX > -1 Then
                    ' Picks the marker list by unit category: 1 uses normal markers, 2 and 5 use
                    ' artillery, 3 uses air, and 4 uses engineer markers when any exist, otherwise
                    ' normal ones. For any other category, markerlist1 keeps the list chosen for
                    ' the previous unit.
                    If game.Data.UnitObj(UnitNr).TempCategory = 1 Then markerlist1 = MarkerList
                    If game.Data.UnitObj(UnitNr).TempCategory = 2 Then markerlist1 = ArtMarkerList
                    If game.Data.UnitObj(UnitNr).TempCategory = 5 Then markerlist1 = ArtMarkerList
                    If game.Data.UnitObj(UnitNr).TempCategory = 3 Then markerlist1 = AirMarkerList
                    If game.Data.UnitObj(UnitNr).TempCategory = 4 Then
                        If EngineerMarkerList.Counter > -1 Then
                            markerlist1 = EngineerMarkerList
                        Else
                            markerlist1 = MarkerList
                        End If
                    End If

                    ' When the record also has an attack target (TempTargetAttackX above -1), the
                    ' marker must match both the position and the attack coordinates in Data3 and
                    ' Data4. Otherwise the position alone decides. Every matching marker adds an
                    ' entry, so one slot can end up with several.
                    For q = 0 To markerlist1.Counter
                        If game.Data.HistoricalUnitObj(HistoricalNr).TempTargetAttackX > -1 Then
                            If markerlist1.Data1(q) = game.Data.HistoricalUnitObj(HistoricalNr).TempTargetX And markerlist1.Data2(q) = game.Data.HistoricalUnitObj(HistoricalNr).TempTargetY And markerlist1.Data3(q) = game.Data.HistoricalUnitObj(HistoricalNr).TempTargetAttackX And markerlist1.Data4(q) = game.Data.HistoricalUnitObj(HistoricalNr).TempTargetAttackY Then
                                Counter += 1
                                ' Plan entries share one layout: Id, weight 1, Data1 = unit slot,
                                ' Data2 = marker index in that unit's list, Data3 and Data4 =
                                ' marker x and y, Data5 = 0. FindNr later finds an entry by its
                                ' slot in Data1.
                                TestMove.Add(Counter, 1, t, q, markerlist1.Data1(q), markerlist1.Data2(q), 0, False, False)
                                MoveMatrixUnitMarker(t) = q
                                MoveHistoricalFound = 1
                            End If
                        ElseIf markerlist1.Data1(q) = game.Data.HistoricalUnitObj(HistoricalNr).TempTargetX And markerlist1.Data2(q) = game.Data.HistoricalUnitObj(HistoricalNr).TempTargetY Then
                            Counter += 1
                            TestMove.Add(Counter, 1, t, q, markerlist1.Data1(q), markerlist1.Data2(q), 0, False, False)
                            MoveMatrixUnitMarker(t) = q
                            MoveHistoricalFound = 1
                        End If
                    Next q
                End If
            End If
        Next t
        ' A single historical match is enough to return this list as the plan, so units with no
        ' historical target get no entry at all. HistoryScoreList and BestMoveScore are not
        ' touched on this path.
        If MoveHistoricalFound = 1 Then
            BestMove = TestMove
            Exit Sub
        End If

        Logging = True
        GC.Collect()
        ' Seeding VB's Rnd with turn + round + map width makes every Rnd() draw in this call
        ' repeat for the same turn, round and map width.
        Randomize(game.Data.Turn + game.Data.Round + game.Data.MapObj(0).MapWidth)
        BestMoveScore = -9999
        Move = 0
        Meeting = False
        ' AIStance 1 sets Attacker, 2 clears it, and 3 sets Meeting. For any other stance,
        ' Attacker keeps the value it had before this call. Meeting was reset to False just above.
        If GetLargestArmy() = GetGameDataTurn() Then BiggestArmy = True Else BiggestArmy = False
        If game.Data.RegimeObj(GetGameDataTurn()).AIStance = 1 Then Attacker = True 'attack
        If game.Data.RegimeObj(GetGameDataTurn()).AIStance = 2 Then Attacker = False 'defend
        If game.Data.RegimeObj(GetGameDataTurn()).AIStance = 3 Then Meeting = True 'meeting

        ' The score history and best plan start empty for every call. HistoryMoveCounter indexes
        ' HistoryMove, where each stored plan goes.
        HistoryScoreList = New SimpleList : HistoryMoveCounter = 0 : BestMove = Nothing

        ' Without normal markers no plan is built, so BestMove stays Nothing for the caller.
        If MarkerList.Counter = -1 Then Exit Sub

        'find best move
        Counter = 0

        ' Example with a base of 400: a group larger than 15 with 60 units gets
        ' 400 * sqrt(4) = 800. Round 2 halves that. A single unit gets 400 / 4 = 100, or 25 for
        ' GroupType 5 and up. The result never drops below 10.
        MaxMove = DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE
        If MoveMatrixCounter > 15 Then
            MaxMove = CInt(MaxMove * (Math.Sqrt(MoveMatrixCounter / 15)))
        End If
        If MoveAndAttackRound > 1 Then MaxMove = CInt(MaxMove / MoveAndAttackRound)
        If MoveMatrixCounter <= 1 Then
            MaxMove = CInt(MaxMove / 4)
            If GroupType(OpGroup) >= 5 Then MaxMove = CInt(MaxMove / 4)
        ElseIf MoveMatrixCounter <= 2 Then
            MaxMove = CInt(MaxMove / 3)
        ElseIf MoveMatrixCounter <= 3 Then
            MaxMove = CInt(MaxMove / 2.5)
        ElseIf MoveMatrixCounter <= 4 Then
            MaxMove = CInt(MaxMove / 2)
        ElseIf MoveMatrixCounter <= 5 Then
            MaxMove = CInt(MaxMove / 1.5)
        End If

        ' With the floor of 10, only iteration 1 falls in the early doctrine or random phase (10 /
        ' 8 = 1.25), and iterations 8 to 10 force copying the top record.
        If MaxMove < 10 Then MaxMove = 10

        ' Each doctrine branch below fires while its LastScore value is at least Move, and then
        ' sets that value to Move. All units of that iteration therefore get the same doctrine,
        ' and it stops firing from the next iteration on. If the shock-and-awe roll stays off,
        ' iteration 1 is do-not-move, iteration 2 is center target, iteration 3 is closest target
        ' and iteration 4 is defend area.
        LastScoreDoNotMove = 99999 : LastScoreCenterTargetDoctrine = 9999
        LastScoreClostestTarget = 9999 : LastScoreDefendDoctrine = 9999
        ' Clears the per-slot marker records for slots 1 to 90. MoveMatrixUnitMarker follows the
        ' plan under construction, and TempMoveMatrixUnitMarker follows the best plan so far.
        For t = 1 To 90
            MoveMatrixUnitMarker(t) = -1
            TempMoveMatrixUnitMarker(t) = -1
        Next
        If Logging Then AddLog2("MAXMOVE = " & Str(MaxMove))
        TempMoveLogging = False

        Do While Move < MaxMove
            TestMove = New SimpleList
            Move = Move + 1
            If Logging Then
                AddLog2("")
                AddLog2("******** " & Move.ToString)
            End If
            If Move > RandMoveStart Then TempMoveLogging = False
            ' Updates the shared progress display on the first iteration and on every
            ' STRATEGY_MOVEDIVIDER-th iteration.
            If Move = 1 Or Move Mod STRATEGY_MOVEDIVIDER = 0 Then
                game.EditObj.AIProgressMax = MaxMove
                game.EditObj.AIProgressNow = Move
                game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt((Move / MaxMove) * 100))) & "% completed."
            End If

            ComputeAllAIFromScratch = False
            ' Only while at least 10 iterations remain, about 2% of iterations reopen the
            ' center-target doctrine and force an exploratory plan. Another roughly 2% reopen
            ' closest-target instead.
            If Move + 10 < MaxMove Then
                If Rnd() < 0.02 Then
                    LastScoreCenterTargetDoctrine = 9999
                    ComputeAllAIFromScratch = True
                ElseIf Rnd() < 0.02 Then
                    LastScoreClostestTarget = 9999
                    ComputeAllAIFromScratch = True
                End If
            End If

            ' Each iteration starts from no markers, so a slot that gets no entry this iteration
            ' keeps -1.
            For t = 1 To 90
                MoveMatrixUnitMarker(t) = -1
            Next

            BestMoveList = New SimpleList
            ' These draws are made once per iteration and shared by every unit slot. So the
            ' shock-and-awe decision, and the value passed to ReturnShockAndAweMarker, apply to
            ' the whole plan and not to single units.
            DoctrineRnd = Rnd()
            ShockAndAweRnd = Rnd()
            SpareRnd1 = Rnd()
            SpareRnd2 = Rnd()

            For t = 1 To MoveMatrixCounter
                UnitNr = MoveMatrixUnit(t)
                If UnitNr > -1 Then
                    If game.Data.UnitObj(UnitNr).TempCategory = 1 Then markerlist1 = MarkerList
                    If game.Data.UnitObj(UnitNr).TempCategory = 2 Then markerlist1 = ArtMarkerList
                    If game.Data.UnitObj(UnitNr).TempCategory = 5 Then markerlist1 = ArtMarkerList
                    If game.Data.UnitObj(UnitNr).TempCategory = 3 Then markerlist1 = AirMarkerList
                    If game.Data.UnitObj(UnitNr).TempCategory = 4 Then
                        If EngineerMarkerList.Counter > -1 Then
                            markerlist1 = EngineerMarkerList
                        Else
                            markerlist1 = MarkerList
                        End If
                    End If

                    ' Strategic units skip all doctrines. They aim at the center of their AIAttack
                    ' area when AIAttackStyle is 3, and otherwise at their AIDefend area. With no
                    ' area (-1), they get no entry.
                    If game.Data.UnitObj(UnitNr).TempStrategic Then
                        If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => Strategic Move")
                        If game.Data.UnitObj(UnitNr).AIAttackStyle = 3 Then
                            TempLoc = game.Data.UnitObj(UnitNr).AIAttack
                        Else
                            TempLoc = game.Data.UnitObj(UnitNr).AIDefend
                        End If

                        If TempLoc > -1 Then
                            SafeToCoordinateX = AreaCenter(TempLoc).x : SafeToCoordinateY = AreaCenter(TempLoc).y
                            MaxDistance = -1
                            ' If the target hex holds units of another regime, the unit is instead
                            ' sent to the marker in its list with the highest GetTscore value.
                            ' Ties keep the first such marker.
                            If game.Data.MapObj(0).HexObj(SafeToCoordinateX, SafeToCoordinateY).UnitCounter > -1 And Not GetRegime(game.Data.MapObj(0).HexObj(SafeToCoordinateX, SafeToCoordinateY).Regime) = GetGameDataTurn() Then
                                For q = 0 To markerlist1.Counter
                                    If GetTscore(markerlist1.Data1(q), markerlist1.Data2(q), -1, False, False) > MaxDistance Then
                                        SafeToCoordinateX = markerlist1.Data1(q)
                                        SafeToCoordinateY = markerlist1.Data2(q)
                                        MaxDistance = GetTscore(SafeToCoordinateX, SafeToCoordinateY, -1, False, False)
                                    End If
                                Next q
                            End If
                            MarkerNr = -1
                            For q = 0 To markerlist1.Counter
                                If markerlist1.Data1(q) = SafeToCoordinateX And markerlist1.Data2(q) = SafeToCoordinateY Then MarkerNr = q
                            Next q
                            'add a marker if none is found
                            If MarkerNr = -1 Then
                                ' The added marker gets an Id of 50000 + Counter, weight 2 and no
                                ' attack coordinates (-1). Because its Id is not below 9999, the
                                ' systematic pass below only samples it by chance. It takes the
                                ' last index of the list.
                                markerlist1.Add(50000 + Counter, 2, SafeToCoordinateX, SafeToCoordinateY, -1, -1, 0, True, False)
                                MarkerNr = markerlist1.Counter
                            End If
                            TestMove.Add(Counter, 1, t, MarkerNr, SafeToCoordinateX, SafeToCoordinateY, 0, False, True)
                            NeedMarker = 0
                            MoveMatrixUnitMarker(t) = MarkerNr
                        End If
                    ElseIf Not markerlist1 Is Nothing Then
                        ' The doctrine and random phase runs during the first eighth of the
                        ' iterations, for example Move 1 to 50 when MaxMove is 400, or whenever
                        ' this iteration was forced to start from scratch above. Later iterations
                        ' evolve plans from the history.
                        If ComputeAllAIFromScratch Or Move <= MaxMove / 8 Then
                            If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => Random OR Doctrines")
                            Counter += 1
                            NeedMarker = 1
                            TempCounterAP = 0

                            ' And binds tighter than Or, so this reads as (Attacker and roll <
                            ' 0.1) or (not Attacker and roll < 0.05). Attackers thus take this
                            ' doctrine in about 10% of these iterations and defenders in 5%.
                            ' Non-HQ units take shock and awe, and HQs stay at the marker on their
                            ' own hex.
                            If (Attacker And DoctrineRnd < 0.1 Or Not Attacker And DoctrineRnd < 0.05) And Not game.Data.UnitObj(UnitNr).IsHQ Then
                                If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => ShockAwe Doctrine")
                                MarkerNr = ReturnShockAndAweMarker(markerlist1, ShockAndAweRnd, t, UnitNr)
                                If MarkerNr > -1 Then
                                    MarkerX = markerlist1.Data1(MarkerNr)
                                    MarkerY = markerlist1.Data2(MarkerNr)
                                    TestMove.Add(Counter, 1, t, MarkerNr, MarkerX, MarkerY, 0, False, True)
                                    NeedMarker = 0
                                    MoveMatrixUnitMarker(t) = MarkerNr
                                End If
                            ElseIf (Attacker And DoctrineRnd < 0.1 Or Not Attacker And DoctrineRnd < 0.05) And game.Data.UnitObj(UnitNr).IsHQ Then
                                If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => HQ in focus Doctrine")
                                MarkerNr = GetSameCoordinateMarker(UnitNr, markerlist1)
                                If MarkerNr > -1 Then
                                    MarkerX = markerlist1.Data1(MarkerNr)
                                    MarkerY = markerlist1.Data2(MarkerNr)
                                    TestMove.Add(Counter, 1, t, MarkerNr, MarkerX, MarkerY, 0, False, True)
                                    NeedMarker = 0
                                    MoveMatrixUnitMarker(t) = MarkerNr
                                End If
                            ElseIf LastScoreDoNotMove >= Move Then
                                CounterDoNotMove = CounterDoNotMove + 1
                                If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => Do not move doctrine")
                                MarkerNr = GetSameCoordinateMarker(UnitNr, markerlist1)
                                LastScoreDoNotMove = Move
                                If MarkerNr > -1 Then
                                    MarkerX = markerlist1.Data1(MarkerNr)
                                    MarkerY = markerlist1.Data2(MarkerNr)
                                    TestMove.Add(Counter, 1, t, MarkerNr, MarkerX, MarkerY, 0, False, True)
                                    NeedMarker = 0
                                    MoveMatrixUnitMarker(t) = MarkerNr
                                End If
                            ElseIf LastScoreCenterTargetDoctrine >= Move And (game.Data.UnitObj(UnitNr).AIAttack > -1 Or game.Data.UnitObj(UnitNr).AIDefend > -1) And Not game.Data.UnitObj(UnitNr).IsHQ Then
                                CounterCenterTargetDoctrine = CounterCenterTargetDoctrine + 1
                                If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => Center Target Doctrine")
                                If game.Data.UnitObj(UnitNr).AIAttack > -1 Then
                                    MarkerNr = GetMarkerForCoordinate(UnitNr, AreaCenter(game.Data.UnitObj(UnitNr).AIAttack).x, AreaCenter(game.Data.UnitObj(UnitNr).AIAttack).y)
                                Else
                                    MarkerNr = GetMarkerForCoordinate(UnitNr, AreaCenter(game.Data.UnitObj(UnitNr).AIDefend).x, AreaCenter(game.Data.UnitObj(UnitNr).AIDefend).y)
                                End If
                                LastScoreCenterTargetDoctrine = Move
                                If MarkerNr > -1 Then
                                    MarkerX = markerlist1.Data1(MarkerNr)
                                    MarkerY = markerlist1.Data2(MarkerNr)
                                    TestMove.Add(Counter, 1, t, MarkerNr, MarkerX, MarkerY, 0, False, True)
                                    NeedMarker = 0
                                    MoveMatrixUnitMarker(t) = MarkerNr
                                End If
                            ElseIf LastScoreCenterTargetDoctrine >= Move And (game.Data.UnitObj(UnitNr).AIAttack > -1 Or game.Data.UnitObj(UnitNr).AIDefend > -1) And game.Data.UnitObj(UnitNr).IsHQ Then
                                If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => Central Target Doctrine (HQ behind)")
                                If game.Data.UnitObj(UnitNr).AIFallback > -1 Then
                                    MarkerNr = GetMarkerForCoordinate(UnitNr, AreaCenter(game.Data.UnitObj(UnitNr).AIFallback).x, AreaCenter(game.Data.UnitObj(UnitNr).AIFallback).y)
                                ElseIf game.Data.UnitObj(UnitNr).AIDefend > -1 Then
                                    MarkerNr = GetMarkerForCoordinate(UnitNr, AreaCenter(game.Data.UnitObj(UnitNr).AIDefend).x, AreaCenter(game.Data.UnitObj(UnitNr).AIDefend).y)
                                End If
                                LastScoreCenterTargetDoctrine = Move
                                If MarkerNr > -1 Then
                                    MarkerX = markerlist1.Data1(MarkerNr)
                                    MarkerY = markerlist1.Data2(MarkerNr)
                                    TestMove.Add(Counter, 1, t, MarkerNr, MarkerX, MarkerY, 0, False, True)
                                    NeedMarker = 0
                                    MoveMatrixUnitMarker(t) = MarkerNr
                                End If
                            ElseIf LastScoreClostestTarget >= Move And (game.Data.UnitObj(UnitNr).AIAttack > -1 Or game.Data.UnitObj(UnitNr).AIDefend > -1) And Not game.Data.UnitObj(UnitNr).IsHQ Then
                                If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => Closest Target")
                                counterClostestTargetDoctrine = counterClostestTargetDoctrine + 1
                                MarkerNr = GetMarkerForClosestEnemy(UnitNr, AverageSupplyPercentage)
                                LastScoreClostestTarget = Move
                                If MarkerNr > -1 Then
                                    MarkerX = markerlist1.Data1(MarkerNr)
                                    MarkerY = markerlist1.Data2(MarkerNr)
                                    TestMove.Add(Counter, 1, t, MarkerNr, MarkerX, MarkerY, 0, False, True)
                                    NeedMarker = 0
                                    MoveMatrixUnitMarker(t) = MarkerNr
                                End If
                            ElseIf LastScoreClostestTarget >= Move And (game.Data.UnitObj(UnitNr).AIAttack > -1 Or game.Data.UnitObj(UnitNr).AIDefend > -1) And game.Data.UnitObj(UnitNr).IsHQ Then
                                If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => Closest Target (HQ)")
                                Direction = CInt(Int(Rnd() * (markerlist1.Counter + 1)))
                                MarkerX = markerlist1.Data1(Direction)
                                MarkerY = markerlist1.Data2(Direction)
                                TestMove.Add(Counter, 1, t, Direction, MarkerX, MarkerY, 0, False, True)
                                NeedMarker = 0
                                MoveMatrixUnitMarker(t) = Direction
                            ElseIf LastScoreDefendDoctrine >= Move And game.Data.UnitObj(UnitNr).AIDefend > -1 Then
                                If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => To Defend Area!")
                                CounterDefendAreaDoctrine = CounterDefendAreaDoctrine + 1
                                MarkerNr = GetMarkerForCoordinate(UnitNr, AreaCenter(game.Data.UnitObj(UnitNr).AIDefend).x, AreaCenter(game.Data.UnitObj(UnitNr).AIDefend).y)
                                LastScoreDefendDoctrine = Move
                                If MarkerNr > -1 Then
                                    MarkerX = markerlist1.Data1(MarkerNr)
                                    MarkerY = markerlist1.Data2(MarkerNr)
                                    TestMove.Add(Counter, 1, t, MarkerNr, MarkerX, MarkerY, 0, False, True)
                                    NeedMarker = 0
                                    MoveMatrixUnitMarker(t) = MarkerNr
                                End If
                            End If

                            ' This is the random fallback when no doctrine gave a marker. It makes
                            ' up to 100 random picks and accepts the first marker that is
                            ' reachable (MoveMatrix below 9999) or lies on the unit's own hex. If
                            ' all 100 picks fail, the slot gets no entry in this plan.
                            Do While NeedMarker = 1 And TempCounterAP < 100
                                TempCounterAP += 1
                                Direction = CInt(Int(Rnd() * (markerlist1.Counter + 1)))
                                If MoveMatrix(t, markerlist1.Data1(Direction), markerlist1.Data2(Direction)) < 9999 Or game.Data.UnitObj(UnitNr).X = markerlist1.Data1(Direction) And game.Data.UnitObj(UnitNr).Y = markerlist1.Data2(Direction) Then
                                    If Rnd() < 0.25 And game.Data.UnitObj(UnitNr).TempCategory = 1 Then
                                        If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => RANDOM : MUTATED MARKER")
                                        ' Int(Rnd() * 4 - 2) gives an offset from -2 to 1 on each
                                        ' axis. A shifted point off the map or unreachable falls
                                        ' back to the marker's own coordinates, while the entry
                                        ' still records the original marker index.
                                        MarkerX = CInt(markerlist1.Data1(Direction) + Int(Rnd() * 4 - 2))
                                        MarkerY = CInt(markerlist1.Data2(Direction) + Int(Rnd() * 4 - 2))
                                        If MarkerX < 0 Or MarkerY < 0 Or MarkerX > game.Data.MapObj(0).MapWidth Or MarkerY > game.Data.MapObj(0).MapHeight Then
                                            MarkerX = markerlist1.Data1(Direction)
                                            MarkerY = markerlist1.Data2(Direction)
                                        End If
                                        If MoveMatrix(t, MarkerX, MarkerY) >= 9999 Then
                                            MarkerX = markerlist1.Data1(Direction)
                                            MarkerY = markerlist1.Data2(Direction)
                                        End If
                                    ElseIf Rnd() < 0.25 And Not game.Data.UnitObj(UnitNr).TempCategory = 3 And CorpsStance(OpGroup) = 1 Then
                                        If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => RANDOM AIR : Own Coordinate")
                                        MarkerNr = GetSameCoordinateMarker(UnitNr, markerlist1)
                                        If MarkerNr > -1 Then Direction = MarkerNr
                                        MarkerX = markerlist1.Data1(Direction)
                                        MarkerY = markerlist1.Data2(Direction)
                                    ElseIf Rnd() < 0.25 And game.Data.UnitObj(UnitNr).IsHQ Then
                                        MarkerNr = GetSameCoordinateMarker(UnitNr, markerlist1)
                                        If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => RANDOM HQ : Different Coordinate")
                                        If MarkerNr > -1 Then Direction = MarkerNr
                                        MarkerX = markerlist1.Data1(Direction)
                                        MarkerY = markerlist1.Data2(Direction)
                                    Else
                                        If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => RANDOM : RANDOM MARKER")
                                        MarkerX = markerlist1.Data1(Direction)
                                        MarkerY = markerlist1.Data2(Direction)
                                    End If
                                    Counter += 1
                                    TestMove.Add(Counter, 1, t, Direction, MarkerX, MarkerY, 0, False, True)
                                    NeedMarker = 0
                                    MoveMatrixUnitMarker(t) = Direction
                                End If
                            Loop
                        Else
                            ' Seeding from Move and Round makes the mode chosen for a given
                            ' iteration repeat across calls in the same round.
                            RNDRes = New System.Random(Move + (game.Data.Round * 4002))
                            MutationTreshHold = CSng(RNDRes.Next(0, 100000) / 100000)
                            ' Taking the fourth root pushes the threshold toward 1. For example, a
                            ' draw of 0.0625 gives 0.5, so only 6.25% of draws end up below 0.5.
                            MutationTreshHold = CSng(Math.Sqrt(Math.Sqrt(MutationTreshHold)))

                            MyMoveAttackT0 = 0
                            ' The last three iterations (Move of at least MaxMove - 2) and 69 of
                            ' the 100 Next values (31 to 99) force a threshold of 1, which selects
                            ' the top-scoring record. Setting MyMoveAttackT0 to 1 also shuts off
                            ' the copy-from-other and doctrine branches, leaving copying or the
                            ' mutate branch.
                            If Move >= MaxMove - 2 Then
                                MutationTreshHold = 1
                                MyMoveAttackT0 = 1
                                If Logging Then AddLog2("MODE: Mutate top record. Special for HQ positioning")
                            ElseIf RNDRes.Next(0, 100) > 30 Then
                                MutationTreshHold = 1
                                MyMoveAttackT0 = 1
                                If Logging Then AddLog2("MODE: Mutate top record")
                            ElseIf RNDRes.Next(0, 100) < 50 Then
                                If Rnd() > 0.5 Then MutationTreshHold = 1
                                If Logging Then AddLog2("MODE: Mix old record with top record OR Doctrine")
                            Else
                                If Rnd() > 0.5 Then MutationTreshHold = CSng(Math.Sqrt(Math.Sqrt(Rnd())))
                                If Logging Then AddLog2("MODE: Mix old record with other old record OR Doctrine")
                            End If

                            ' DiceRoll is the chance that this slot does not simply copy its own
                            ' entry from the chosen record. It shrinks as the group grows. With 9
                            ' slots, the three cases give min(0.3, 0.2) = 0.2, min(0.45, 0.4) =
                            ' 0.4 and min(0.6, 0.8) = 0.6.
                            If Rnd() < 0.33 Then
                                DiceRoll = CSng(Math.Min(0.3, CSng(2 / (1 + MoveMatrixCounter))))
                            ElseIf Rnd() < 0.5 Then
                                DiceRoll = CSng(Math.Min(0.45, CSng(4 / (1 + MoveMatrixCounter))))
                            Else
                                DiceRoll = CSng(Math.Min(0.6, CSng(8 / (1 + MoveMatrixCounter))))
                            End If

                            'use a package from history, possibly mutated
                            For q = HistoryScoreList.Counter To 0 Step -1
                                ' The spread is the score of the last record minus that of the
                                ' first, relying on the order Sort leaves in HistoryScoreList.
                                ' TopScore rescales each record to a value from 0 to 1. When every
                                ' score is equal, the spread is 0, TopScore is 0, and the last
                                ' record is taken.
                                scorevariance = HistoryScoreList.Weight(HistoryScoreList.Counter) - HistoryScoreList.Weight(0)
                                If scorevariance = 0 Then
                                    TopScore = 0
                                Else
                                    TopScore = CSng((HistoryScoreList.Weight(q) - HistoryScoreList.Weight(0)) / scorevariance)
                                End If

                                ' The scan runs from the top score downward and takes the first
                                ' record whose scaled score does not exceed the threshold. With
                                ' scores 100, 200 and 300 and a threshold of 0.6, record 2 scales
                                ' to 1.0 and is skipped, and record 1 scales to 0.5 and is used.
                                ' An empty history takes nothing, and the slot gets no entry.
                                If TopScore <= MutationTreshHold Then
                                    HistoryNr = HistoryScoreList.Id(q)
                                    Counter += 1
                                    ' In the last two iterations each slot copies its entry from
                                    ' the best record. HQs are moved instead to
                                    ' GetNormalDefensiveCenterMarker here and to
                                    ' GetNormalFallbackCenterMarker in the next iteration, so only
                                    ' HQ placement varies. The copied entry is used when the HQ
                                    ' lookup returns -1.
                                    If Move = MaxMove - 2 Then
                                        If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => COPY MARKER FROM SELF + GIVE DEFENSIVE LOC TO HQ")
                                        LastMoveUnitFound = HistoryMove(HistoryNr).FindNr(-1, t, -1, -1, -1, -1)
                                        If LastMoveUnitFound > -1 Then
                                            UnitNr = MoveMatrixUnit(HistoryMove(HistoryNr).Data1(LastMoveUnitFound))
                                            MarkerNr = -1
                                            If game.Data.UnitObj(UnitNr).IsHQ Then
                                                MarkerNr = GetNormalDefensiveCenterMarker(UnitNr, HistoryMove(HistoryNr).Data1(LastMoveUnitFound))
                                                If MarkerNr > -1 Then
                                                    TestMove.Add(Counter, 1, t, MarkerNr, MarkerList.Data1(MarkerNr), MarkerList.Data2(MarkerNr), 0, False, True)
                                                    MoveMatrixUnitMarker(t) = MarkerNr
                                                End If
                                            End If
                                            If MarkerNr = -1 Then
                                                TestMove.Add(Counter, 1, t, HistoryMove(HistoryNr).Data2(LastMoveUnitFound), HistoryMove(HistoryNr).Data3(LastMoveUnitFound), HistoryMove(HistoryNr).Data4(LastMoveUnitFound), HistoryMove(HistoryNr).Data5(LastMoveUnitFound), False, True)
                                                MoveMatrixUnitMarker(t) = HistoryMove(HistoryNr).Data2(LastMoveUnitFound)
                                            End If
                                        End If
                                    ElseIf Move = MaxMove - 1 Then
                                        If Logging Then AddLog(game.Data.UnitObj(UnitNr).Name & " => COPY MARKER FROM SELF + GIVE FALLBACK LOC TO HQ")
                                        LastMoveUnitFound = HistoryMove(HistoryNr).FindNr(-1, t, -1, -1, -1, -1)
                                        If LastMoveUnitFound > -1 Then
                                            UnitNr = MoveMatrixUnit(HistoryMove(HistoryNr).Data1(LastMoveUnitFound))
                                            MarkerNr = -1
                                            If game.Data.UnitObj(UnitNr).IsHQ Then
                                                MarkerNr = GetNormalFallbackCenterMarker(UnitNr, HistoryMove(HistoryNr).Data1(LastMoveUnitFound))
                                                If MarkerNr > -1 Then
                                                    TestMove.Add(Counter, 1, t, MarkerNr, MarkerList.Data1(MarkerNr), MarkerList.Data2(MarkerNr), 0, False, True)
                                                    MoveMatrixUnitMarker(t) = MarkerNr
                                                End If
                                            End If
                                            If MarkerNr = -1 Then
                                                TestMove.Add(Counter, 1, t, HistoryMove(HistoryNr).Data2(LastMoveUnitFound), HistoryMove(HistoryNr).Data3(LastMoveUnitFound), HistoryMove(HistoryNr).Data4(LastMoveUnitFound), HistoryMove(HistoryNr).Data5(LastMoveUnitFound), False, True)
                                                MoveMatrixUnitMarker(t) = HistoryMove(HistoryNr).Data2(LastMoveUnitFound)
                                            End If
                                        End If
                                    ElseIf Rnd() > DiceRoll Then
                                        If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => COPY MARKER FROM SELF")
                                        LastMoveUnitFound = HistoryMove(HistoryNr).FindNr(-1, t, -1, -1, -1, -1)
                                        If LastMoveUnitFound > -1 Then
                                            TestMove.Add(Counter, 1, t, HistoryMove(HistoryNr).Data2(LastMoveUnitFound), HistoryMove(HistoryNr).Data3(LastMoveUnitFound), HistoryMove(HistoryNr).Data4(LastMoveUnitFound), HistoryMove(HistoryNr).Data5(LastMoveUnitFound), False, True)
                                            MoveMatrixUnitMarker(t) = HistoryMove(HistoryNr).Data2(LastMoveUnitFound)
                                        End If
                                    ElseIf Rnd() < 0.25 And MyMoveAttackT0 = 0 Then
                                        If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => COPY MARKER FROM OTHER STRAT.")
                                        LastMoveUnitFound = HistoryMove(HistoryNr).FindNr(-1, t, -1, -1, -1, -1)
                                        If LastMoveUnitFound > -1 Then
                                            Counter += 1
                                            q = HistoryMove(HistoryNr).Data2(LastMoveUnitFound)
                                            MarkerX = HistoryMove(HistoryNr).Data3(LastMoveUnitFound)
                                            MarkerY = HistoryMove(HistoryNr).Data4(LastMoveUnitFound)
                                            TestMove.Add(Counter, 1, t, q, MarkerX, MarkerY, 0, False, True)
                                            MoveMatrixUnitMarker(t) = q
                                        Else
                                            q = CInt(Int(Rnd() * (markerlist1.Counter + 1)))
                                            MarkerX = markerlist1.Data1(q) : MarkerY = markerlist1.Data2(q)
                                            Counter += 1
                                            TestMove.Add(Counter, 1, t, q, MarkerX, MarkerY, 0, False, True)
                                            NeedMarker = 0
                                            MoveMatrixUnitMarker(t) = q
                                            LastMoveUnitFound = -1
                                        End If
                                    ElseIf MyMoveAttackT0 = 0 Then
                                        ' Scope below 50 applies the doctrine
                                        ' to this unit only; otherwise every unit from 1 to
                                        ' MoveMatrixCounter is considered.
                                        DoctrineChoice = CInt(Rnd() * 100)
                                        DoctrineScope = CInt(Rnd() * 100)
                                        If DoctrineScope < 50 Then
                                            Direction1 = t : Direction2 = t : DoctrineType = 0
                                            If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => DOCTRINE. JUST THIS UNIT.")
                                        Else
                                            Direction1 = 1 : Direction2 = MoveMatrixCounter : DoctrineType = 1
                                            If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => DOCTRINE. FULL HISTORICAL.")
                                        End If

                                        For lvl = Direction1 To Direction2
                                            ActivateSameType = 0
                                            ' With RuleVar 356 at 0, a slot joins the doctrine
                                            ' only if it shares the current unit's historical
                                            ' group (not -1) and category. In single-unit scope,
                                            ' matching the category is enough. Otherwise each
                                            ' same-category slot joins with probability 1 - 2 /
                                            ' MoveMatrixCounter, for example 75% with 8 slots, and
                                            ' slot t always joins.
                                            If game.Data.RuleVar(356) = 0 Then
                                                If (game.Data.UnitObj(MoveMatrixUnit(t)).Historical = game.Data.UnitObj(MoveMatrixUnit(lvl)).Historical And game.Data.UnitObj(MoveMatrixUnit(lvl)).Historical > -1 Or DoctrineType = 0) AndAlso game.Data.UnitObj(MoveMatrixUnit(t)).TempCategory = game.Data.UnitObj(MoveMatrixUnit(lvl)).TempCategory Then ActivateSameType = 1
                                            ElseIf (t = lvl Or Rnd() > 2 / MoveMatrixCounter) AndAlso game.Data.UnitObj(MoveMatrixUnit(t)).TempCategory = game.Data.UnitObj(MoveMatrixUnit(lvl)).TempCategory Then
                                                ActivateSameType = 1
                                            End If

                                            If ActivateSameType = 1 Then
                                                MarkerID2 = -1
                                                ' CInt(Rnd() * 100) gives 0 to 100. Below 25 is
                                                ' shock and awe, then stay put up to
                                                ' 50, then the attack center up
                                                ' to 75, then the closest enemy.
                                                If DoctrineChoice < 25 Then
                                                    MarkerID2 = ReturnShockAndAweMarker(markerlist1, ShockAndAweRnd, t, UnitNr)
                                                    If Logging Then AddLog2(game.Data.UnitObj(MoveMatrixUnit(lvl)).Name & " => SHOCK&AWE")
                                                ElseIf DoctrineChoice < 50 Then
                                                    MarkerID2 = GetSameCoordinateMarker(MoveMatrixUnit(lvl), markerlist1)
                                                    If Logging Then AddLog2(game.Data.UnitObj(MoveMatrixUnit(lvl)).Name & " => STAY PUT")
                                                ElseIf DoctrineChoice < 75 Then
                                                    If game.Data.UnitObj(UnitNr).AIAttack > -1 Then
                                                        If Logging Then AddLog2(game.Data.UnitObj(MoveMatrixUnit(lvl)).Name & " => ATTACK CENTER")
                                                        MarkerID2 = GetMarkerForCoordinate(MoveMatrixUnit(lvl), AreaCenter(game.Data.UnitObj(UnitNr).AIAttack).x, AreaCenter(game.Data.UnitObj(UnitNr).AIAttack).y)
                                                    Else
                                                        If Logging Then AddLog2(game.Data.UnitObj(MoveMatrixUnit(lvl)).Name & " => Random MArker")
                                                        MarkerID2 = CInt(Int(Rnd() * (markerlist1.Counter + 1)))
                                                    End If
                                                Else
                                                    If Logging Then AddLog2(game.Data.UnitObj(MoveMatrixUnit(lvl)).Name & " => CLOSEST ENEMY")
                                                    If Rnd() > 0.5 Then
                                                        MarkerID2 = GetMarkerForClosestEnemy(MoveMatrixUnit(lvl), AverageSupplyPercentage)
                                                    Else
                                                        MarkerID2 = GetMarkerForClosestEnemy(UnitNr, AverageSupplyPercentage)
                                                    End If
                                                End If
                                                ' The doctrine marker is computed once per joining
                                                ' slot, but the shock-and-awe and attack-center
                                                ' cases use the current unit t and its AIAttack
                                                ' area. A marker is only assigned if it is reachable
                                                ' for the joining slot or lies on that slot's own
                                                ' hex.
                                                If MarkerID2 > -1 AndAlso (MoveMatrix(lvl, markerlist1.Data1(MarkerID2), markerlist1.Data2(MarkerID2)) < 9999 Or game.Data.UnitObj(MoveMatrixUnit(lvl)).X = markerlist1.Data1(MarkerID2) And game.Data.UnitObj(MoveMatrixUnit(lvl)).Y = markerlist1.Data2(MarkerID2)) Then
                                                    MarkerX = markerlist1.Data1(MarkerID2) : MarkerY = markerlist1.Data2(MarkerID2)
                                                    Counter += 1
                                                    TestMove.Add(Counter, 1, lvl, MarkerID2, MarkerX, MarkerY, 0, False, True)
                                                    MoveMatrixUnitMarker(lvl) = MarkerID2
                                                End If
                                            End If
                                        Next lvl
                                    Else
                                        'The mutate factor
                                        DoctrineType = CInt(Int(Rnd() * 7))
                                        ' And binds tighter than Or, so the raw roll from 0 to 6
                                        ' maps like this. 0 becomes random. 3 becomes random under
                                        ' stance 1 and attack sides under stance 3. 2 becomes
                                        ' attack sides under stance 3 and defend or fallback
                                        ' otherwise. 4 is defend or fallback. 5 and 6 are
                                        ' bottleneck. 1 is attack sides. Raw 3 under any stance
                                        ' other than 1 or 3 keeps the value 3 and acts as
                                        ' bottleneck.
                                        If DoctrineType = 0 Or DoctrineType = 3 And CorpsStance(OpGroup) = 1 Then
                                            If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => NOT COPY : TAKE RANDOM MARKER")
                                        ElseIf DoctrineType = 1 Or (DoctrineType = 2 Or DoctrineType = 3) And CorpsStance(OpGroup) = 3 Then
                                            DoctrineType = 1
                                            If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => NOT COPY : RANDOM SIDES OF ATTACK ON SAME ATTACK MARKER (div only)")
                                        ElseIf DoctrineType = 4 Or DoctrineType = 2 And CorpsStance(OpGroup) = 1 Then
                                            DoctrineType = 2
                                            If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => NOT COPY : MOVE ON DEFEND / FALLBACK / SELF")
                                        ElseIf DoctrineType = 5 Or DoctrineType = 6 Then
                                            DoctrineType = 3
                                            If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & " => NOT COPY : RANDOM BOTTLENECK")
                                        End If

                                        TempSimpleList = New SimpleList
                                        ' Random-marker and defend mutations affect only this slot
                                        ' half the time. The attack-sides type is reset below to
                                        ' cover the whole group from index 0.
                                        If Rnd() > 0.5 And (DoctrineType = 0 Or DoctrineType = 2) Then
                                            Direction1 = t : Direction2 = t
                                        Else
                                            Direction1 = 0 : Direction2 = MoveMatrixCounter
                                        End If

                                        If DoctrineType = 0 Then
                                        ElseIf DoctrineType = 1 Then
                                            TempSimpleList = GetRandomAttackMarkers(t, markerlist1, AverageSupplyPercentage)
                                            Direction1 = 0 : Direction2 = MoveMatrixCounter
                                            ArtChance = CInt(Rnd() * 100)
                                            AirChance = CInt(Rnd() * 100)
                                            If TempSimpleList.Counter < 0 Then
                                                If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & "!*could not find randomattackmarkers*")
                                                DoctrineType = 0
                                            End If
                                        ElseIf DoctrineType = 2 Then
                                        ElseIf DoctrineType = 3 Then
                                            TempSimpleList = GetRandomBottleneckMarkers(t, markerlist1)
                                            If TempSimpleList.Counter < 0 Then
                                                If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & "!*could not find random bottlenecks*")
                                                DoctrineType = 0
                                            End If
                                        End If

                                        q = -1
                                        For lvl = Direction1 To Direction2
                                            ActivateSameType = 0
                                            ' Only slots that share the current unit's historical
                                            ' group (not -1) and category take part, including
                                            ' slot t itself. A unit with no historical group
                                            ' therefore gets no entry from this branch.
                                            If game.Data.UnitObj(MoveMatrixUnit(t)).Historical = game.Data.UnitObj(MoveMatrixUnit(lvl)).Historical And game.Data.UnitObj(MoveMatrixUnit(lvl)).Historical > -1 AndAlso game.Data.UnitObj(MoveMatrixUnit(t)).TempCategory = game.Data.UnitObj(MoveMatrixUnit(lvl)).TempCategory Then ActivateSameType += 1
                                            If ActivateSameType > 0 Then
                                                If DoctrineType = 0 Then
                                                    q = CInt(Int(Rnd() * (markerlist1.Counter + 1)))
                                                    MarkerX = markerlist1.Data1(q) : MarkerY = markerlist1.Data2(q)
                                                    ' ActivateSameType is 1 here, so the chance is 20%,
                                                    ' and only for category-1 units. The shift and its
                                                    ' map and reachability checks work as in the random
                                                    ' fallback above.
                                                    If Rnd() < 0.2 / ActivateSameType And game.Data.UnitObj(UnitNr).TempCategory = 1 Then
                                                        If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & "!!! MUTATED MARKER(type0)")
                                                        MarkerX = CInt(markerlist1.Data1(q) + Int(Rnd() * 4 - 2))
                                                        MarkerY = CInt(markerlist1.Data2(q) + Int(Rnd() * 4 - 2))
                                                        If MarkerX < 0 Or MarkerY < 0 Or MarkerX > game.Data.MapObj(0).MapWidth Or MarkerY > game.Data.MapObj(0).MapHeight Then
                                                            MarkerX = markerlist1.Data1(q) : MarkerY = markerlist1.Data2(q)
                                                        End If
                                                        If MoveMatrix(t, MarkerX, MarkerY) >= 9999 Then
                                                            MarkerX = markerlist1.Data1(q) : MarkerY = markerlist1.Data2(q)
                                                        End If
                                                    Else
                                                        If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & "!!! RANDOM MARKER(type0)")
                                                    End If
                                                    Counter += 1
                                                    TestMove.Add(Counter, 1, lvl, q, MarkerX, MarkerY, 0, False, True)
                                                    MoveMatrixUnitMarker(lvl) = q
                                                ElseIf DoctrineType = 1 Then
                                                    Attack = CInt(Int(Rnd() * (TempSimpleList.Counter + 1)))
                                                    q = TempSimpleList.Id(Attack)
                                                    MarkerX = markerlist1.Data1(q) : MarkerY = markerlist1.Data2(q)
                                                    If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & "!!! SAME TARGET RANDOM DIRECTON MARKER (type1) : " & markerlist1.Data1(q).ToString & "," & markerlist1.Data2(q).ToString & "=>" & markerlist1.Data3(q).ToString & "," & markerlist1.Data4(q).ToString)
                                                    Counter += 1
                                                    TestMove.Add(Counter, 1, lvl, q, MarkerX, MarkerY, 0, False, True)
                                                    NeedMarker = 0
                                                    MoveMatrixUnitMarker(lvl) = q
                                                    LastMoveUnitFound = -1
                                                ElseIf DoctrineType = 2 Then
                                                    ' One of three targets is drawn with equal chance:
                                                    ' defend center, fallback center, or the current
                                                    ' unit's own hex. All are computed for UnitNr, not
                                                    ' the joining slot. A missing area or marker leaves
                                                    ' that slot unassigned.
                                                    Attack = CInt(Int(Rnd() * 3))
                                                    If Attack = 0 And game.Data.UnitObj(UnitNr).AIDefend > -1 Then
                                                        NormalDefensiveCenterToMarker = GetMarkerForCoordinate(UnitNr, AreaCenter(game.Data.UnitObj(UnitNr).AIDefend).x, AreaCenter(game.Data.UnitObj(UnitNr).AIDefend).y)
                                                        If NormalDefensiveCenterToMarker > -1 Then
                                                            q = NormalDefensiveCenterToMarker
                                                            MarkerX = markerlist1.Data1(q) : MarkerY = markerlist1.Data2(q)
                                                            If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & "!!! TO DEFEND AREA : " & markerlist1.Data1(q).ToString & "," & markerlist1.Data2(q).ToString & "=>" & markerlist1.Data3(q).ToString & "," & markerlist1.Data4(q).ToString)
                                                            Counter += 1
                                                            TestMove.Add(Counter, 1, lvl, q, MarkerX, MarkerY, 0, False, True)
                                                            NeedMarker = 0
                                                            MoveMatrixUnitMarker(lvl) = q
                                                            LastMoveUnitFound = -1
                                                        End If
                                                    ElseIf Attack = 1 And game.Data.UnitObj(UnitNr).AIFallback > -1 Then
                                                        NormalFallBackCenterToMarker = GetMarkerForCoordinate(UnitNr, AreaCenter(game.Data.UnitObj(UnitNr).AIFallback).x, AreaCenter(game.Data.UnitObj(UnitNr).AIFallback).y)
                                                        If NormalFallBackCenterToMarker > -1 Then
                                                            q = NormalFallBackCenterToMarker
                                                            MarkerX = markerlist1.Data1(q) : MarkerY = markerlist1.Data2(q)
                                                            If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & "!!! TO FALLBACK AREA : " & markerlist1.Data1(q).ToString & "," & markerlist1.Data2(q).ToString & "=>" & markerlist1.Data3(q).ToString & "," & markerlist1.Data4(q).ToString)
                                                            Counter += 1
                                                            TestMove.Add(Counter, 1, lvl, q, MarkerX, MarkerY, 0, False, True)
                                                            NeedMarker = 0
                                                            MoveMatrixUnitMarker(lvl) = q
                                                            LastMoveUnitFound = -1
                                                        End If
                                                    Else
                                                        NormalCenterMarker = GetMarkerForCoordinate(UnitNr, game.Data.UnitObj(UnitNr).X, game.Data.UnitObj(UnitNr).Y)
                                                        If NormalCenterMarker > -1 Then
                                                            q = NormalCenterMarker
                                                            MarkerX = markerlist1.Data1(q) : MarkerY = markerlist1.Data2(q)
                                                            If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & "!!! TO DO-NOT-MOVE : " & markerlist1.Data1(q).ToString & "," & markerlist1.Data2(q).ToString & "=>" & markerlist1.Data3(q).ToString & "," & markerlist1.Data4(q).ToString)
                                                            Counter += 1
                                                            TestMove.Add(Counter, 1, lvl, q, MarkerX, MarkerY, 0, False, True)
                                                            NeedMarker = 0
                                                            MoveMatrixUnitMarker(lvl) = q
                                                            LastMoveUnitFound = -1
                                                        End If
                                                    End If
                                                ElseIf DoctrineType = 3 Then
                                                    Attack = CInt(Int(Rnd() * (TempSimpleList.Counter + 1)))
                                                    q = TempSimpleList.Id(Attack)
                                                    MarkerX = markerlist1.Data1(q) : MarkerY = markerlist1.Data2(q)
                                                    If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & "!!! RANDOM Bottlenec(type1) : " & markerlist1.Data1(q).ToString & "," & markerlist1.Data2(q).ToString & "=>" & markerlist1.Data3(q).ToString & "," & markerlist1.Data4(q).ToString)
                                                    Counter += 1
                                                    TestMove.Add(Counter, 1, lvl, q, MarkerX, MarkerY, 0, False, True)
                                                    NeedMarker = 0
                                                    MoveMatrixUnitMarker(lvl) = q
                                                    LastMoveUnitFound = -1
                                                End If
                                            End If
                                        Next lvl

                                        ' q still holds the last attack marker assigned in the
                                        ' loop. Artillery (category 2) and then air (category 3)
                                        ' slots each join with roughly ArtChance% and AirChance%
                                        ' chance. They get the marker closest to that attack
                                        ' target, read from ArtMarkerList. A chance of 0 turns
                                        ' that support off.
                                        If DoctrineType = 1 AndAlso q > -1 Then
                                            If ArtChance > 0 Then
                                                For lvl2 = 0 To MoveMatrixCounter
                                                    SupportUnit = MoveMatrixUnit(lvl2)
                                                    If game.Data.UnitObj(SupportUnit).TempCategory = 2 AndAlso CInt(Rnd() * 100) < ArtChance Then
                                                        SupportMarker = GetClosestMarkerForCoordinateTarget(lvl2, markerlist1.Data3(q), markerlist1.Data4(q))
                                                        If SupportMarker > -1 Then
                                                            MarkerX = ArtMarkerList.Data1(SupportMarker) : MarkerY = ArtMarkerList.Data2(SupportMarker)
                                                            Counter += 1
                                                            TestMove.Add(Counter, 1, lvl2, SupportMarker, MarkerX, MarkerY, 0, False, True)
                                                            NeedMarker = 0
                                                            MoveMatrixUnitMarker(lvl2) = SupportMarker
                                                            LastMoveUnitFound = -1
                                                            If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & "!!! ARTILLERY SUPPORT ASSIGNED (type1) : " & ArtMarkerList.Data1(SupportMarker).ToString & "," & ArtMarkerList.Data2(SupportMarker).ToString & "=>" & ArtMarkerList.Data3(SupportMarker).ToString & "," & ArtMarkerList.Data4(SupportMarker).ToString)
                                                        End If
                                                    End If
                                                Next lvl2
                                            End If
                                            If AirChance > 0 Then
                                                For lvl2 = 0 To MoveMatrixCounter
                                                    SupportUnit = MoveMatrixUnit(lvl2)
                                                    If game.Data.UnitObj(SupportUnit).TempCategory = 3 AndAlso CInt(Rnd() * 100) < AirChance Then
                                                        SupportMarker = GetClosestMarkerForCoordinateTarget(lvl2, markerlist1.Data3(q), markerlist1.Data4(q))
                                                        If SupportMarker > -1 Then
                                                            MarkerX = ArtMarkerList.Data1(SupportMarker) : MarkerY = ArtMarkerList.Data2(SupportMarker)
                                                            Counter += 1
                                                            TestMove.Add(Counter, 1, lvl2, SupportMarker, MarkerX, MarkerY, 0, False, True)
                                                            NeedMarker = 0
                                                            MoveMatrixUnitMarker(lvl2) = SupportMarker
                                                            LastMoveUnitFound = -1
                                                            If Logging Then AddLog2(game.Data.UnitObj(UnitNr).Name & "!!! AIR SUPPORT ASSIGNED (type1) : " & ArtMarkerList.Data1(SupportMarker).ToString & "," & ArtMarkerList.Data2(SupportMarker).ToString & "=>" & ArtMarkerList.Data3(SupportMarker).ToString & "," & ArtMarkerList.Data4(SupportMarker).ToString)
                                                        End If
                                                    End If
                                                Next lvl2
                                            End If
                                        End If
                                    End If
                                    ' Only one history record is used per slot per iteration. The
                                    ' first record at or below the threshold ends the scan.
                                    Exit For
                                End If
                            Next q
                        End If
                    End If
                End If
            Next t

            ' With full logging, the first iteration that used each named doctrine gets a detailed
            ' scoring log written to file. Adding 1000 to the counter makes the range check fail
            ' afterwards, so each doctrine is logged once per call.
            If FullLog Then
                If CounterDoNotMove > 0 And CounterDoNotMove < 999 Then
                    LogCounter = -1
                    AddLog("DO NOT MOVE DOCTRINE I")
                    CurrentMoveScore = GetMoveScore(TestMove, True, TempMoveLogging)
                    WriteLog("_30_" & GroupName(OpGroup) & "_DoctrineI_" & MoveAndAttackRound.ToString)
                    CounterDoNotMove = CounterDoNotMove + 1000
                ElseIf CounterCenterTargetDoctrine > 0 And CounterCenterTargetDoctrine < 999 Then
                    LogCounter = -1
                    AddLog("CENTER TARGET DOCTRINE II")
                    CurrentMoveScore = GetMoveScore(TestMove, True, TempMoveLogging)
                    WriteLog("_30_" & GroupName(OpGroup) & "_DoctrineII_" & MoveAndAttackRound.ToString)
                    CounterCenterTargetDoctrine = CounterCenterTargetDoctrine + 1000
                ElseIf counterClostestTargetDoctrine > 0 And counterClostestTargetDoctrine < 999 Then
                    LogCounter = -1
                    AddLog("CLOSEST TARGET DOCTRINE III")
                    CurrentMoveScore = GetMoveScore(TestMove, True, TempMoveLogging)
                    WriteLog("_30_" & GroupName(OpGroup) & "_DoctrineIII_" & MoveAndAttackRound.ToString)
                    counterClostestTargetDoctrine = counterClostestTargetDoctrine + 1000
                ElseIf CounterDefendAreaDoctrine > 0 And CounterDefendAreaDoctrine < 999 Then
                    LogCounter = -1
                    AddLog("DEFEND_AREA_DOCTRINE IV")
                    CurrentMoveScore = GetMoveScore(TestMove, True, TempMoveLogging)
                    WriteLog("_30_" & GroupName(OpGroup) & "_DoctrineIV_" & MoveAndAttackRound.ToString)
                    CounterDefendAreaDoctrine = CounterDefendAreaDoctrine + 1000
                Else
                    CurrentMoveScore = GetMoveScore(TestMove, False, TempMoveLogging)
                End If
            Else
                CurrentMoveScore = GetMoveScore(TestMove, False, TempMoveLogging)
            End If

            If Logging Then AddLog2(Str(Move) & ") CurrentScore = " & Str(CurrentMoveScore) & ", BestScore=" & Str(BestMoveScore))

            ' A plan scoring exactly the current best is dropped, so repeats of the best plan do
            ' not fill the history. For example, a first plan scoring exactly -9999 equals the
            ' starting BestMoveScore and is neither stored nor taken.
            If Not CurrentMoveScore = BestMoveScore Then
                HistoryMove(HistoryMoveCounter) = TestMove
                HistoryScoreList.Add(HistoryMoveCounter, CurrentMoveScore, 0, 0, 0, 0, 0, False, False)
                HistoryScoreList.Sort()
                HistoryMoveCounter += 1

                ' Once the history grows past 451 entries, one random entry from the lower-scoring
                ' half by index is removed, passing its Id. HistoryMove itself keeps every plan
                ' under its own counter.
                If HistoryScoreList.Counter > 450 Then
                    HistoryScoreList.Remove(HistoryScoreList.Id(CInt(Rnd() * HistoryScoreList.Counter * 0.5)))
                End If

                ' The first stored plan always becomes best, because BestMove is Nothing. After
                ' that, only a strictly higher score replaces it, and TempMoveMatrixUnitMarker
                ' then records that plan's slot markers.
                If CurrentMoveScore > BestMoveScore Or BestMove Is Nothing Then
                    For t = 1 To MoveMatrixCounter
                        TempMoveMatrixUnitMarker(t) = MoveMatrixUnitMarker(t)
                    Next t
                    BestMove = TestMove
                    BestMoveScore = CurrentMoveScore
                    If Logging Then AddLog2("NEW BEST SCORE = " & Str(CurrentMoveScore))
                Else
                    If Logging Then AddLog2("OLD BEST SCORE = " & Str(BestMoveScore))
                End If
            End If
        Loop

        ' MaxScore decides how many markers with an Id of 9999 or more get sampled. Inside this
        ' block ProdBonus is at least 100, so MaxScore is 0.9, which samples about 10% of them, or
        ' 0 at 250 and above, which samples all of them. Markers with a lower Id are always
        ' considered.
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 And MoveMatrixCounter > 3 Then
            ReDim ChosenArray(1)

            MaxScore = 1.1
            If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then MaxScore = 0.9
            If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 250 Then MaxScore = 0

            AddLog2("START SYSTEMATICAL CORTEX")
            AddExtraMarkers()

            For MUnit = 1 To MoveMatrixCounter
                MarkerNr = BestMove.FindNr(-1, MUnit, -1, -1, -1, -1)
                UnitNr = MoveMatrixUnit(MUnit)
                ' Strategic units and empty slots are not fine-tuned. Given the values above, the
                ' MaxScore test always passes here.
                If UnitNr > -1 And MaxScore < 1 AndAlso Not game.Data.UnitObj(UnitNr).TempStrategic Then
                    If game.Data.UnitObj(UnitNr).TempCategory = 1 Then
                        markerlist1 = MarkerList
                    ElseIf game.Data.UnitObj(UnitNr).TempCategory = 2 Then
                        markerlist1 = ArtMarkerList
                    ElseIf game.Data.UnitObj(UnitNr).TempCategory = 5 Then
                        markerlist1 = ArtMarkerList
                    ElseIf game.Data.UnitObj(UnitNr).TempCategory = 3 Then
                        markerlist1 = AirMarkerList
                    ElseIf game.Data.UnitObj(UnitNr).TempCategory = 4 Then
                        If EngineerMarkerList.Counter > -1 Then
                            markerlist1 = EngineerMarkerList
                        Else
                            markerlist1 = MarkerList
                        End If
                    End If

                    ReDim ChosenArray(markerlist1.Counter)

                    ' A marker stays chosen only if the unit can afford it with its lowest AP. For
                    ' a marker with an attack target, the move cost from MoveMatrix plus the
                    ' MoveApCostPreview attack cost must fit. For example, a cost of 12 + 8
                    ' against 18 AP is rejected, while a plain move of 12 is kept.
                    For t = markerlist1.Counter To 0 Step -1
                        ChosenArray(t) = True
                        If Rnd() > MaxScore Or markerlist1.Id(t) < 9999 Then
                            If markerlist1.Data3(t) > -1 Then
                                DoctrineTimeAPMoveCost = game.HandyFunctionsObj.MoveApCostPreview(UnitNr, markerlist1.Data1(t), markerlist1.Data2(t), markerlist1.Data1(t), markerlist1.Data2(t), 0, markerlist1.Data3(t), markerlist1.Data4(t), 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False).x
                                If DoctrineTimeAPMoveCost + MoveMatrix(MUnit, markerlist1.Data1(t), markerlist1.Data2(t)) > game.HandyFunctionsObj.GetLowestAp(UnitNr, False) Then
                                    ChosenArray(t) = False
                                End If
                            ElseIf MoveMatrix(MUnit, markerlist1.Data1(t), markerlist1.Data2(t)) > game.HandyFunctionsObj.GetLowestAp(UnitNr, False) Then
                                ChosenArray(t) = False
                            End If
                        Else
                            ChosenArray(t) = False
                        End If
                    Next t

                    ' Hill climbing: each affordable marker is tried on a fresh copy of the
                    ' current best plan, with the slot markers restored to match it. Only this
                    ' slot's entry is changed. Because BestMove is replaced on every improvement,
                    ' later trials build on the improved plan.
                    For MarkerCounter = 0 To markerlist1.Counter
                        If ChosenArray(MarkerCounter) Then
                            TestMove = New SimpleList
                            For t = 0 To BestMove.Counter
                                TestMove.Add(BestMove.Id(t), BestMove.Weight(t), BestMove.Data1(t), BestMove.Data2(t), BestMove.Data3(t), BestMove.Data4(t), BestMove.Data5(t), False, True)
                            Next t
                            For t = 1 To MoveMatrixCounter
                                MoveMatrixUnitMarker(t) = TempMoveMatrixUnitMarker(t)
                            Next t

                            MoveMatrixUnitMarker(MUnit) = MarkerCounter

                            ' The copy keeps the entry order of BestMove, so an existing entry for
                            ' this slot is overwritten in place. A slot with no entry gets a new
                            ' one.
                            MarkerNr = TestMove.FindNr(-1, MUnit, -1, -1, -1, -1)
                            If MarkerNr > -1 Then
                                TestMove.Weight(MarkerNr) = 1
                                TestMove.Data1(MarkerNr) = MUnit
                                TestMove.Data2(MarkerNr) = MarkerCounter
                                TestMove.Data3(MarkerNr) = markerlist1.Data1(MarkerCounter)
                                TestMove.Data4(MarkerNr) = markerlist1.Data2(MarkerCounter)
                            Else
                                Counter += 1
                                TestMove.Add(Counter, 1, MUnit, MarkerCounter, markerlist1.Data1(MarkerCounter), markerlist1.Data2(MarkerCounter), 0, False, True)
                            End If

                            CurrentMoveScore = GetMoveScore(TestMove, False, TempMoveLogging)

                            ' Only strict improvements are kept, so a tie leaves the current best
                            ' plan in place.
                            If CurrentMoveScore > BestMoveScore Then
                                For t = 1 To MoveMatrixCounter
                                    TempMoveMatrixUnitMarker(t) = MoveMatrixUnitMarker(t)
                                Next t
                                AddLog2(Str(MarkerCounter) & ") New sys Bestscore=" & Str(BestMoveScore) & ", CurrentScore = " & Str(CurrentMoveScore))
                                BestMove = TestMove
                                BestMoveScore = CurrentMoveScore
                            End If

                            If MarkerCounter Mod STRATEGY_MOVEDIVIDER = 0 Then
                                game.EditObj.AIProgressMax = MoveMatrixCounter
                                game.EditObj.AIProgressNow = MUnit
                                game.EditObj.TempAIString = "Systematical finetuning. Round " & Str(MUnit) & "/" & Str(MoveMatrixCounter)
                            End If
                        End If
                    Next MarkerCounter
                End If
            Next MUnit

            AddLog2("START SYSTEMATICAL ATTACK PERMUTATIONS")

            ' ChosenArray is reused here as a flag per normal marker meaning its attack target was
            ' already tried. ChosenArray2 is cleared for each target.
            ReDim ChosenArray(MarkerList.Counter)
            ReDim ChosenArray2(MoveMatrixCounter)
            For TargetMarker = 0 To MarkerList.Counter
                AttackCount = 0
                If Not ChosenArray(TargetMarker) Then
                    TestMove = New SimpleList
                    For t = 0 To BestMove.Counter
                        TestMove.Add(BestMove.Id(t), BestMove.Weight(t), BestMove.Data1(t), BestMove.Data2(t), BestMove.Data3(t), BestMove.Data4(t), BestMove.Data5(t), False, True)
                    Next t
                    For t = 1 To MoveMatrixCounter
                        MoveMatrixUnitMarker(t) = TempMoveMatrixUnitMarker(t)
                    Next t

                    ReDim ChosenArray2(MoveMatrixCounter)

                    ' Only markers with weight 1 serve as attack targets. Every category-1 slot in
                    ' the group is then pointed at this same target, which tests a concentrated
                    ' attack.
                    If MarkerList.Weight(TargetMarker) = 1 And Not ChosenArray(TargetMarker) Then
                        For t = 1 To MoveMatrixCounter
                            If Not ChosenArray2(t) Then
                                UnitNr = MoveMatrixUnit(t)
                                If game.Data.UnitObj(UnitNr).TempCategory = 1 Then
                                    Direction = 9999
                                    MarkerID2 = -1
                                    ' All markers sharing the target's attack coordinates (Data3
                                    ' and Data4) are flagged so the same target is not tried
                                    ' again. Among them, each unit takes the one with the lowest
                                    ' move plus attack cost that still fits its lowest AP. If none
                                    ' fits, that unit keeps its current marker.
                                    For i2 = 0 To MarkerList.Counter
                                        If MarkerList.Data3(TargetMarker) = MarkerList.Data3(i2) AndAlso MarkerList.Data4(TargetMarker) = MarkerList.Data4(i2) Then
                                            ChosenArray(i2) = True
                                            If MoveMatrix(t, MarkerList.Data1(i2), MarkerList.Data2(i2)) <= game.HandyFunctionsObj.GetLowestAp(UnitNr, False) Then
                                                DoctrineTimeAPMoveCost = game.HandyFunctionsObj.MoveApCostPreview(UnitNr, MarkerList.Data1(i2), MarkerList.Data2(i2), MarkerList.Data1(i2), MarkerList.Data2(i2), 0, MarkerList.Data3(i2), MarkerList.Data4(i2), 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False).x
                                                If MoveMatrix(t, MarkerList.Data1(i2), MarkerList.Data2(i2)) + DoctrineTimeAPMoveCost <= game.HandyFunctionsObj.GetLowestAp(UnitNr, False) AndAlso DoctrineTimeAPMoveCost + MoveMatrix(t, MarkerList.Data1(i2), MarkerList.Data2(i2)) < Direction Then
                                                    Direction = MoveMatrix(t, MarkerList.Data1(i2), MarkerList.Data2(i2)) + DoctrineTimeAPMoveCost
                                                    MarkerID2 = i2
                                                End If
                                            End If
                                        End If
                                    Next i2
                                    If MarkerID2 > -1 Then
                                        i2 = MarkerID2
                                        ' The index from BestMove is valid in TestMove because
                                        ' TestMove was copied from it entry by entry in the same
                                        ' order.
                                        Direction = BestMove.FindNr(-1, t, -1, -1, -1, -1)
                                        ChosenArray2(t) = True
                                        UnitNr = MoveMatrixUnit(t)
                                        AttackCount += 1
                                        If Direction > -1 Then
                                            TestMove.Weight(Direction) = 1
                                            TestMove.Data1(Direction) = t
                                            TestMove.Data2(Direction) = i2
                                            TestMove.Data3(Direction) = MarkerList.Data1(i2)
                                            TestMove.Data4(Direction) = MarkerList.Data2(i2)
                                        Else
                                            Counter += 1
                                            TestMove.Add(Counter, 1, t, i2, MarkerList.Data1(i2), MarkerList.Data2(i2), 0, False, True)
                                        End If
                                        MoveMatrixUnitMarker(t) = i2
                                    End If
                                End If
                            End If
                        Next t
                    End If
                    ' A candidate is scored only if at least one unit was redirected, and it is
                    ' kept only on a strictly higher score.
                    If AttackCount > 0 Then
                        CurrentMoveScore = GetMoveScore(TestMove, False, TempMoveLogging)

                        If CurrentMoveScore > BestMoveScore Then
                            For t = 1 To MoveMatrixCounter
                                TempMoveMatrixUnitMarker(t) = MoveMatrixUnitMarker(t)
                            Next t
                            AddLog2(Str(MarkerCounter) & ") Attack permutations Bestscore=" & Str(BestMoveScore) & ", CurrentScore = " & Str(CurrentMoveScore))
                            BestMove = TestMove
                            BestMoveScore = CurrentMoveScore
                        End If

                        game.EditObj.AIProgressMax = MarkerList.Counter
                        game.EditObj.AIProgressNow = TargetMarker
                        game.EditObj.TempAIString = "Systematical attack permutations."
                    End If
                End If
            Next TargetMarker

            ' Puts the slot markers back to those of BestMove, since the trials above left them at
            ' the last candidate's values.
            If Not BestMove Is Nothing Then
                For t = 1 To MoveMatrixCounter
                    MoveMatrixUnitMarker(t) = TempMoveMatrixUnitMarker(t)
                Next t
            End If
        End If

        ' If anything was logged to the secondary buffer during this call, it is copied into
        ' LogTxt, written to one file named after the group and round, and both counters are
        ' cleared.
        If LogCounter2 > -1 Then
            ReDim LogTxt(LogCounter2)
            LogCounter = LogCounter2
            For t = 0 To LogCounter2
                LogTxt(t) = LogTxt2(t)
            Next
            WriteLog("FullAILog_1_30_" & GroupName(OpGroup) & "_40_scoring_round" & MoveAndAttackRound.ToString)
            LogCounter = -1
            LogCounter2 = -1
        End If

    End Sub

End Class
