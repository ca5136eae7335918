' Scores one candidate set of moves for a front. SetScore first prunes MoveList to the matrix
' window and weighs how far enemy units can reach. It then runs several simulated enemy passes
' through GetEnemyMove on copies of the owner and troop matrices, measuring friendly and enemy
' out-of-supply ratios and held hexes at each stage. The stage values are blended, compared with
' the init fields and summed as ratio terms, which are multiplied by 1000. Point bonuses and
' penalties for attacks, retreats, interception, escorts, stacking, zones, supply, spread, vigor
' and entrenchment follow, and the result is added to Score, while MoveList, Owner,
' EnemyMoveLimit, enemyDistance and the final* fields can change along the way.
Partial Public Class AITheater

    Public Function SetScore(ByVal doLog As Boolean, Optional ByVal IsAttack As Boolean = False, Optional ByVal AttackX As Integer = -1, Optional ByVal AttackY As Integer = -1, Optional ByVal RetreatToEnmDist As Integer = -1) As String
        ' Snapshot of allTroops taken before any other work. The bottleneck pass further down
        ' compares enemy and friendly troop values from this copy, so it sees them as they stood
        ' when scoring began.
        Dim AllTroopsBeforeMoves As AIMatrix = allTroops.Clone
        ' An empty move list normally ends scoring at once with a very low Score. Passing AttackX
        ' = -2 is the only way past this check with no moves. AttackX is put back to -1 a little
        ' further down, so the rest of the code never sees -2.
        If MoveList.Counter = -1 And AttackX <> -2 Then
            Score = -9999999
            Return "NO MOVES = NO SCORE"
        End If

        ' FastButCautious grades how boldly an offensive front (Stance 3) is scored: a higher
        ' value skips more of the averaging and simulated enemy passes below. The tiers give 3 to
        ' 1 by average strength, unit ratio and out-of-supply percentage; then one is taken off
        ' and the value is floored at 0, so it leaves this block in 0..2. Example: strength 4.7,
        ' ratio 0.8 and 18 percent out of supply give 2, then 1. Other stances stay at 0.
        Dim FastButCautious As Integer = 0
        If front.Stance = 3 Then
            If ai.VAR_ZONES_TYPE = 1 Then
                If front.AverageStrength >= 5 And front.UnitCountRatio > 1 And front.StatAvgPercentageOutOfSupply < 15 Then
                    FastButCautious = 3
                ElseIf front.AverageStrength >= 4.66 And front.UnitCountRatio > 0.75 And front.StatAvgPercentageOutOfSupply < 20 Then
                    FastButCautious = 2
                ElseIf front.AverageStrength >= 4.33 And front.UnitCountRatio > 0.66 And front.StatAvgPercentageOutOfSupply < 25 Then
                    FastButCautious = 1
                ElseIf front.AverageStrength >= 4 And front.UnitCountRatio > 1 And front.StatAvgPercentageOutOfSupply < 30 Then
                    FastButCautious = 1
                End If
            End If
            ' The decrement runs for every Stance 3 front, including zone types other than 1 where
            ' no tier was set; the floor keeps those at 0.
            FastButCautious -= 1
            If 0 > FastButCautious Then FastButCautious = 0
        End If
        Dim i, x, y, ux As Integer
        Dim bx, by As Integer
        Dim sc1 As String 'temporary string that collects the module-specific outcomes

        ' Builds EnemyMoveLimit as a weight, over every hex, of how strongly enemy units can reach
        ' it. An enemy unit that is already the target of a non-artillery attack in MoveList adds
        ' nothing, so the scored moves reduce the enemy reach they are measured against.
        If EnemyUnitCounter > -1 Then
            EnemyMoveLimit = New AIMatrix(ai, Width, Height, Top, Left)
            For ux = 0 To EnemyUnitCounter
                Dim enmu As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(EnemyUnitId(ux))
                bx = ai.game.Data.UnitObj(enmu).X
                by = ai.game.Data.UnitObj(enmu).Y
                ' Starts at 1 and drops to 0 when any move in the list attacks this unit's hex;
                ' unit positions and AttackOn are both real map coordinates in this comparison.
                Dim MoveAttackOnEnm As Integer = 1
                For i = 0 To MoveList.Counter
                    Dim move As AIMove = MoveList.Move(i)
                    If Not IsNothing(move.AttackOn) Then
                        If move.AttackOn.onmap = True And move.IsArt = False Then
                            If move.AttackOn.x = bx And move.AttackOn.y = by Then
                                MoveAttackOnEnm = 0
                            End If
                        End If
                    End If
                Next

                If MoveAttackOnEnm = 1 Then
                    Dim prb As Integer
                    For x = 0 To Width
                        For y = 0 To Height
                            ' Hexes with a cost of 999 or more count as unreachable. For the rest,
                            ' the unit's power is scaled by 100 minus the cost, with the share
                            ' floored at 10 percent. Example: power 50 at cost 30 adds 35; at cost
                            ' 95 the share is raised from 5 to 10 and adds 5.
                            If EnemyMoveCost(ux).Value(x, y) < 999 Then
                                prb = 100 - EnemyMoveCost(ux).Value(x, y)
                                If 10 > prb Then prb = 10
                                EnemyMoveLimit.Value(x, y) += (ai.game.Data.UnitObj(enmu).TempUnitPower * prb / 100)
                            End If
                        Next
                    Next
                End If
            Next
            ' Percentify runs once, after all units are summed. Later code compares EnemyMoveLimit
            ' with thresholds such as 2, 10 and 30, and those are read against this result.
            EnemyMoveLimit.Percentify()
        End If

        If AttackX = -2 Then
            AttackX = -1
        End If
        ' enemyDistance is rebuilt from Owner on every call through the mask, expansion and
        ' subtraction steps below. The rest of the method reads it as a step count from the enemy,
        ' where a lower value at a destination than at the origin means the unit moved nearer.
        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False)
        enemyDistance.SetAllValuesSubtractWith(2)
        ' friendlySupplyMatrix is passed to Setsupplymatrix again at each stage and read right
        ' after, so its content always belongs to the owner matrix of the latest call. ws is used
        ' the same way for regime 2.
        Dim friendlySupplyMatrix As New AIMatrix(ai, Width, Height, Top, Left)
        Dim ws As AIMatrix = New AIMatrix(ai, Width, Height, Top, Left)
        ' weight1 first holds the largest number of steps that any single front unit moves nearer
        ' the enemy. Further down it is reused as scratch for troop values, power and penalties.
        Dim weight1 As Integer = 0
        Dim i3 As Integer = 0
        Dim FrontDist As Single = 0
        Dim FrontDistMult As Single = 0
        Dim ret_pts As Single = 0
        Dim isContact As Boolean = False

        ' isContact flags a weak defensive front (Stance 2) in zone type 2. The allowed average
        ' strength shrinks as rounds pass: up to 2.3 in round 1, 2.2 by round 2, 2.1 by round 4,
        ' 2.0 by round 8 and 1.9 at any round. Example: round 3 with strength 2.05 matches the
        ' round-4 tier, while strength 2.15 in round 3 matches none.
        If ai.VAR_ZONES_TYPE = 2 Then
            If front.Stance = 2 And front.AverageStrength <= 2.3 And ai.game.Data.Round <= 1 Then
                isContact = True
            ElseIf front.Stance = 2 And front.AverageStrength <= 2.2 And ai.game.Data.Round <= 2 Then
                isContact = True
            ElseIf front.Stance = 2 And front.AverageStrength <= 2.1 And ai.game.Data.Round <= 4 Then
                isContact = True
            ElseIf front.Stance = 2 And front.AverageStrength <= 2 And ai.game.Data.Round <= 8 Then
                isContact = True
            ElseIf front.Stance = 2 And front.AverageStrength <= 1.9 Then
                isContact = True
            End If
        End If
        ' Drops moves whose MoveTo lies outside the matrix window (x after GetMatrixX within
        ' 0..Width, y minus Top within 0..Height). Each removal rebuilds the list without index x
        ' and replaces MoveList itself, so the pruning stays after the call. Walking from the last
        ' index down keeps the lower, not yet visited indices unchanged by each removal.
        For x = MoveList.Counter To 0 Step -1

            Dim tmam1 As AIMove = MoveList.Move(x)
            If tmam1.MoveTo.onmap = True Then
                Dim xt As Integer = tmam1.MoveTo.x
                Dim yt As Integer = tmam1.MoveTo.y
                If GetMatrixX(xt) > Width Or yt - Top > Height Or GetMatrixX(xt) < 0 Or yt - Top < 0 Then
                    Dim list2 As New AIMoveList
                    For i = 0 To MoveList.Counter
                        If i <> x Then
                            list2.AddMove(MoveList.Move(i))
                        End If
                    Next
                    MoveList = list2
                End If
            End If
        Next

        ' For each front unit, compares where it stands with where MoveList sends it. The last
        ' matching move decides: finalTo first, then MoveTo. AttackOn only sets xa and ya, which
        ' this loop does not read, so attacking units count as staying put here.
        For x = 0 To front.units.counter
            Dim ai2 As Integer = front.units.AIid(x)
            Dim un2 As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(ai2)
            Dim xb As Integer = GetMatrixX(ai.game.Data.UnitObj(un2).X)
            Dim yb As Integer = ai.game.Data.UnitObj(un2).Y - Top
            Dim xt As Integer = xb
            Dim yt As Integer = yb
            Dim xa As Integer = xb
            Dim ya As Integer = yb
            For i = 0 To MoveList.Counter
                Dim tmam2 As AIMove = MoveList.Move(i)
                If tmam2.UnitAIid = ai2 Then
                    If tmam2.finalTo.onmap = True Then
                        xt = GetMatrixX(tmam2.finalTo.x)
                        yt = tmam2.finalTo.y - Top
                    ElseIf tmam2.MoveTo.onmap = True Then
                        xt = GetMatrixX(tmam2.MoveTo.x)
                        yt = tmam2.MoveTo.y - Top
                    ElseIf tmam2.AttackOn.onmap = True Then
                        xa = GetMatrixX(tmam2.AttackOn.x)
                        ya = tmam2.AttackOn.y - Top
                    End If
                End If
            Next
            ' A destination whose matrix x came out as -1 is treated as no move.
            If xt = -1 Then
                xt = xb
                yt = yb
            End If
            ' Near-contact units (isContact with the origin under 3 steps from the enemy) are left
            ' out of both distance sums and out of weight1.
            If isContact = False Or enemyDistance.Value(xb, yb) >= 3 Then
                If xb <> xt Or yb <> yt Then
                    ' i3 is positive when the destination is nearer the enemy; weight1 keeps the
                    ' largest such gain, and that value later sets the size of the Stance 2
                    ' retreat bonus.
                    i3 = enemyDistance.Value(xb, yb) - enemyDistance.Value(xt, yt)
                    If i3 > weight1 Then weight1 = i3
                    ' Each end of the comparison is enemy distance times what is left of 100 minus
                    ' Advance, clamped at 0. Example: distance 3 with Advance 40 adds 3 * 100 * 60
                    ' / 100 = 180, and an Advance of 100 or more adds nothing. FrontDist sums
                    ' origins and FrontDistMult sums destinations; their ratio later gives
                    ' ret_pts.
                    FrontDist += CInt((enemyDistance.Value(xb, yb) * (100) * Math.Max(0, (100 - Advance.Value(xb, yb)))) / 100)
                    FrontDistMult += CInt((enemyDistance.Value(xt, yt) * (100) * Math.Max(0, (100 - Advance.Value(xt, yt)))) / 100)
                End If
            End If
            ' On a Stance 2 front with average strength 2.75 or more, every unit also adds plain
            ' distance times 100 at both ends, whether or not it moves and regardless of contact.
            If front.Stance = 2 And front.AverageStrength >= 2.75 Then
                FrontDist += (enemyDistance.Value(xb, yb) * (100))
                FrontDistMult += (enemyDistance.Value(xt, yt) * (100))
            End If
        Next

        ' Counts enemy units in enemy-owned hexes of this front and the friendly troop value in
        ' friendly-owned front hexes, both on the state before any simulated enemy move.
        ' UnitCounter is zero-based, hence the + 1. finalOrigEnemyUnits is later compared with
        ' initOrigEnemyUnits, and finalFriendlyUnits with the troops that survive the simulation.
        finalOrigEnemyUnits = 0
        Dim finalFriendlyUnits As Integer = 0

        For x = 0 To Width
            For y = 0 To Height
                If ai.game.Data.MapObj(0).HexObj(GetRealX(x), Top + y).UnitCounter > -1 AndAlso (FrontArea.Value(x, y) = front.FrontID And Owner.Value(x, y) = 2) Then
                    finalOrigEnemyUnits += ai.game.Data.MapObj(0).HexObj(GetRealX(x), Top + y).UnitCounter + 1
                End If
                If FrontArea.Value(x, y) = front.FrontID And Owner.Value(x, y) = 1 Then finalFriendlyUnits += allTroops.Value(x, y)
            Next
        Next

        'FIRST CREATE ITEMS FOR FAITHFULL SCORE
        Dim friendlySupplyBackup As AIMatrix
        Dim finalOwner, finalAllTroops As AIMatrix

        ' Supply and out-of-supply ratios on the unchanged Owner. The backup is kept for the
        ' interception check, which needs origin supply as it was before the enemy passes.
        ' finalEncRatio5 and finalEncRatio6 become the before-simulation terms compared with
        ' initEncRatio5 and initEncRatio6. finalOwner and finalAllTroops are the copies that the
        ' simulation calls below receive in place of Owner and allTroops.
        Setsupplymatrix(friendlySupplyMatrix, Owner, 1, False, 0, -1)
        friendlySupplyBackup = friendlySupplyMatrix.Clone
        finalEncRatio5 = GetTroopsRatioOutOfSupply(friendlySupplyMatrix, allTroops, Owner, 1)
        finalEncRatio6 = GetTroopsFrontRatioOutOfSupply(friendlySupplyMatrix, allTroops, Owner, 1)
        finalOwner = Owner.Clone
        finalAllTroops = allTroops.Clone


        'FIRST CHECK ENEMY MOVES WITHOUT OUR CHANGES WITHOUT STANDING UNITS (create DESIRABILITY matrix)
        If front.FrontType = 1 Then
            ' For FrontType 1, propUpWithFantasticUnits is given EnemyMoveLimit and the working
            ' copies before any averaging.
            propUpWithFantasticUnits(EnemyMoveLimit, finalAllTroops, finalOwner)
        End If
        ' A strong offensive front in zone type 1 passes max(3, VAR_GARRISON_RULE1_MIN_VP) instead
        ' of 1 to the first averaging. The extra passes with last argument 4, 3 and 2 run only
        ' while FastButCautious is under 3, 2 and 1: at 0 all three run, at 2 only the first. Each
        ' call's result replaces finalAllTroops.
        If front.Stance = 3 And front.AverageStrength >= 4.2 And ai.VAR_ZONES_TYPE = 1 Then
            finalAllTroops = finalAllTroops.AverageAndDivideValuesForSameRegime(1, finalOwner, False, 1, 90, Math.Max(3, ai.VAR_GARRISON_RULE1_MIN_VP), -1)
        Else
            finalAllTroops = finalAllTroops.AverageAndDivideValuesForSameRegime(1, finalOwner, False, 1, 90, 1, -1)
        End If
        If FastButCautious < 3 Then
            finalAllTroops = finalAllTroops.AverageAndDivideValuesForSameRegime(1, finalOwner, False, 2, 6, -1, 4)
        End If
        If FastButCautious < 2 Then
            finalAllTroops = finalAllTroops.AverageAndDivideValuesForSameRegime(1, finalOwner, False, 2, 6, -1, 3)
        End If
        If FastButCautious < 1 Then
            finalAllTroops = finalAllTroops.AverageAndDivideValuesForSameRegime(1, finalOwner, False, 2, 6, -1, 2)
        End If
        ' Front hex count taken after averaging but before any simulated enemy move; it carries
        ' the largest weight, 8 of 15, in the blended finalHexes.
        Dim initFrontHexes1 As Integer = GetInitialFrontAreaHexes(finalAllTroops, finalOwner, 1)
        Dim FastMovingEnemy As Boolean = False
        Dim SuperFastMovingEnemy As Boolean = False
        ' FastMovingEnemy tests front.Strength, while SuperFastMovingEnemy tests
        ' front.AverageStrength. Both flags are cleared when the front has a supply source, a VP
        ' average of 66 percent or more, or a unit count ratio above 1.66; a VP average from 50
        ' clears only the super flag. The flags cut simulated passes and change several weights
        ' below.
        If front.Strength >= 3.9 Then FastMovingEnemy = True
        If front.AverageStrength >= 4.55 Then SuperFastMovingEnemy = True
        If front.hasSupplySource Or front.vpScoreAveragePercent >= 66 Then
            FastMovingEnemy = False
            SuperFastMovingEnemy = False
        ElseIf front.vpScoreAveragePercent >= 50 Then
            SuperFastMovingEnemy = False
        End If
        If front.UnitCountRatio > 1.66 Then
            FastMovingEnemy = False
            SuperFastMovingEnemy = False
        ElseIf front.UnitCountRatio > 2.5 Then
            SuperFastMovingEnemy = False
        End If
        ' VAR_ENEMYMOVE_PROGNOSIS_MODE shifts FastButCautious: 1 adds one, 2 adds two, never past
        ' 4. A mode of -1 removes one and -2 removes two, never below 0. Each removal that
        ' actually happens also clears a flag, super for the first and fast for the second; with
        ' FastButCautious already 0, a negative mode leaves both flags as they are.
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE >= 1 And FastButCautious < 4 Then FastButCautious += 1
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE >= 2 And FastButCautious < 4 Then FastButCautious += 1
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE <= -1 And FastButCautious > 0 Then
            FastButCautious -= 1
            SuperFastMovingEnemy = False
        End If
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = -2 And FastButCautious > 0 Then
            FastButCautious -= 1
            FastMovingEnemy = False
        End If
        Dim encRatio3, encRatio4, encRatio5, encRatio6 As Single
        Dim midFrontHexes, midAllHexes As Integer
        ' First simulated enemy pass on the working copies; a second identical pass of 40 runs
        ' unless FastMovingEnemy is set. The measurements that follow read the same finalOwner and
        ' finalAllTroops.
        GetEnemyMove(40, True, finalOwner, finalAllTroops, 1, False, False)
        If Not FastMovingEnemy Then
            GetEnemyMove(40, True, finalOwner, finalAllTroops, 1, False, False)
        End If
        ' Mid-stage snapshot, taken only when the turn's regime has a ProdBonus of 100 or more;
        ' ResetOwner runs first only when the production point reform rule is on. For ProdBonus
        ' under 250 these values are overwritten by the later snapshot, so a separate mid snapshot
        ' survives only from 250 up. Below 100 they are not computed here and also take the later
        ' values.
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
            If ai.game.Data.RuleVar(eRuleVar.ProductionPointReformRule) > 0 And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
                ResetOwner(finalOwner, finalAllTroops)
            End If

            Setsupplymatrix(friendlySupplyMatrix, finalOwner, 1, False, 0, -1)

            encRatio3 = GetTroopsRatioOutOfSupply(friendlySupplyMatrix, finalAllTroops, finalOwner, 1)
            encRatio4 = GetTroopsFrontRatioOutOfSupply(friendlySupplyMatrix, finalAllTroops, finalOwner, 1)
            midFrontHexes = GetInitialFrontAreaHexes(finalAllTroops, finalOwner, 1)
            midAllHexes = GetInitialHexes(finalAllTroops, finalOwner, 1)
        End If
        ' Further passes while FastButCautious is under 3: 10, then 8 with the sixth argument True
        ' unless the enemy is fast.
        If FastButCautious < 3 Then
            GetEnemyMove(10, True, finalOwner, finalAllTroops, 1, False, False)
            If Not FastMovingEnemy Then
                GetEnemyMove(8, True, finalOwner, finalAllTroops, 1, True, False)
            End If
        End If
        ' Snapshot after those passes: supply, the out-of-supply ratios encRatio5 and encRatio6,
        ' and front and total hex counts, each weighted 2 in the blends below.
        If ai.game.Data.RuleVar(eRuleVar.ProductionPointReformRule) > 0 And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
            ResetOwner(finalOwner, finalAllTroops)
        End If
        Setsupplymatrix(friendlySupplyMatrix, finalOwner, 1, False, 0, -1)
        encRatio5 = GetTroopsRatioOutOfSupply(friendlySupplyMatrix, finalAllTroops, finalOwner, 1)
        encRatio6 = GetTroopsFrontRatioOutOfSupply(friendlySupplyMatrix, finalAllTroops, finalOwner, 1)
        Dim FrontHexesEnm As Integer = GetInitialFrontAreaHexes(finalAllTroops, finalOwner, 1)
        Dim AllHexesEnm As Integer = GetInitialHexes(finalAllTroops, finalOwner, 1)
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus < 250 Then
            encRatio3 = encRatio5
            encRatio4 = encRatio6
            midFrontHexes = FrontHexesEnm
            midAllHexes = AllHexesEnm
        End If
        ' Stance 1 fronts keep a copy of supply at this point in FriendlySupplyAfterEnemyMove,
        ' before the later passes.
        If front.Stance = 1 Then FriendlySupplyAfterEnemyMove = friendlySupplyMatrix.Clone
        'CHECK OTHER MOVES 
        If FastButCautious < 2 Then
            If Not FastMovingEnemy Then
                GetEnemyMove(3, True, finalOwner, finalAllTroops, 1, False, False)
            End If
            GetEnemyMove(4, True, finalOwner, finalAllTroops, 1, True, True)
        End If
        If FastButCautious < 1 AndAlso ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 Then
            GetEnemyMove(25, True, finalOwner, finalAllTroops, 1, False, False)
            If Not FastMovingEnemy Then
                GetEnemyMove(30, True, finalOwner, finalAllTroops, 1, True, False)
            End If
            If Not FastMovingEnemy Then
                GetEnemyMove(35, True, finalOwner, finalAllTroops, 1, False, True)
            End If
            If Not SuperFastMovingEnemy Then
                GetEnemyMove(40, True, finalOwner, finalAllTroops, 1, True, False)
            End If
        End If


        ' Hands friendly hexes next to enemy troops over to the enemy in Owner itself, not in the
        ' working copy, so the change holds after the call and feeds the enemy ratios read from
        ' Owner. A bottleneck value above 75 needs enemy troops (from the entry snapshot) above
        ' four times the friendly ones; above 32 it needs eight times. Example: enemy 50 beside
        ' friendly 10 flips at bottleneck 80 (50 > 40) but not at 50 (needs > 80). An empty
        ' friendly hex flips at any enemy value above 0.
        For x = 0 To Width
            For y = 0 To Height
                If Owner.Value(x, y) = 2 And (AllTroopsBeforeMoves.Value(x, y) > 0) Then
                    For z As Integer = 0 To 5
                        Dim xy1 As Coordinate = ai.TempHexNeighbour(x, y, z)
                        If xy1.onmap = True Then
                            ' Neighbours are checked against the window because the matrices cover
                            ' only 0..Width by 0..Height.
                            If xy1.x >= 0 And xy1.y >= 0 And xy1.x <= Width And xy1.y <= Height Then
                                If FriendlyBottleneckIdealOwnFrontOnly.Value(xy1.x, xy1.y) > 75 Then
                                    If Owner.Value(xy1.x, xy1.y) = 1 And AllTroopsBeforeMoves.Value(x, y) > AllTroopsBeforeMoves.Value(xy1.x, xy1.y) * 4 Then
                                        Owner.Value(xy1.x, xy1.y) = 2
                                    End If
                                ElseIf FriendlyBottleneckIdealOwnFrontOnly.Value(xy1.x, xy1.y) > 32 Then
                                    If Owner.Value(xy1.x, xy1.y) = 1 And AllTroopsBeforeMoves.Value(x, y) > AllTroopsBeforeMoves.Value(xy1.x, xy1.y) * 8 Then
                                        Owner.Value(xy1.x, xy1.y) = 2
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next
        ' Final state after every pass. The friendly ratios blend three stages as (3 * mid + 2 *
        ' after early passes + final) / 6; example values 0.1, 0.2 and 0.4 give (0.3 + 0.4 + 0.4)
        ' / 6 = 0.183. The enemy ratios finalEncRatio3 and finalEncRatio4 use ws with
        ' troopsstrength and the edited Owner.
        ResetOwner(finalOwner, finalAllTroops)
        Setsupplymatrix(friendlySupplyMatrix, finalOwner, 1, False, 0, -1)
        Setsupplymatrix(ws, finalOwner, 2, False, 0, -1)
        finalEncRatio1 = GetTroopsRatioOutOfSupply(friendlySupplyMatrix, finalAllTroops, finalOwner, 1)
        finalEncRatio2 = GetTroopsFrontRatioOutOfSupply(friendlySupplyMatrix, finalAllTroops, finalOwner, 1)
        finalEncRatio1 = ((encRatio3 * 3) + (encRatio5 * 2) + finalEncRatio1) / 6
        finalEncRatio2 = ((encRatio4 * 3) + (encRatio6 * 2) + finalEncRatio2) / 6
        finalEncRatio3 = GetTroopsRatioOutOfSupply(ws, troopsstrength, Owner, 2)
        finalEncRatio4 = GetTroopsFrontRatioOutOfSupply(ws, troopsstrength, Owner, 2)
        finalHexes = GetInitialFrontAreaHexes(finalAllTroops, finalOwner, 1)
        finalHexesTot = GetInitialHexes(finalAllTroops, finalOwner, 1)

        ' Front hex counts blend with weights 8, 4, 2 and 1 over 15 (entry, mid, after early
        ' passes, final); total hexes blend with 4, 2 and 1 over 7, with no entry term. Example:
        ' front counts 30, 28, 25 and 20 give (240 + 112 + 50 + 20) / 15 = 28.1.
        finalHexes = ((initFrontHexes1 * 8) + (midFrontHexes * 4) + (FrontHexesEnm * 2) + finalHexes) / 15
        finalHexesTot = ((midAllHexes * 4) + (AllHexesEnm * 2) + finalHexesTot) / 7
        Dim FriendlyMoveAllOut, FriendlyMoveFrTrOut As Single
        Dim FriendlyMoveAllOutAfter, FriendlyMoveFrTrOutAfter As Single
        Dim EnemyMoveAllOut, EnemyMoveFrTrOut As Single
        Dim thei5, thei6 As Integer
        Dim AddScore, ChangeScore As Single
        Dim Cycler As Integer
        Dim i8 As Single
        Dim alltnrofhex As Integer
        Dim thei, i6, i7 As Integer
        Dim tan, i9 As Single
        Dim tx, ty As Integer
        Dim totalalldif As Integer = 0
        Dim initTotalHexestakentto As Integer = 0
        ' Sums schwerpunktMatrix, floored at 0, at origins into totalalldif and at destinations
        ' into initTotalHexestakentto. Only top units count, or any unit on a Stance 3 front of
        ' strength 4 or more, and destinations are found the same way as above. A destination
        ' counts only inside VAR_SUPPLY_MAXIMUM_RANGE, unless the enemy is super fast. The two
        ' sums decide the Schwerpunkt bonus near the end.
        For Cycler = 0 To front.units.counter
            Dim CurrentUnitAIid As Integer = front.units.AIid(Cycler)
            Dim CurrentUnit As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(CurrentUnitAIid)
            bx = GetMatrixX(ai.game.Data.UnitObj(CurrentUnit).X)
            by = ai.game.Data.UnitObj(CurrentUnit).Y - Top
            Dim xt As Integer = bx
            Dim yt As Integer = by
            Dim xa As Integer = bx
            Dim ya As Integer = by
            For x = 0 To MoveList.Counter
                Dim tmam As AIMove = MoveList.Move(x)
                If tmam.UnitAIid = CurrentUnitAIid Then
                    If tmam.finalTo.onmap = True Then
                        xt = GetMatrixX(tmam.finalTo.x)
                        yt = tmam.finalTo.y - Top
                    ElseIf tmam.MoveTo.onmap = True Then
                        xt = GetMatrixX(tmam.MoveTo.x)
                        yt = tmam.MoveTo.y - Top
                    ElseIf tmam.AttackOn.onmap = True Then
                        xa = GetMatrixX(tmam.AttackOn.x)
                        ya = tmam.AttackOn.y - Top
                    End If
                End If
            Next
            If isContact = False Or enemyDistance.Value(bx, by) >= 3 Then
                If bx <> xt Or by <> yt Then
                    If ai.game.Data.UnitObj(CurrentUnit).TempTopUnit Or (front.Stance = 3 And front.AverageStrength >= 4) Then
                        totalalldif += Math.Max(0, schwerpunktMatrix.Value(bx, by))
                        If (friendlySupplyMatrix.Value(xt, yt) < ai.VAR_SUPPLY_MAXIMUM_RANGE Or SuperFastMovingEnemy) Then
                            initTotalHexestakentto += Math.Max(0, schwerpunktMatrix.Value(xt, yt))
                        End If
                    End If
                End If
            ElseIf bx <> xa Or by <> ya Then
                If ai.game.Data.UnitObj(CurrentUnit).TempTopUnit Or (front.Stance = 3 And front.AverageStrength >= 4) Then
                    totalalldif += Math.Max(0, schwerpunktMatrix.Value(bx, by))
                    If (friendlySupplyMatrix.Value(xa, ya) < ai.VAR_SUPPLY_MAXIMUM_RANGE Or SuperFastMovingEnemy) Then
                        initTotalHexestakentto += Math.Max(0, schwerpunktMatrix.Value(xa, ya))
                    End If
                End If
            End If
        Next

        ' Friendly out-of-supply change, positive when the final blended ratio is below
        ' initEncRatio1 or initEncRatio2. Weights are 3 and 9 off Stance 3. On Stance 3 they are
        ' 0.2 each if super fast, 0.5 each if fast, 1 and 3 / UnitCountRatio above ratio 1 (2 at
        ' ratio 1.5), and otherwise 2 and 6.
        If front.Stance = 3 Then
            If SuperFastMovingEnemy Then
                FriendlyMoveAllOut = (initEncRatio1 - finalEncRatio1) * 0.2
                FriendlyMoveFrTrOut = (initEncRatio2 - finalEncRatio2) * 0.2
            ElseIf FastMovingEnemy Then
                FriendlyMoveAllOut = (initEncRatio1 - finalEncRatio1) * 0.5
                FriendlyMoveFrTrOut = (initEncRatio2 - finalEncRatio2) * 0.5
            ElseIf front.UnitCountRatio > 1 Then
                FriendlyMoveAllOut = (initEncRatio1 - finalEncRatio1) * 1
                FriendlyMoveFrTrOut = (initEncRatio2 - finalEncRatio2) * (3 / front.UnitCountRatio)
            Else
                FriendlyMoveAllOut = (initEncRatio1 - finalEncRatio1) * 2
                FriendlyMoveFrTrOut = (initEncRatio2 - finalEncRatio2) * 6
            End If
        Else
            FriendlyMoveAllOut = (initEncRatio1 - finalEncRatio1) * 3
            FriendlyMoveFrTrOut = (initEncRatio2 - finalEncRatio2) * 9
        End If

        ' These two are unweighted and compare the init ratios with those measured on the
        ' unchanged state before the simulation.
        FriendlyMoveAllOutAfter = initEncRatio5 - finalEncRatio5
        FriendlyMoveFrTrOutAfter = initEncRatio6 - finalEncRatio6

        ' The hex terms are positive when more hexes are held at the end than at the start.
        ' InitHexes and initHexesTot are floored at 1 before they are used as divisors.
        EnemyMoveAllOut = 0
        If InitHexes < 1 Then InitHexes = 1
        If initHexesTot < 1 Then initHexesTot = 1

        ' Above 100 hexes most of the shared part is removed from both counts, so the same loss
        ' weighs more on a large front. Example: 300 at the start and 270 at the end give y = 0.95
        ' * 170 = 161.5, stored as 162 in the Integer. That leaves 138 and 108, so the term is 108
        ' / 138 - 1 = -0.22 instead of -0.1. Values above 3 are compressed to 2 + sqrt(v - 2), so
        ' 6 becomes 4. finalHexes itself keeps the reduced value.
        y = Math.Min(InitHexes, finalHexes) - 100
        If y < 0 Then y = 0
        y = y * 0.95
        thei5 = InitHexes - y
        finalHexes -= y
        EnemyMoveAllOut += (finalHexes / thei5) - 1
        If EnemyMoveAllOut > 3 Then EnemyMoveAllOut = 2 + Math.Sqrt(EnemyMoveAllOut - 2)

        y = Math.Min(initHexesTot, finalHexesTot) - 100
        If y < 0 Then y = 0
        y = y * 0.95
        thei6 = initHexesTot - y
        finalHexesTot -= y
        ' The total hex term uses the same ratio times 5, with the same compression.
        EnemyMoveFrTrOut = 5 * ((finalHexesTot / thei6) - 1)
        If EnemyMoveFrTrOut > 3 Then EnemyMoveFrTrOut = 2 + Math.Sqrt(EnemyMoveFrTrOut - 2)

        'NORMALIZE OWN + AND - AND HEXES + ACCORDING TO UNITCOUNT AND FRONT STRENGTH
        If isContact = True Then
            EnemyMoveAllOut = EnemyMoveAllOut * 0.25
            EnemyMoveFrTrOut = EnemyMoveFrTrOut * 0.25

            FriendlyMoveAllOut = FriendlyMoveAllOut * 3
            FriendlyMoveFrTrOut = FriendlyMoveFrTrOut * 3
            FriendlyMoveAllOutAfter = FriendlyMoveAllOutAfter * 2
            FriendlyMoveFrTrOutAfter = FriendlyMoveFrTrOutAfter * 2
        ElseIf front.strengthModifier < 100 AndAlso front.strengthModifier > 0 Then
            EnemyMoveAllOut = EnemyMoveAllOut * 100 / front.strengthModifier
            EnemyMoveFrTrOut = EnemyMoveFrTrOut * 100 / front.strengthModifier

            EnemyMoveAllOut = EnemyMoveAllOut * 100 / front.strengthModifier
            EnemyMoveFrTrOut = EnemyMoveFrTrOut * 100 / front.strengthModifier

            FriendlyMoveAllOut = FriendlyMoveAllOut * front.strengthModifier / 100
            FriendlyMoveFrTrOut = FriendlyMoveFrTrOut * front.strengthModifier / 100
            FriendlyMoveAllOutAfter = FriendlyMoveAllOutAfter * front.strengthModifier / 100
            FriendlyMoveFrTrOutAfter = FriendlyMoveFrTrOutAfter * front.strengthModifier / 100

            FriendlyMoveAllOut = FriendlyMoveAllOut * front.strengthModifier / 100
            FriendlyMoveFrTrOut = FriendlyMoveFrTrOut * front.strengthModifier / 100
            FriendlyMoveAllOutAfter = FriendlyMoveAllOutAfter * front.strengthModifier / 100
            FriendlyMoveFrTrOutAfter = FriendlyMoveFrTrOutAfter * front.strengthModifier / 100
        End If
        ' On Stance 3 a positive front hex term is doubled, whichever speed flag is set.
        If front.Stance = 3 Then
            If SuperFastMovingEnemy = True And EnemyMoveAllOut > 0 Then
                EnemyMoveAllOut = EnemyMoveAllOut * 2
            ElseIf FastMovingEnemy = True And EnemyMoveAllOut > 0 Then
                EnemyMoveAllOut = EnemyMoveAllOut * 2
            ElseIf EnemyMoveAllOut > 0 Then
                EnemyMoveAllOut = EnemyMoveAllOut * 2
            End If
        End If
        ' After the quarter cut, a negative FriendlyMoveAllOut damps the total hex term by (1 -
        ' min(0.9, |term|)) twice: -0.5 leaves a quarter, and -0.9 or below leaves 1 percent. A
        ' negative FriendlyMoveFrTrOut damps the front hex term the same way, using a quarter of
        ' its size; any positive value left is then set to 0.
        EnemyMoveFrTrOut = EnemyMoveFrTrOut * 0.25
        If FriendlyMoveAllOut < 0 Then
            EnemyMoveFrTrOut = EnemyMoveFrTrOut * (1 - Math.Min(0.9, Math.Abs(FriendlyMoveAllOut)))
            EnemyMoveFrTrOut = EnemyMoveFrTrOut * (1 - Math.Min(0.9, Math.Abs(FriendlyMoveAllOut)))
        End If
        If FriendlyMoveFrTrOut < 0 Then
            EnemyMoveAllOut = EnemyMoveAllOut * (1 - Math.Min(0.9, Math.Abs(FriendlyMoveFrTrOut / 4)))
            EnemyMoveAllOut = EnemyMoveAllOut * (1 - Math.Min(0.9, Math.Abs(FriendlyMoveFrTrOut / 4)))
            If EnemyMoveAllOut > 0 Then EnemyMoveAllOut = 0
        End If
        ' Stance 3 doubles both hex terms again; Stance 2 doubles the two after supply terms
        ' instead.
        If front.Stance = 3 Then
            FriendlyMoveAllOutAfter = FriendlyMoveAllOutAfter * 1
            FriendlyMoveFrTrOutAfter = FriendlyMoveFrTrOutAfter * 1
            EnemyMoveAllOut = EnemyMoveAllOut * 2
            EnemyMoveFrTrOut = EnemyMoveFrTrOut * 2
        ElseIf front.Stance = 2 Then
            FriendlyMoveAllOutAfter = FriendlyMoveAllOutAfter * 2
            FriendlyMoveFrTrOutAfter = FriendlyMoveFrTrOutAfter * 2
        End If

        ' When scoring an attack on a hex whose enemySupply is beyond VAR_SUPPLY_MAXIMUM_RANGE,
        ' the enemy supply terms are skipped. Otherwise AddScore and ChangeScore start at 0 and
        ' become positive when the enemy out-of-supply ratio rose (init minus final is negative),
        ' weighted 12, 6 or 3 by enemy speed.
        Dim SupplyMultip As Integer = 1
        If IsAttack = True Then
            If enemySupply.Value(AttackX, AttackY) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                SupplyMultip = 0
            End If
        End If
        If SupplyMultip = 1 Then
            If SuperFastMovingEnemy = True Then
                AddScore -= 12 * (initEncRatio3 - finalEncRatio3)
                ChangeScore -= 12 * (initEncRatio4 - finalEncRatio4)
            ElseIf FastMovingEnemy = True Then
                AddScore -= 6 * (initEncRatio3 - finalEncRatio3)
                ChangeScore -= 6 * (initEncRatio4 - finalEncRatio4)
            Else
                AddScore -= 3 * (initEncRatio3 - finalEncRatio3)
                ChangeScore -= 3 * (initEncRatio4 - finalEncRatio4)
            End If
        End If
        ' The trace text has no effect on the score and is replaced by "x" when debugging is off.
        sc1 &= "BefMoveOwnAllOut: " & FriendlyMoveAllOutAfter.ToString & ", BefMoveOwnFrTrOut: " & FriendlyMoveFrTrOutAfter.ToString
        sc1 &= "AftMoveOwnAllOut: " & FriendlyMoveAllOut.ToString & ", AftMoveOwnFrTrOut: " & FriendlyMoveFrTrOut.ToString

        sc1 &= ", EnmAllOut: " & AddScore.ToString & ", EnmFrOut: " & ChangeScore.ToString
        sc1 &= ", HexTot: " & EnemyMoveFrTrOut.ToString & ", HexFr: " & EnemyMoveAllOut.ToString & ". "

        ' All ratio-scale terms are summed into FriendlyMoveAllOut, which carries the running
        ' total from here on.
        FriendlyMoveAllOut = FriendlyMoveAllOut + FriendlyMoveFrTrOut
        FriendlyMoveAllOut = FriendlyMoveAllOut + EnemyMoveAllOut
        FriendlyMoveAllOut = FriendlyMoveAllOut + EnemyMoveFrTrOut
        FriendlyMoveAllOut = FriendlyMoveAllOut + AddScore
        FriendlyMoveAllOut = FriendlyMoveAllOut + ChangeScore
        FriendlyMoveAllOut += FriendlyMoveAllOutAfter
        FriendlyMoveAllOut += FriendlyMoveFrTrOutAfter

        sc1 &= "*" & initOrigEnemyUnits.ToString & "/" & finalOrigEnemyUnits.ToString
        ' Reward for fewer enemy units left in the front area than at the start, outside contact.
        ' With some left, i8 = sqrt(init / final), squared once for Stance 3, once if fast and
        ' once if super fast, then capped at 3; the total gains 3 * |total| * (i8 - 1). Example: 8
        ' down to 2 gives 2, Stance 3 makes it 4, capped at 3, so a total of 0.5 gains 3. The gain
        ' is never negative, even when the total is.
        If initOrigEnemyUnits > finalOrigEnemyUnits And Not isContact Then
            If finalOrigEnemyUnits >= 1 Then
                i8 = ((initOrigEnemyUnits / finalOrigEnemyUnits) ^ 0.5)
                If front.Stance = 3 Then
                    i8 *= i8
                End If
                If FastMovingEnemy = True Then
                    i8 *= i8
                End If
                If SuperFastMovingEnemy = True Then
                    i8 *= i8
                End If

                sc1 &= " * EnmUnitHexTaken: *" & i8.ToString

                If i8 > 3 Then i8 = 3

                FriendlyMoveAllOut = FriendlyMoveAllOut + (3 * ((Math.Abs(FriendlyMoveAllOut * i8)) - Math.Abs(FriendlyMoveAllOut)))
            Else
                i8 = 3 * ((1 + initOrigEnemyUnits) ^ 0.5)
                If i8 > 3 Then i8 = 3
                sc1 &= " * EnmUnitHexTaken: *" & i8.ToString
                FriendlyMoveAllOut = FriendlyMoveAllOut + (1 * ((Math.Abs(FriendlyMoveAllOut * i8)) - Math.Abs(FriendlyMoveAllOut)))
            End If
        End If

        ' Friendly troops left in friendly-owned front hexes after the simulation. A loss against
        ' finalFriendlyUnits takes off three quarters of the lost fraction: 100 down to 60 is 0.4,
        ' so 0.3 of |total|, plus twice any positive hex term times that fraction.
        i7 = 0
        For x = 0 To Width
            For y = 0 To Height
                If FrontArea.Value(x, y) = front.FrontID And finalOwner.Value(x, y) = 1 Then
                    i7 += finalAllTroops.Value(x, y)
                End If
            Next
        Next

        If finalFriendlyUnits > i7 And finalFriendlyUnits > 0 Then
            i8 = 1 - (i7 / finalFriendlyUnits)
            sc1 &= " * FriendlyUnitsLost: *" & i8.ToString
            i8 = i8 * 0.75
            FriendlyMoveAllOut = FriendlyMoveAllOut - (Math.Abs(FriendlyMoveAllOut) * i8)
            If EnemyMoveAllOut > 0 Then FriendlyMoveAllOut = FriendlyMoveAllOut - (Math.Abs(EnemyMoveAllOut * 2) * i8)
            If EnemyMoveFrTrOut > 0 Then FriendlyMoveAllOut = FriendlyMoveAllOut - (Math.Abs(EnemyMoveFrTrOut * 2) * i8)
        End If

        ' Defensive zone bonus. Each front unit is placed at its last MoveTo or its current hex,
        ' and it counts as in the zone when VAR_MATRIX_ZONES there plus 1000000 equals frontid.
        ' TMovesInZone starts at 6 times the share of units in the zone, so 3 of 4 gives 4.5.
        ' DefZonenxt holds each distinct in-zone hex, with the number of units there as its
        ' weight.
        If front.DefensiveZone > 0 Then
            Dim DefZonenxt As New SimpleList
            Dim TMovesInZone As Single = 0
            Dim nrofunitinzone As Integer = 0
            Dim nrofunitinzone2 As Integer = 0
            Dim vx1, vy1 As Integer
            For ux = 0 To front.units.counter
                Dim crr1 As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(ux))
                If crr1 > -1 Then
                    vx1 = ai.game.Data.UnitObj(crr1).X
                    vy1 = ai.game.Data.UnitObj(crr1).Y
                    For i = 0 To MoveList.Counter
                        If MoveList.Move(i).UnitAIid = front.units.AIid(ux) Then
                            If MoveList.Move(i).MoveTo.onmap Then
                                vx1 = MoveList.Move(i).MoveTo.x
                                vy1 = MoveList.Move(i).MoveTo.y
                            End If
                        End If
                    Next

                    If ai.VAR_MATRIX_ZONES.Value(vx1, vy1) + 1000000 = front.frontid Then

                        nrofunitinzone += 1
                        If DefZonenxt.FindNr(vx1, vy1, -1, -1, -1, -1) > -1 Then
                            DefZonenxt.Weight(DefZonenxt.FindNr(vx1, vy1, -1, -1, -1, -1)) += 1
                        Else
                            DefZonenxt.Add(vx1, 1, vy1, 0, 0, 0, 0, False, False)
                        End If
                    Else
                        nrofunitinzone2 += 1
                    End If
                End If
            Next
            If (nrofunitinzone + nrofunitinzone2 > 0) Then TMovesInZone = (6 * nrofunitinzone / (nrofunitinzone + nrofunitinzone2))
            ' Second pass over the zone hexes in the window. nrofunitinzone is now reused for
            ' occupied zone hexes and nrofunitinzone2 for empty ones, and CountArray counts hexes
            ' per stack size under 20. tm ends holding the stack size of the last zone hex scanned
            ' (0 if that hex is empty), and only that size drives the loop below.
            If DefZonenxt.Counter > -1 Then

                Dim tm As Integer = 9999
                thei = 0
                Dim CountArray(21) As Integer
                nrofunitinzone = 0
                nrofunitinzone2 = 0
                For x = 0 To Width
                    For y = 0 To Height
                        If ai.VAR_MATRIX_ZONES.Value(GetRealX(x), y + Top) + 1000000 = front.frontid Then
                            thei = 0
                            For i = 0 To DefZonenxt.Counter
                                vx1 = DefZonenxt.id(i)
                                vy1 = DefZonenxt.data1(i)
                                If vx1 = GetRealX(x) And vy1 = y + Top Then
                                    tm = DefZonenxt.weight(i)
                                    thei += DefZonenxt.weight(i)
                                End If
                            Next
                            If thei = 0 Then
                                tm = 0
                                nrofunitinzone2 += 1
                            Else
                                nrofunitinzone += 1
                            End If
                            If tm < 20 Then
                                CountArray(tm) += 1
                            End If
                        End If
                    Next
                Next
                ' Half the value is kept and the other half is scaled by the occupied share: 4.5
                ' with 2 of 4 hexes occupied gives 3.375. The value is then multiplied by (0.8 +
                ' 0.2 * tm) once per hex of that stack size. An empty last hex shrinks it by 0.8
                ' per empty hex, size 1 leaves it unchanged and size 2 raises it 1.2 times per
                ' hex.
                If tm < 20 Then
                    TMovesInZone = (TMovesInZone * 0.5) + (TMovesInZone * 0.5 * nrofunitinzone / (nrofunitinzone + nrofunitinzone2))
                    For i = 1 To CountArray(tm)
                        TMovesInZone = (TMovesInZone * 0.8) + (TMovesInZone * 0.2 * tm)
                    Next
                End If
            End If

            sc1 &= " ,DefZ-Extra:+" & TMovesInZone.ToString
            FriendlyMoveAllOut += TMovesInZone
        End If

        ' From here on the total is in points: the ratio sum is multiplied by 1000, so 0.25
        ' becomes 250. Later bonuses and penalties are plain numbers or shares of the running
        ' total.
        FriendlyMoveAllOut *= 1000

        ' Bonus when the weighted distance sum at destinations is below the sum at origins.
        ' ret_pts = 5 * (FrontDist / FrontDistMult - 1), doubled for each speed flag, capped at 2,
        ' cut to an eighth in contact and floored at 0. Example: 1200 over 1000 gives 1, and with
        ' FastMovingEnemy, 2.
        If FrontDist > FrontDistMult Then
            If FrontDistMult < 1 Then FrontDistMult = 1
            ret_pts = (FrontDist / FrontDistMult) - 1
            ret_pts = ret_pts * 5
            If SuperFastMovingEnemy = True Then
                ret_pts = ret_pts * 2
            End If
            If FastMovingEnemy = True Then
                ret_pts = ret_pts * 2
            End If
            If ret_pts > 2 Then ret_pts = 2
            If isContact Then
                ret_pts = ret_pts / 8
            End If
            If ret_pts < 0 Then ret_pts = 0


            ' Size of the bonus: Stance 3 adds 250 per point plus 0.35 * ret_pts * |total|. Stance
            ' 2 scales by weight1, the largest single approach, from 1000 and 0.45 at 4 or more
            ' steps down to 150 and 0.2; other stances use 30 and 0.1. Example: Stance 2, weight1
            ' 3, ret_pts 1 and total 2000 add 600 + 700.
            If front.Stance = 3 Then
                FriendlyMoveAllOut = FriendlyMoveAllOut + (250 * ret_pts) + (Math.Abs(ret_pts * Math.Abs(FriendlyMoveAllOut)) * 0.35)
            ElseIf front.Stance = 2 Then
                If weight1 >= 4 Then
                    FriendlyMoveAllOut = FriendlyMoveAllOut + (1000 * ret_pts) + (Math.Abs(ret_pts * FriendlyMoveAllOut) * 0.45)
                ElseIf weight1 >= 3 Then
                    FriendlyMoveAllOut = FriendlyMoveAllOut + (600 * ret_pts) + (Math.Abs(ret_pts * FriendlyMoveAllOut) * 0.35)
                ElseIf weight1 >= 2 Then
                    FriendlyMoveAllOut = FriendlyMoveAllOut + (300 * ret_pts) + (Math.Abs(ret_pts * FriendlyMoveAllOut) * 0.25)
                Else
                    FriendlyMoveAllOut = FriendlyMoveAllOut + (150 * ret_pts) + (Math.Abs(ret_pts * FriendlyMoveAllOut) * 0.2)
                End If
            Else

                FriendlyMoveAllOut = FriendlyMoveAllOut + (30 * ret_pts) + (Math.Abs(ret_pts * FriendlyMoveAllOut) * 0.1)
            End If
        End If

        ' Attack bonus on Stance 3 when VAR_DC4_ATTACKUNIT_IS_IMPORTANT is set, where only the
        ' first non-artillery attack in the list counts. The defender's share of enemyPower sets a
        ' divisor from 15 under 33 percent down to 4 at 130 percent or more. The defender's troops
        ' are capped at enemyPower and tripled when the hex is out of enemy supply.
        If front.Stance = 3 Then
            If ai.VAR_DC4_ATTACKUNIT_IS_IMPORTANT Then
                tan = 1
                For i = 0 To MoveList.Counter
                    If MoveList.Move(i).AttackOn.onmap And MoveList.Move(i).IsArt = False Then

                        Dim AttackUnitAIid As Integer = MoveList.Move(i).UnitAIid
                        thei5 = front.units.FindAiIDSlot(AttackUnitAIid)
                        thei = 15
                        weight1 = origAllTroops.Value(GetMatrixX(MoveList.Move(i).AttackOn.x), MoveList.Move(i).AttackOn.y - Top)

                        If weight1 > front.enemyPower Then weight1 = front.enemyPower
                        If enemySupply.Value(GetMatrixX(MoveList.Move(i).AttackOn.x), MoveList.Move(i).AttackOn.y - Top) >= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                            weight1 *= 3
                        End If
                        alltnrofhex = (100 * weight1) / front.enemyPower
                        If alltnrofhex < 33 Then
                            thei = 15
                        ElseIf alltnrofhex < 66 Then
                            thei = 12
                        ElseIf alltnrofhex < 95 Then
                            thei = 9
                        ElseIf alltnrofhex < 130 Then
                            thei = 6
                        Else
                            thei = 4
                        End If
                        ' The share, averaged with 33, becomes a multiplier over 50, and |Score|
                        ' is added before that multiplier. Example: enemyPower 100 and troops 40
                        ' give 40 percent, divisor 12 and multiplier (33 + 40) / 2 = 36.5, stored
                        ' as 36. With a total of 6000 and Score 0, i8 = 500 * 36 / 50 = 360.
                        alltnrofhex = (33 + alltnrofhex) / 2
                        i8 = Math.Max(50, Math.Abs(FriendlyMoveAllOut / thei))
                        i8 = i8 + Math.Abs(Score)
                        i8 = i8 * alltnrofhex / 50
                        ' Zone type 1 scales further by friendly units per enemy unit in the front
                        ' area; a ratio above 3 is compressed to 2 + sqrt(r - 2), and no enemies
                        ' gives 3. The result is divided by the strength modifier share when that
                        ' is under 100, then multiplied by 3, 2 or 1.5 at average strength 4.66,
                        ' 4.3 or 4.1.
                        If front.Stance = 3 And ai.VAR_ZONES_TYPE = 1 Then
                            If enemyUnitsInFrontArea > 0 Then
                                tan = (front.units.counter + 1) / enemyUnitsInFrontArea
                                If tan > 3 Then
                                    tan = 2 + ((tan - 2) ^ 0.5)
                                End If
                            Else
                                tan = 3
                            End If
                            If front.strengthModifier < 100 AndAlso front.strengthModifier > 0 Then
                                tan = tan * 100 / front.strengthModifier
                            End If
                            i8 *= tan
                            If front.AverageStrength >= 4.66 Then
                                i8 *= 3
                            ElseIf front.AverageStrength >= 4.3 Then
                                i8 *= 2
                            ElseIf front.AverageStrength >= 4.1 Then
                                i8 *= 1.5
                            End If
                        End If
                        sc1 &= " ,AttackTakingPlaceBonus: +" & i8.ToString
                        FriendlyMoveAllOut = FriendlyMoveAllOut + i8
                        Exit For
                    End If
                Next
                ' A separate bonus for the first attack by a unit listed in artUnits: a quarter of
                ' max(50, |total| / 20), so a total of 6000 adds 75.
                For i = 0 To MoveList.Counter
                    If MoveList.Move(i).AttackOn.onmap Then
                        Dim ArtUnitAIid As Integer = MoveList.Move(i).UnitAIid
                        If front.artUnits.FindAiIDSlot(ArtUnitAIid) > -1 Then
                            alltnrofhex = 25
                            i9 = Math.Max(50, Math.Abs(FriendlyMoveAllOut / 20))
                            i9 = i9 * alltnrofhex / 100
                            sc1 &= " ,ArtilleryAttackTakingPlaceBonus: +" & i9.ToString
                            FriendlyMoveAllOut = FriendlyMoveAllOut + i9
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        ' Each unit's destination is scored unless its VAR_MATRIX_RETREAT value lies from 1 to 99.
        ' The score is by how far enemy distance there differs from RetreatToEnmDist, times |100 +
        ' F| and divided by the fourth root of front.units.counter (at least 1). Exact match gives 2,
        ' one farther 0.5, two or more farther 0.2 and one closer 0.15; two closer gives -0.05, three
        ' -0.15, four or more -0.25.
        If RetreatToEnmDist > -1 Then
            ' Position is the unit's last MoveTo, else its current hex, in real coordinates.
            ' VAR_MATRIX_RETREAT is read there, and enemyDistance after conversion to window
            ' coordinates.
            For ux = 0 To front.units.counter
                Dim crr1 As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(ux))
                If crr1 > -1 Then
                    Dim vx1 As Integer = ai.game.Data.UnitObj(crr1).X
                    Dim vy1 As Integer = ai.game.Data.UnitObj(crr1).Y
                    For i = 0 To MoveList.Counter
                        If MoveList.Move(i).UnitAIid = front.units.AIid(ux) Then
                            If MoveList.Move(i).MoveTo.onmap Then
                                vx1 = MoveList.Move(i).MoveTo.x
                                vy1 = MoveList.Move(i).MoveTo.y
                            End If
                        End If
                    Next
                    If ai.VAR_MATRIX_RETREAT.Value(vx1, vy1) = 0 Or ai.VAR_MATRIX_RETREAT.Value(vx1, vy1) >= 100 Then
                        crr1 = (enemyDistance.Value(GetMatrixX(vx1), vy1 - Top) - RetreatToEnmDist)
                        ' Each unit's bonus is computed from the total as already changed by
                        ' earlier units, so list order affects the sum. Example: a total of 900
                        ' and counter 15 give a fourth root of about 1.97, and an exact match adds
                        ' 2000 / 1.97 = 1016.
                        If crr1 = 0 Then
                            FriendlyMoveAllOut += CInt(Math.Abs((100 + FriendlyMoveAllOut) * 2) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        End If
                        If crr1 = 1 Then
                            FriendlyMoveAllOut += CInt(Math.Abs((100 + FriendlyMoveAllOut) * 0.5) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        End If
                        If crr1 = -1 Then
                            FriendlyMoveAllOut += CInt(Math.Abs((100 + FriendlyMoveAllOut) * 0.15) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        End If
                        If crr1 >= 2 Then
                            FriendlyMoveAllOut += CInt(Math.Abs((100 + FriendlyMoveAllOut) * 0.2) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        End If
                        If crr1 = -2 Then
                            FriendlyMoveAllOut -= CInt(Math.Abs((100 + FriendlyMoveAllOut) * 0.05) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        End If
                        If crr1 = -3 Then
                            FriendlyMoveAllOut -= CInt(Math.Abs((100 + FriendlyMoveAllOut) * 0.15) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        End If
                        If crr1 <= -4 Then
                            FriendlyMoveAllOut -= CInt(Math.Abs((100 + FriendlyMoveAllOut) * 0.25) / Math.Sqrt(Math.Sqrt(Math.Max(1, front.units.counter))))
                        End If
                    End If
                End If
            Next
        End If

        ' INTERCEPTION FOR ALL UNITS
        If ai.game.Data.RuleVar(eRuleVar.enemyWithdrawalInterceptionRoundsLimit) > 0 Then
            ' Interception penalty, only when the interception rounds limit rule is above 0, and
            ' not for strong offensive fronts. Zone type 1 skips Stance 3 with a modifier under
            ' 100 or strength 4.1 or more; zone type 2 and up skip Stance 3 with a modifier under
            ' 80 or strength 4.35 or more.
            Dim IsValid As Boolean = False
            If ai.VAR_ZONES_TYPE = 1 And Not (front.Stance = 3 And (front.strengthModifier < 100 Or front.AverageStrength >= 4.1)) Then
                IsValid = True

            End If
            If ai.VAR_ZONES_TYPE >= 2 And Not (front.Stance = 3 And (front.strengthModifier < 80 Or front.AverageStrength >= 4.35)) Then
                IsValid = True

            End If
            If IsValid Then

                Dim divider As Integer = front.units.counter + front.artUnits.counter + 2
                Dim nrofunitout As Integer = 0
                Dim nrofunitout75 As Integer = 0
                Dim nrofunitout25 As Integer = 0
                Dim totalenemypower As Integer = 0
                Dim totalenemynr As Integer = 0
                For i = 0 To MoveList.Counter
                    If MoveList.Move(i).MoveTo.onmap Then
                        Dim CurrentUnit As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)
                        bx = MoveList.Move(i).MoveTo.x
                        by = MoveList.Move(i).MoveTo.y
                        ' A destination counts as easy, and draws no penalty, on terrain flagged
                        ' FuzzyOwnerAssured, with a bridge, or with 3 or more roads. On Stance 2
                        ' with ProdBonus above 0 it is also easy when enemy-held neighbours plus
                        ' twice the off-map ones reach 3, or when any neighbour is off-map.
                        Dim easyHexes As Boolean = False
                        If bx > -1 And by > -1 Then
                            If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(bx, by).LandscapeType).FuzzyOwnerAssured Then
                                easyHexes = True
                            End If
                            If ai.game.HandyFunctionsObj.HasHexBridge(bx, by, 0) Then
                                easyHexes = True
                            End If
                            If ai.game.HandyFunctionsObj.HexRoadCount(bx, by, 0) >= 3 Then
                                easyHexes = True
                            End If
                        End If
                        If front.Stance = 2 And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 Then
                            Dim xnx As Integer = 0
                            Dim xmx As Integer = 0
                            For x = 1 To 6
                                Dim xy1 As Coordinate = ai.game.HandyFunctionsObj.HexNeighbour(bx, by, 0, x)
                                If xy1.onmap Then
                                    If ai.game.Data.MapObj(0).HexObj(xy1.x, xy1.y).Regime <> ai.game.Data.Turn AndAlso ai.game.Data.MapObj(0).HexObj(xy1.x, xy1.y).UnitCounter > -1 Then
                                        xnx += 1
                                    End If
                                Else
                                    xnx += 2
                                    xmx += 1
                                End If
                            Next
                            If xnx >= 3 Or xmx > 0 Then
                                easyHexes = True
                            End If
                        End If
                        If easyHexes = False Then
                            ' Exposure starts from the enemy distance at the destination, capped
                            ' at 4. It is zeroed when EnemyMoveLimit at the unit's current hex is
                            ' under 2, or under a third of the value at the destination. Distances
                            ' 1..4 then become 4..1.
                            Dim xxy As Integer = Math.Min(4, enemyDistance.Value(GetMatrixX(bx), by - Top))
                            If EnemyUnitCounter > -1 Then
                                If EnemyMoveLimit.Value(GetMatrixX(ai.game.Data.UnitObj(CurrentUnit).X), ai.game.Data.UnitObj(CurrentUnit).Y - Top) < 2 Then
                                    xxy = 0
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(ai.game.Data.UnitObj(CurrentUnit).X), ai.game.Data.UnitObj(CurrentUnit).Y - Top) < EnemyMoveLimit.Value(GetMatrixX(bx), by - Top) / 3 Then
                                    xxy = 0
                                End If
                            End If
                            If xxy > 0 And xxy < 5 Then
                                xxy = 5 - xxy
                                ' A unit keeps its value only when its origin is within
                                ' VAR_SUPPLY_25PERCENT_RANGE both after the simulation and in the
                                ' backup taken before it. Low offensive modifiers raise the value:
                                ' ×4 under -50, ×2 under -25 and ×1.33 under -5, so 3 becomes 4
                                ' after Integer rounding. Attacking moves halve it, rounding up.
                                Dim OffensiveMod As Integer = GetAverageOffensiveMod2(CurrentUnit)
                                If friendlySupplyMatrix.Value(GetMatrixX(ai.game.Data.UnitObj(CurrentUnit).X), ai.game.Data.UnitObj(CurrentUnit).Y - Top) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                    xxy = 0
                                ElseIf friendlySupplyBackup.Value(GetMatrixX(ai.game.Data.UnitObj(CurrentUnit).X), ai.game.Data.UnitObj(CurrentUnit).Y - Top) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                    If OffensiveMod < -50 Then
                                        xxy *= 4
                                    ElseIf OffensiveMod < -25 Then
                                        xxy *= 2
                                    ElseIf OffensiveMod < -5 Then
                                        xxy *= 1.33
                                    End If
                                Else
                                    xxy = 0
                                End If
                                If MoveList.Move(i).AttackOn.onmap Then
                                    xxy = Math.Ceiling(xxy / 2)
                                End If
                                ' Remaining action points after the move: the unit's lowest AP
                                ' minus the move cost to the destination, taken from its slot in
                                ' units, else in artUnits. A unit in neither list still adds to
                                ' the totals but goes into no bucket.
                                If xxy > 0 Then
                                    totalenemypower += xxy
                                    totalenemynr += 1
                                    Dim xid2 As Integer = front.units.FindUnrSlot(CurrentUnit)
                                    Dim xid3 As Integer = ai.game.HandyFunctionsObj.GetLowestAp(CurrentUnit, False)
                                    If xid2 > -1 Then
                                        weight1 = MoveCostMove(xid2).Value(GetMatrixX(bx), by - Top)
                                        xid3 -= weight1
                                    Else
                                        xid2 = front.artUnits.FindUnrSlot(CurrentUnit)
                                        If xid2 > -1 Then
                                            weight1 = MoveCostArtMove(xid2).Value(GetMatrixX(bx), by - Top)
                                            xid3 -= weight1
                                        End If
                                    End If
                                    ' Enemy pressure at the destination scales the exposure: under
                                    ' 5 to 0, under 25 to 1, under 50 to half. The unit then goes
                                    ' into a bucket by remaining AP against the rule limit: 20
                                    ' times the limit or more, 10 times or more, or below.
                                    If enemyPressureFull.Value(GetMatrixX(bx), by - Top) < 5 Then
                                        xxy = 0
                                    ElseIf enemyPressureFull.Value(GetMatrixX(bx), by - Top) < 25 Then
                                        xxy = 1
                                    ElseIf enemyPressureFull.Value(GetMatrixX(bx), by - Top) < 50 Then
                                        xxy = xxy / 2
                                    End If
                                    If xid2 > -1 Then
                                        If xid3 >= ai.game.Data.RuleVar(eRuleVar.enemyWithdrawalInterceptionRoundsLimit) * 20 Then
                                            nrofunitout75 += xxy
                                        ElseIf xid3 >= ai.game.Data.RuleVar(eRuleVar.enemyWithdrawalInterceptionRoundsLimit) * 10 Then
                                            nrofunitout += xxy
                                        Else
                                            nrofunitout25 += xxy
                                        End If
                                    End If
                                End If

                            End If

                        End If

                    End If
                Next
                ' ChangeScore is reused here after its earlier value was summed in. The base is
                ' max(15, |total| / 24) times the average exposure, doubled on Stance 2 when the
                ' average is above 3. Only the first non-empty bucket, in the order low AP,
                ' middle, high AP, counts, at full, half and 0.2 weight, divided by the units in
                ' all buckets. Example: a total of 4800 gives 200, and an average of 3 gives 600;
                ' two low-AP and two middle units give 600 * 2 / 4 = 300, doubled in contact.
                If nrofunitout25 > 0 Or nrofunitout > 0 Or nrofunitout75 > 0 Then
                    totalenemypower = totalenemypower / totalenemynr
                    encRatio3 = Math.Max(15, Math.Abs(FriendlyMoveAllOut / 24))
                    ChangeScore = 0
                    encRatio3 *= totalenemypower

                    If front.Stance = 2 And totalenemypower > 3 Then
                        encRatio3 *= 2
                    End If
                    If nrofunitout25 > 0 Then
                        ChangeScore += encRatio3 * nrofunitout25
                    ElseIf nrofunitout > 0 Then
                        ChangeScore += (encRatio3 * 0.5 * nrofunitout)
                    ElseIf nrofunitout75 > 0 Then
                        ChangeScore += (encRatio3 * 0.2 * nrofunitout75)
                    End If
                    ChangeScore /= (nrofunitout25 + nrofunitout + nrofunitout75)
                    If isContact Then
                        ChangeScore *= 2
                    End If
                    sc1 &= " ,InterceptOplostPenalty: -" & ChangeScore.ToString
                    FriendlyMoveAllOut = FriendlyMoveAllOut - ChangeScore
                End If

            End If

        End If
        ' Escort score for units that need protection, artillery list first and then regular
        ' units. FriendlyMoveAllOut2 keeps the total from before this block, so the trace can show
        ' the net change.
        Dim FriendlyMoveAllOut2 As Single = FriendlyMoveAllOut
        For cv As Integer = 1 To 2
            Dim crr1 As AIUnitList
            If cv = 1 Then crr1 = front.artUnits
            If cv = 2 Then crr1 = front.units

            For x = 0 To crr1.counter
                Dim CurrentUnit As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(crr1.AIid(x))

                If CurrentUnit > -1 Then
                    If isUnitThatNeedsProtection(CurrentUnit) = True Then
                        thei = 0
                        tan = 0
                        bx = ai.game.Data.UnitObj(CurrentUnit).X
                        by = ai.game.Data.UnitObj(CurrentUnit).Y
                        ' The unit's hex is its last MoveTo, else its current position. thei sums
                        ' the power of protecting units that move into that hex, plus protecting
                        ' units already there that have no MoveTo of their own in the list.
                        For i = 0 To MoveList.Counter
                            If MoveList.Move(i).MoveTo.onmap = True Then
                                If CurrentUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid) Then
                                    bx = MoveList.Move(i).MoveTo.x
                                    by = MoveList.Move(i).MoveTo.y
                                End If
                            End If
                        Next
                        For i = 0 To MoveList.Counter
                            Dim MoveListUnit As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(i).UnitAIid)
                            If isUnitThatProtects(CurrentUnit, MoveListUnit) Then
                                If MoveList.Move(i).MoveTo.onmap = True Then
                                    Dim mvx As Integer = MoveList.Move(i).MoveTo.x
                                    Dim mvy As Integer = MoveList.Move(i).MoveTo.y
                                    If mvx = bx And mvy = by Then
                                        thei += ai.game.Data.UnitObj(MoveListUnit).TempUnitPowerAbs
                                    End If
                                End If
                            End If
                        Next

                        For i = 0 To ai.game.Data.MapObj(0).HexObj(bx, by).UnitCounter
                            Dim TmpUnit As Integer = ai.game.Data.MapObj(0).HexObj(bx, by).UnitList(i)
                            If isUnitThatProtects(CurrentUnit, TmpUnit) Then
                                If ai.game.Data.UnitObj(TmpUnit).X = bx And ai.game.Data.UnitObj(TmpUnit).Y = by Then
                                    For y = 0 To MoveList.Counter
                                        If MoveList.Move(y).MoveTo.onmap Then
                                            If TmpUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(y).UnitAIid) Then
                                                TmpUnit = -1
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    If TmpUnit > -1 Then thei += ai.game.Data.UnitObj(TmpUnit).TempUnitPowerAbs
                                End If
                            End If
                        Next
                        ' Weight2 grades the danger at that hex. It is 0.33 when the hex lies
                        ' outside the window and 0 when no enemies are known. Otherwise it runs
                        ' from 0.95 (within 1 step and EnemyMoveLimit above 30) down to 0.01
                        ' (within 6 and above 5), else 0.
                        Dim Weight2 As Single = 0.33
                        If GetMatrixX(bx) <= Width And GetMatrixX(bx) >= 0 Then
                            If by - Top <= Height And by - Top >= 0 Then
                                If EnemyUnitCounter > -1 And Not IsNothing(EnemyMoveLimit) Then
                                    If enemyDistance.Value(GetMatrixX(bx), by - Top) <= 1 And EnemyMoveLimit.Value(GetMatrixX(bx), by - Top) > 30 Then
                                        Weight2 = 0.95
                                    ElseIf enemyDistance.Value(GetMatrixX(bx), by - Top) <= 2 And EnemyMoveLimit.Value(GetMatrixX(bx), by - Top) > 25 Then
                                        Weight2 = 0.7
                                    ElseIf enemyDistance.Value(GetMatrixX(bx), by - Top) <= 3 And EnemyMoveLimit.Value(GetMatrixX(bx), by - Top) > 20 Then
                                        Weight2 = 0.4
                                    ElseIf enemyDistance.Value(GetMatrixX(bx), by - Top) <= 4 And EnemyMoveLimit.Value(GetMatrixX(bx), by - Top) > 15 Then
                                        Weight2 = 0.2
                                    ElseIf enemyDistance.Value(GetMatrixX(bx), by - Top) <= 5 And EnemyMoveLimit.Value(GetMatrixX(bx), by - Top) > 10 Then
                                        Weight2 = 0.05
                                    ElseIf enemyDistance.Value(GetMatrixX(bx), by - Top) <= 6 And EnemyMoveLimit.Value(GetMatrixX(bx), by - Top) > 5 Then
                                        Weight2 = 0.01
                                    Else
                                        Weight2 = 0

                                    End If

                                Else
                                    Weight2 = 0
                                End If
                            End If
                        End If
                        ' Units that really need protection and have a weight of 0.05 or more get
                        ' 8 times the weight, eased to 0.33..0.8 of that where EnemyMoveLimit is
                        ' 30 or less. Other units take a quarter on Stance 3 or half otherwise.
                        ' They are then cut to 0, an eighth, a quarter or a half at EnemyMoveLimit
                        ' up to 2, 10, 20 and 30.
                        If isUnitThatReallyNeedsProtection(CurrentUnit) And Weight2 >= 0.05 Then
                            Weight2 *= 8
                            If EnemyUnitCounter > -1 Then
                                If EnemyMoveLimit.Value(GetMatrixX(bx), by - Top) <= 2 Then
                                    Weight2 *= 0.33
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(bx), by - Top) <= 10 Then
                                    Weight2 *= 0.5
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(bx), by - Top) <= 20 Then
                                    Weight2 *= 0.66
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(bx), by - Top) <= 30 Then
                                    Weight2 *= 0.8
                                End If
                            End If
                        Else
                            If front.Stance = 3 Then
                                Weight2 *= 0.25
                            Else
                                Weight2 *= 0.5
                            End If
                            If EnemyUnitCounter > -1 Then
                                If EnemyMoveLimit.Value(GetMatrixX(bx), by - Top) <= 2 Then
                                    Weight2 = 0
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(bx), by - Top) <= 10 Then
                                    Weight2 /= 8
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(bx), by - Top) <= 20 Then
                                    Weight2 /= 4
                                ElseIf EnemyMoveLimit.Value(GetMatrixX(bx), by - Top) <= 30 Then
                                    Weight2 /= 2
                                End If
                            End If
                        End If

                        ' encRatio5 is reused to keep Weight2 before it is divided by sqrt(list
                        ' size) and by 2. Escort power over twice the unit's power gives a bonus,
                        ' over once a smaller one, over a quarter nothing, a quarter or less a
                        ' small penalty, and no escort the largest penalty. Example: weight 0.95 *
                        ' 8 = 7.6, a list of 4, power 100 and no escort give -0.1 * 100 * 1.9 -
                        ' 200 * 7.6 = -1539.
                        encRatio5 = Weight2
                        Weight2 /= (crr1.counter + 1) ^ 0.5
                        weight1 = ai.game.Data.UnitObj(CurrentUnit).TempUnitPowerAbs
                        Weight2 /= 2

                        If Weight2 > 0 And weight1 > 0 Then

                            If thei > 0 Then

                                If thei > weight1 * 2 Then

                                    FriendlyMoveAllOut += Math.Abs((0.1 * weight1 * (Weight2 * 1)))
                                    FriendlyMoveAllOut += 100 * encRatio5
                                ElseIf thei > weight1 * 1 Then
                                    FriendlyMoveAllOut += Math.Abs((0.1 * weight1 * (Weight2 * 0.5)))
                                    FriendlyMoveAllOut += 50 * encRatio5
                                ElseIf thei > weight1 * 0.25 Then '
                                Else
                                    FriendlyMoveAllOut -= Math.Abs((0.1 * weight1 * (Weight2 * 0.25)))
                                    FriendlyMoveAllOut -= 50 * encRatio5
                                End If
                            Else
                                FriendlyMoveAllOut -= Math.Abs((0.1 * weight1 * (Weight2 * 1)))
                                FriendlyMoveAllOut -= 200 * encRatio5
                            End If
                        End If

                    End If
                End If
            Next
        Next
        If FriendlyMoveAllOut <> FriendlyMoveAllOut2 Then
            thei = FriendlyMoveAllOut - FriendlyMoveAllOut2
            sc1 &= " ,Art(+Pz)UnitsProtection: " & thei.ToString
        End If
        ' Per-move adjustments. uni is set only for a move with MoveTo when no later entry of the
        ' same unit has a MoveTo without an attack. It also needs at least two front units
        ' (counter 1 or more), so the divisions by front.units.counter below never divide by zero.
        For x = 0 To MoveList.Counter
            Dim uni As Integer = -1
            If MoveList.Move(x).MoveTo.onmap = True Then
                tx = GetMatrixX(MoveList.Move(x).MoveTo.x)
                ty = MoveList.Move(x).MoveTo.y - Top
                uni = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(x).UnitAIid)
                For wx As Integer = x + 1 To MoveList.Counter ' does it reach the final unit in the hex
                    If uni = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(wx).UnitAIid) Then
                        If MoveList.Move(wx).MoveTo.onmap And Not MoveList.Move(wx).AttackOn.onmap Then
                            uni = -1
                        End If
                    End If
                Next
                If front.units.counter < 1 Then uni = -1
            End If
            ' Stacking penalty for non-attack moves: when hex stack points plus the unit's points
            ' exceed VAR_HEX_STACK_REGULAR, the cost is 25 plus the overflow share of |total| over
            ' sqrt(counter). Example: limit 10, stack 15, total 4000 and counter 3 give 4000 * 0.5
            ' / 1.73 = 1155, so 1180 in all.
            If uni > -1 And MoveList.Move(x).AttackOn.onmap = False Then
                thei = ai.game.HandyFunctionsObj.GetHexStackPts(GetRealX(tx), ty + Top, 0) + ai.game.HandyFunctionsObj.GetUnitStackPts(uni)
                If thei > ai.VAR_HEX_STACK_REGULAR Then
                    sc1 &= "*OverStack: -" & (25 + CInt(Math.Abs(FriendlyMoveAllOut * ((thei / ai.VAR_HEX_STACK_REGULAR) - 1)) / Math.Sqrt(front.units.counter))).ToString
                    FriendlyMoveAllOut = FriendlyMoveAllOut - (25 + CInt(Math.Abs(FriendlyMoveAllOut * ((thei / ai.VAR_HEX_STACK_REGULAR) - 1)) / Math.Sqrt(front.units.counter)))

                End If
            End If
            ' Defensive zone. A unit outside the zone moving in gains 1000 + 0.3 |Score|. One
            ' moving elsewhere gains (old minus new distance to the front's average coordinate)
            ' times (400 + 0.2 |Score|), so 6 to 4 steps with Score 5000 adds 2800, and moving
            ' away subtracts. A unit already in the zone that leaves it loses 600 + 0.3 |Score|.
            If uni > -1 Then
                If front.DefensiveZone > 0 And ai.VAR_MATRIX_ZONES.Value(ai.game.Data.UnitObj(uni).X, ai.game.Data.UnitObj(uni).Y) + 1000000 <> front.frontid Then
                    If ai.VAR_MATRIX_ZONES.Value(GetRealX(tx), ty + Top) + 1000000 = front.frontid Then
                        FriendlyMoveAllOut += 1000 + CInt(Math.Abs(Score) * 0.3)
                    Else
                        Dim xy1 As Coordinate = front.GetAverageFrontCoordinate(front.frontid - 1000000)
                        thei = ai.game.HandyFunctionsObj.Distance(GetRealX(tx), ty + Top, 0, xy1.x, xy1.y, 0, 9999)
                        tan = ai.game.HandyFunctionsObj.Distance(ai.game.Data.UnitObj(uni).X, ai.game.Data.UnitObj(uni).Y, 0, xy1.x, xy1.y, 0, 9999)
                        FriendlyMoveAllOut += (tan - thei) * (400 + CInt(Math.Abs(Score) * 0.2))
                    End If
                End If
                If front.DefensiveZone > 0 And ai.VAR_MATRIX_ZONES.Value(ai.game.Data.UnitObj(uni).X, ai.game.Data.UnitObj(uni).Y) + 1000000 = front.frontid Then
                    If ai.VAR_MATRIX_ZONES.Value(GetRealX(tx), ty + Top) + 1000000 <> front.frontid Then
                        FriendlyMoveAllOut -= 600 + CInt(Math.Abs(Score) * 0.3)
                    End If
                End If
            End If
            ' A retreatBackup value of 0 at the origin is read as 100. On a Stance 2 FrontType 1
            ' front with both ends in this front area, each case adds a share of |total| over the
            ' fourth root of counter. Moving from 50 or less into 200 or more costs 225 plus a
            ' half share, and into anything higher 25 plus 0.15. Moving into a lower value gains
            ' the difference plus 0.15. Staying at 25 while leaving a hex of two or more units for
            ' an empty one gains 75 plus 0.15.
            If uni > -1 And tx <= Width And ty <= Height Then
                Dim ox As Integer = GetMatrixX(ai.game.Data.UnitObj(uni).X)
                Dim oy As Integer = ai.game.Data.UnitObj(uni).Y - Top
                Dim retreatFrom As Integer = retreatBackup.Value(ox, oy)
                If retreatFrom = 0 Then retreatFrom = 100
                Dim retreatTo As Integer = retreatBackup.Value(tx, ty)

                If (front.FrontType = 1 And front.Stance = 2) AndAlso (FrontArea.Value(ox, oy) = front.FrontID And FrontArea.Value(tx, ty) = front.FrontID) Then
                    If retreatFrom <= 50 And retreatTo >= 200 Then
                        sc1 &= "*MoveFromIdealHoldIntoBIGRetreatProne: -" & (225 + CInt(Math.Abs((FriendlyMoveAllOut * 0.5)) / Math.Sqrt(Math.Sqrt(front.units.counter)))).ToString
                        FriendlyMoveAllOut = FriendlyMoveAllOut - (225 + CInt(Math.Abs((FriendlyMoveAllOut * 0.5)) / Math.Sqrt(Math.Sqrt(front.units.counter))))
                    ElseIf retreatFrom <= 50 And retreatTo > retreatFrom Then
                        sc1 &= "*MoveToMoreRetreatProne: -" & (25 + CInt(Math.Abs((FriendlyMoveAllOut * 0.15)) / Math.Sqrt(Math.Sqrt(front.units.counter)))).ToString
                        FriendlyMoveAllOut = FriendlyMoveAllOut - (25 + CInt(Math.Abs((FriendlyMoveAllOut * 0.15)) / Math.Sqrt(Math.Sqrt(front.units.counter))))
                    ElseIf retreatFrom > retreatTo Then
                        sc1 &= "*MoveIntoLessRetreatProne: " & (retreatFrom - retreatTo + CInt(Math.Abs((FriendlyMoveAllOut * 0.15)) / Math.Sqrt(Math.Sqrt(front.units.counter)))).ToString
                        FriendlyMoveAllOut += retreatFrom - retreatTo + CInt(Math.Abs((FriendlyMoveAllOut * 0.15)) / Math.Sqrt(Math.Sqrt(front.units.counter)))
                    ElseIf retreatFrom = retreatTo And retreatFrom = 25 And ai.game.Data.MapObj(0).HexObj(GetRealX(ox), oy + Top).UnitCounter > 0 And ai.game.Data.MapObj(0).HexObj(GetRealX(tx), ty + Top).UnitCounter = -1 Then
                        sc1 &= "*MoveFrom25to25: " & (75 + CInt(Math.Abs((FriendlyMoveAllOut * 0.15)) / Math.Sqrt(Math.Sqrt(front.units.counter)))).ToString
                        FriendlyMoveAllOut += 75 + CInt(Math.Abs((FriendlyMoveAllOut * 0.15)) / Math.Sqrt(Math.Sqrt(front.units.counter)))
                    End If
                End If
                ' A unit out of supply at its origin in both the final and the FriendlySupply
                ' matrix that reaches a hex within VAR_SUPPLY_25PERCENT_RANGE gains 150 plus half
                ' of |total| over counter. The same test below adds another 200 plus a share of
                ' the then larger total, so such a move earns both.
                If friendlySupplyMatrix.Value(ox, oy) > ai.VAR_SUPPLY_MAXIMUM_RANGE And FriendlySupply.Value(ox, oy) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                    If friendlySupplyMatrix.Value(tx, ty) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        sc1 &= "*MoveIntoSup: +" & (150 + CInt(Math.Abs((FriendlyMoveAllOut * 0.5)) / front.units.counter)).ToString
                        FriendlyMoveAllOut = FriendlyMoveAllOut + 150 + CInt(Math.Abs((FriendlyMoveAllOut * 0.5)) / front.units.counter)
                    End If
                End If

                ' From a well-supplied destination, each of the six neighbours that lies in
                ' another front of type 11 or 12 adds a bonus. It is 550 plus 0.8 |total| /
                ' counter when the neighbour holds units, else 350 plus half, so several such
                ' neighbours add several times.
                If friendlySupplyMatrix.Value(tx, ty) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                    For y = 0 To 5
                        Dim xy1 As Coordinate = ai.TempHexNeighbour(GetRealX(tx), ty + Top, y)
                        If xy1.onmap = True Then
                            If ai.frontMatrix.Value(xy1.x, xy1.y) <> front.FrontID Then
                                Dim xz1 As AIFront = frontList.FindFront(ai.frontMatrix.Value(xy1.x, xy1.y))
                                If Not IsNothing(xz1) Then
                                    If xz1.FrontType = 11 Or xz1.FrontType = 12 Then
                                        If ai.game.Data.MapObj(0).HexObj(xy1.x, xy1.y).UnitCounter > -1 Then
                                            sc1 &= "*ContactWithEncircledUnit: +" & (550 + CInt(Math.Abs((FriendlyMoveAllOut * 0.8)) / front.units.counter)).ToString
                                            FriendlyMoveAllOut = FriendlyMoveAllOut + 550 + CInt(Math.Abs((FriendlyMoveAllOut * 0.8)) / front.units.counter)
                                        Else
                                            sc1 &= "*ContactWithEncircledHex: +" & (350 + CInt(Math.Abs((FriendlyMoveAllOut * 0.5)) / front.units.counter)).ToString
                                            FriendlyMoveAllOut += 350 + CInt(Math.Abs((FriendlyMoveAllOut * 0.5)) / front.units.counter)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If

                If friendlySupplyMatrix.Value(ox, oy) > ai.VAR_SUPPLY_MAXIMUM_RANGE And FriendlySupply.Value(ox, oy) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                    If friendlySupplyMatrix.Value(tx, ty) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        sc1 &= "*MoveIntoSup: +" & (200 + CInt(Math.Abs((FriendlyMoveAllOut * 0.5)) / front.units.counter)).ToString
                        FriendlyMoveAllOut = FriendlyMoveAllOut + 200 + CInt(Math.Abs((FriendlyMoveAllOut * 0.5)) / front.units.counter)
                    End If
                End If

                ' Exposure counts enemy-held plus off-map neighbours at the origin (xnx) and at
                ' the destination (xmx). Leaving a hex with 3, 4, or 5 or more such neighbours for
                ' a less exposed one subtracts 20, 100 or 200, plus 0.05, 0.2 or 0.35 of |total| /
                ' counter. Example: 4 at the origin and 1 at the destination cost 100 plus a
                ' fifth.
                If front.Stance = 2 And ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 And (ox <> tx Or oy <> ty) Then
                    Dim xnx As Integer = 0
                    Dim xmx As Integer = 0
                    For y = 1 To 6
                        Dim xy1 As Coordinate = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(ox), oy + Top, 0, y)
                        Dim xy2 As Coordinate = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(tx), ty + Top, 0, y)
                        If xy1.onmap Then
                            If ai.game.Data.MapObj(0).HexObj(xy1.x, xy1.y).Regime <> ai.game.Data.Turn AndAlso ai.game.Data.MapObj(0).HexObj(xy1.x, xy1.y).UnitCounter > -1 Then
                                xnx += 1
                            End If
                        Else
                            xnx += 1
                        End If
                        If xy2.onmap Then
                            If ai.game.Data.MapObj(0).HexObj(xy2.x, xy2.y).Regime <> ai.game.Data.Turn AndAlso ai.game.Data.MapObj(0).HexObj(xy2.x, xy2.y).UnitCounter > -1 Then
                                xmx += 1
                            End If
                        Else
                            xmx += 1
                        End If
                    Next
                    If xnx = 3 And xnx > xmx Then
                        sc1 &= "*Abandon exposed position3: +" & (20 + CInt(Math.Abs((FriendlyMoveAllOut * 0.05)) / front.units.counter)).ToString
                        FriendlyMoveAllOut -= 20 + CInt(Math.Abs((FriendlyMoveAllOut * 0.05)) / front.units.counter)
                    ElseIf xnx = 4 And xnx > xmx Then
                        sc1 &= "*Abandon exposed position4: +" & (100 + CInt(Math.Abs((FriendlyMoveAllOut * 0.2)) / front.units.counter)).ToString
                        FriendlyMoveAllOut -= 100 + CInt(Math.Abs((FriendlyMoveAllOut * 0.2)) / front.units.counter)
                    ElseIf xnx >= 5 And xnx > xmx Then
                        sc1 &= "*Abandon exposed position5: +" & (200 + CInt(Math.Abs((FriendlyMoveAllOut * 0.35)) / front.units.counter)).ToString
                        FriendlyMoveAllOut -= 200 + CInt(Math.Abs((FriendlyMoveAllOut * 0.35)) / front.units.counter)

                    End If
                End If

                ' Moving from good supply into a friendly hex beyond VAR_SUPPLY_MAXIMUM_RANGE
                ' costs 125 plus half of |total| over the fourth root of counter; every branch
                ' subtracts the same amount.
                If friendlySupplyMatrix.Value(tx, ty) > ai.VAR_SUPPLY_MAXIMUM_RANGE And finalOwner.Value(tx, ty) = 1 Then
                    If friendlySupplyMatrix.Value(ox, oy) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        If ai.GetRegime(ai.map.HexObj(GetRealX(tx), ty + Top).Regime) <> ai.GetGameDataTurn And front.Stance = 3 Then
                            sc1 &= "*MoveOutOfSup: -" & (125 + CInt(Math.Abs((FriendlyMoveAllOut * 0.5)) / Math.Sqrt(Math.Sqrt(front.units.counter)))).ToString
                            FriendlyMoveAllOut = FriendlyMoveAllOut - (125 + CInt(Math.Abs((FriendlyMoveAllOut * 0.5)) / Math.Sqrt(Math.Sqrt(front.units.counter))))
                        ElseIf front.Stance = 3 Then
                            sc1 &= "*MoveOutOfSup: -" & (125 + CInt(Math.Abs((FriendlyMoveAllOut * 0.5)) / Math.Sqrt(Math.Sqrt(front.units.counter)))).ToString
                            FriendlyMoveAllOut = FriendlyMoveAllOut - (125 + CInt(Math.Abs((FriendlyMoveAllOut * 0.5)) / Math.Sqrt(Math.Sqrt(front.units.counter))))
                        Else
                            sc1 &= "*MoveOutOfSup: -" & (125 + CInt(Math.Abs((FriendlyMoveAllOut * 0.5)) / Math.Sqrt(Math.Sqrt(front.units.counter)))).ToString
                            FriendlyMoveAllOut = FriendlyMoveAllOut - (125 + CInt(Math.Abs((FriendlyMoveAllOut * 0.5)) / Math.Sqrt(Math.Sqrt(front.units.counter))))
                        End If

                    End If
                End If

                ' A friendly destination with a friendlySupplyIdeal of 999 or more costs 50 plus
                ' |total| / counter.
                If friendlySupplyIdeal.Value(tx, ty) >= 999 And finalOwner.Value(tx, ty) = 1 Then
                    sc1 &= "*MoveOutOfIDEALSup: -" & (50 + CInt(Math.Abs(FriendlyMoveAllOut) / front.units.counter)).ToString
                    FriendlyMoveAllOut = FriendlyMoveAllOut - (50 + CInt(Math.Abs(FriendlyMoveAllOut) / front.units.counter))

                End If
            End If
        Next
        ' Only the upper end is capped. The total is then rounded and added to Score on top of
        ' whatever Score held before this call.
        If FriendlyMoveAllOut > 99000 Then FriendlyMoveAllOut = 99000

        Score += CInt(FriendlyMoveAllOut)

        ' Flat penalty when the blended friendly out-of-supply ratio ended above initEncRatio1. A
        ' rise of more than 0.3 costs 6000, more than 0.2 costs 4000, more than 0.1 costs 2000 and
        ' any other rise 1000. Example: 0.1 to 0.35 costs 4000.
        If initEncRatio1 - finalEncRatio1 < 0 Then
            If initEncRatio1 - finalEncRatio1 < -0.3 Then
                Score -= 6000
            ElseIf initEncRatio1 - finalEncRatio1 < -0.2 Then
                Score -= 4000
            ElseIf initEncRatio1 - finalEncRatio1 < -0.1 Then
                Score -= 2000
            Else
                Score -= 1000
            End If
        End If


        ' The Schwerpunkt bonus applies only when destinations score higher than origins. It
        ' scales |Score|, at least 200, by the ratio of the destination sum to the origin sum,
        ' with the origin floored at 20. Example: Score 3000 with sums 50 and 80 gives 4800.
        thei = Math.Abs(Score)
        If thei < 200 Then thei = 200
        thei6 = 0
        If initTotalHexestakentto > totalalldif Then

            thei6 = thei * (initTotalHexestakentto / Math.Max(20, totalalldif))

        End If
        ' Stance 3 multiplies by 6 at strength 4.7 or unit ratio 1.5, else by 3 at 4.5, by 2 at
        ' 4.2 or ratio 1.2, and by 1.5 at 3.9 or ratio 1. The trace shows the value before the
        ' Stance 2 third and the zone type 2 half.
        If front.Stance = 3 AndAlso thei6 > 0 Then
            If front.AverageStrength >= 4.7 Or front.UnitCountRatio >= 1.5 Then
                thei6 *= 6
            ElseIf front.AverageStrength >= 4.5 Or front.UnitCountRatio >= 1.5 Then
                thei6 *= 3
            ElseIf front.AverageStrength >= 4.2 Or front.UnitCountRatio >= 1.2 Then
                thei6 *= 2
            ElseIf front.AverageStrength >= 3.9 Or front.UnitCountRatio >= 1 Then
                thei6 *= 1.5
            End If
        End If
        ' tx and ty are the last destination set in the per-move loop and are used here only for
        ' the trace.
        sc1 &= "*Schwerpunkt (" & tx + Left & "," & ty + Top & "): +" & thei6.ToString
        If front.Stance = 2 Then
            thei6 /= 3
        End If

        If ai.VAR_ZONES_TYPE = 2 Then thei6 /= 2

        Score = Score + thei6

        ' For zone type 1 Stance 3 with a modifier under 100, thei6 * 100 / modifier is added
        ' again on top, so at 50 the bonus counts three times in all.
        If front.strengthModifier < 100 And front.strengthModifier > 0 And ai.VAR_ZONES_TYPE = 1 And front.Stance = 3 Then

            Score += CInt((thei6 * 100) / front.strengthModifier)
        End If

        ' Spread score for FrontType 1 fronts under strength 4.5, measured on the matrices built
        ' by MakeSpreadMatrix. x and y are reused as Integers for the weighted square roots of
        ' spreadMatrixEnemyFull and spreadMatrixEnemy. A hex adds (x - y) / x of thei when y is
        ' smaller, halved when its owner is not the one the stance favours.
        If front.FrontType = 1 And front.AverageStrength < 4.5 Then
            MakeSpreadMatrix()
            x = 0
            y = 0
            Dim spreadScore As Integer = 0
            For bx = 0 To Width
                For by = 0 To Height
                    If FrontArea.Value(bx, by) = front.FrontID AndAlso friendlySupplyMatrix.Value(bx, by) < 999 Then
                        ' i3 is an Integer here, so True is stored as -1 and tested as nonzero. In
                        ' contact, hexes 2 or fewer steps from the enemy that have no location are
                        ' skipped.
                        i3 = True
                        If isContact AndAlso (origEnemyDistance.Value(bx, by) <= 2 And ai.game.Data.MapObj(0).HexObj(GetRealX(bx), by + Top).Location = -1) Then
                            i3 = False
                        End If
                        If i3 Then
                            ' Hex weight is 20 in good supply, else 10. It is replaced by VP + 20
                            ' on enemy-held hexes for Stance 3 and on friendly-held hexes
                            ' otherwise. Example: full 16, enemy 4 and weight 20 give 80 and 40,
                            ' adding half of thei.
                            If friendlySupplyMatrix.Value(bx, by) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                i6 = 20
                            Else
                                i6 = 10
                            End If
                            If front.Stance = 3 Then
                                If finalOwner.Value(bx, by) = 2 Then
                                    i6 = VPMatrix.Value(bx, by) + 20
                                End If
                            Else
                                If finalOwner.Value(bx, by) = 1 Then
                                    i6 = VPMatrix.Value(bx, by) + 20
                                End If
                            End If
                            x = spreadMatrixEnemyFull.Value(bx, by) ^ 0.5 * i6
                            y = spreadMatrixEnemy.Value(bx, by) ^ 0.5 * i6

                            If x > 0 Then
                                If y < x Then
                                    If front.Stance = 3 Then
                                        If finalOwner.Value(bx, by) = 2 Then
                                            spreadScore += CInt(((x - y) / x) * thei)
                                        Else
                                            spreadScore += CInt((((x - y) / x) * thei) / 2)
                                        End If
                                    Else
                                        If finalOwner.Value(bx, by) = 1 Then
                                            spreadScore += CInt(((x - y) / x) * thei)
                                        Else
                                            spreadScore += CInt((((x - y) / x) * thei) / 2)
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    End If
                Next
            Next
            ' Compression: Stance 3 takes the 0.4 power (zone type 1) or the 0.6 power, then
            ' divides by 4, 2 or 1.5 at strength 4.3, 3.9 or 3.65; other stances take the 0.75
            ' power. For example, 10000 to the 0.4 is about 40. With several moves the result is
            ' divided by sqrt(move count).
            If spreadScore > 0 Then
                If front.Stance = 3 Then
                    If ai.VAR_ZONES_TYPE = 1 Then
                        spreadScore = spreadScore ^ 0.4
                    Else
                        spreadScore = spreadScore ^ 0.6
                    End If

                    If front.AverageStrength >= 4.3 Then
                        spreadScore /= 4
                    ElseIf front.AverageStrength >= 3.9 Then
                        spreadScore /= 2
                    ElseIf front.AverageStrength >= 3.65 Then
                        spreadScore /= 1.5
                    End If
                Else
                    spreadScore = spreadScore ^ 0.75
                End If
                If MoveList.Counter > 0 Then spreadScore /= ((MoveList.Counter + 1) ^ 0.5)
                ' Soft caps relative to thei: the excess above 1x keeps 80 percent, above 1.5x 60,
                ' above 2x 40, above 2.5x 20, above 3x 1 and above 4x 5, and 5x is the hard limit.
                ' Example: with thei 1000, 2000 becomes 1800, then 1500 + 180 = 1680.
                If spreadScore > thei Then
                    spreadScore = thei + CInt((spreadScore - thei) * 0.8)
                End If
                If spreadScore > CInt(thei * 1.5) Then
                    spreadScore = CInt(thei * 1.5) + CInt((spreadScore - (thei * 1.5)) * 0.6)
                End If
                If spreadScore > thei * 2 Then
                    spreadScore = (thei * 2) + CInt((spreadScore - (thei * 2)) * 0.4)
                End If
                If spreadScore > CInt(thei * 2.5) Then
                    spreadScore = CInt(thei * 2.5) + CInt((spreadScore - (thei * 2.5)) * 0.2)
                End If
                If spreadScore > thei * 3 Then
                    spreadScore = (thei * 3) + CInt((spreadScore - (thei * 3)) * 0.01)
                End If
                If spreadScore > thei * 4 Then
                    spreadScore = (thei * 4) + CInt((spreadScore - (thei * 4)) * 0.05)
                End If
                If spreadScore > thei * 5 Then
                    spreadScore = (thei * 5)
                End If
                sc1 &= "*SpreadScore +" & spreadScore.ToString

                Score += spreadScore
            End If
        End If
        ' Vigor penalty for each moving or attacking unit, only under the low-vigor rule. The base
        ' is |Score|, at least 500, read again for each move, so earlier penalties raise later
        ' ones. The share falls from all of it under vigor 33 to 1.5 percent under 87. With the
        ' ration rule it doubles after round 4, triples after 8 and quadruples after 12; Stance 3
        ' then doubles it under vigor 66, else multiplies it by 1.5. Example: vigor 50, Score
        ' -2000, round 10 and Stance 3 give 760 * 3 * 2 = 4560.
        If ai.game.Data.RuleVar(eRuleVar.MovingInLowVigorPenaltyModus) > 0 Then
            For x = 0 To MoveList.Counter
                If MoveList.Move(x).MoveTo.onmap = True Or MoveList.Move(x).AttackOn.onmap Then
                    Dim ThisVigorCalc As Integer = Math.Abs(Score)
                    If ThisVigorCalc < 500 Then ThisVigorCalc = 500
                    bx = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(x).UnitAIid)
                    i7 = ai.game.HandyFunctionsObj.GetAverageVigor(bx)
                    weight1 = 0
                    If i7 < 33 Then
                        weight1 = ThisVigorCalc * 1
                    ElseIf i7 < 48 Then
                        weight1 = ThisVigorCalc * 0.6
                    ElseIf i7 < 55 Then
                        weight1 = ThisVigorCalc * 0.38
                    ElseIf i7 < 62 Then
                        weight1 = ThisVigorCalc * 0.22
                    ElseIf i7 < 67 Then
                        weight1 = ThisVigorCalc * 0.12
                    ElseIf i7 < 72 Then
                        weight1 = ThisVigorCalc * 0.07
                    ElseIf i7 < 82 Then
                        weight1 = ThisVigorCalc * 0.04
                    ElseIf i7 < 87 Then
                        weight1 = ThisVigorCalc * 0.015
                    End If
                    If ai.game.Data.RuleVar(eRuleVar.RationChangeDropVigorRate) > 0 Then
                        If ai.game.Data.Round <= 4 Then

                        ElseIf ai.game.Data.Round <= 8 Then
                            weight1 *= 2
                        ElseIf ai.game.Data.Round <= 12 Then
                            weight1 *= 3
                        Else
                            weight1 *= 4

                        End If
                    End If
                    If front.Stance = 3 Then
                        If i7 < 66 Then
                            weight1 = weight1 * 2

                        Else
                            weight1 = weight1 * 1.5
                        End If
                    End If
                    If i7 < 90 And weight1 > 0 Then
                        sc1 &= " ,Worsen-Vigor penalty: +" & weight1.ToString
                        Score -= weight1
                    End If
                End If

                ' Entrenchment penalty, which also runs only under the low-vigor rule because it
                ' sits in the same block. It applies to units whose current hex is in good supply,
                ' leaving out artillery moves without a MoveTo. Stance 2 takes 70, 50 or 30
                ' percent of max(500, |Score|) in contact by round (1, 3, later), and 15 percent
                ' otherwise. Stance 3 takes 5 percent of at least 200. Both are then multiplied by
                ' entrenchment points over 100. Example: Score 4000, 50 points and round 2 in
                ' contact cost 1000.
                If MoveList.Move(x).MoveTo.onmap = True Or MoveList.Move(x).AttackOn.onmap Then

                    bx = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(x).UnitAIid)
                    Dim xb As Integer = GetMatrixX(ai.game.Data.UnitObj(bx).X)
                    Dim yb As Integer = ai.game.Data.UnitObj(bx).Y - Top
                    If friendlySupplyMatrix.Value(xb, yb) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        If front.Stance = 2 Then

                            If MoveList.Move(x).IsArt = False Or MoveList.Move(x).MoveTo.onmap = True Then

                                Dim ThisEntrCalc As Integer = Math.Abs(Score)

                                If ThisEntrCalc < 500 Then ThisEntrCalc = 500
                                Dim ThisEntrPts As Integer = ai.game.HandyFunctionsObj.GetAverageEntrenchAboveAuto(bx)
                                If isContact Then
                                    If ai.game.Data.Round <= 1 Then
                                        weight1 = ThisEntrCalc * 0.7 * ThisEntrPts / 100
                                    ElseIf ai.game.Data.Round <= 3 Then
                                        weight1 = ThisEntrCalc * 0.5 * ThisEntrPts / 100
                                    Else
                                        weight1 = ThisEntrCalc * 0.3 * ThisEntrPts / 100
                                    End If
                                Else
                                    weight1 = ThisEntrCalc * 0.15 * ThisEntrPts / 100
                                End If
                                sc1 &= " ,Lose-Entr penalty: -" & weight1.ToString
                                Score -= weight1
                            End If
                        ElseIf front.Stance = 3 Then
                            If MoveList.Move(x).IsArt = False Or MoveList.Move(x).MoveTo.onmap = True Then
                                Dim ThisEntrCalc As Integer = Math.Abs(Score)
                                If ThisEntrCalc < 200 Then ThisEntrCalc = 200
                                Dim ThisEntrPts As Integer = ai.game.HandyFunctionsObj.GetAverageEntrenchAboveAuto(bx)
                                weight1 = ThisEntrCalc * 0.05 * ThisEntrPts / 100
                                sc1 &= " ,Lose-Entr penalty: -" & weight1.ToString
                                Score -= weight1
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' With debugging off the trace is dropped and only "x" is returned; the score is
        ' unaffected.
        If ai.VAR_DEBUG_ON = False Then sc1 = "x"

        ' The debug trace ends with the names of units whose moves have a MoveTo.
        If ai.VAR_DEBUG_ON = True And MoveList.Counter > -1 Then
            sc1 &= "..... UNITS: "
            For x = 0 To MoveList.Counter
                Dim uni As Integer = -1
                If MoveList.Move(x).MoveTo.onmap = True Then
                    tx = GetMatrixX(MoveList.Move(x).MoveTo.x)
                    ty = MoveList.Move(x).MoveTo.y - Top
                    uni = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(x).UnitAIid)
                    sc1 &= ai.game.Data.UnitObj(uni).Name & ","
                End If
            Next

        End If

        Return sc1

    End Function

End Class
