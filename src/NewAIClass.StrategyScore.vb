' Scores a candidate AI strategy by simulating several rounds of corps movement, supply, enemy
' response and attacks over the map's areas, then reduces the outcome to one integer so strategies
' can be compared. GetStrategyScore first resets the shared area and corps arrays, seeds them from
' the live map and from the strategy list, and then calls the per-round helpers in a fixed order,
' adding each round's points. After the rounds it applies a consistency factor, the penalties from
' the two closeness functions, and its own encirclement, split-target and total-strength terms.
' The class fields hold the simulation state between these calls, so none of the round helpers
' should run before that reset and seeding. The other functions count breadth-first steps between
' areas over supply or narrow borders, and average entrenchment by power points for a corps or for
' the enemy units in one area.
Partial Public Class NewAIClass

    ''' <summary>
    ''' Together with AreaGroupCount, picks how many simulated rounds GetStrategyScore runs.
    ''' </summary>
    Public AreaGroupRound As Integer
    Public AreaGroupCount As Integer

    ''' <summary>
    ''' Reset to zero at the start of every GetStrategyScore call.
    ''' </summary>
    Public StrTempCorpsCounter As Integer

    ''' <summary>
    ''' Straty is looked up under three kinds of key: i + 99000 gives corps i's stance in Data1, i +
    ''' 199000 gives the index of the corps it supports by air, and plain i gives the area passed to
    ''' HisAreaDistance as its target. Returns -99999 when Straty is Nothing, but only after every
    ''' working array has been sized and cleared.
    ''' </summary>
    Function GetStrategyScore(ByRef Straty As SimpleList, ByVal makelog As Boolean, ByVal Progress As Single) As Integer
        Dim loop1, i, t, loop2, srkazu As Integer
        Dim Highest(AreaCount) As Integer
        Dim HighestMobile(AreaCount) As Integer
        Dim howmanyturns As Integer
        If makelog = True Then loop1 = loop1
        ' Each evaluation restarts from the same enemy-supply baseline, so scoring one strategy
        ' cannot carry losses into the next.
        ReDim EnemySupplyGone(AreaCount)
        For loop1 = 0 To AreaCount
            EnemySupplyGone(loop1) = StartEnemySupplyGone(loop1)
        Next loop1
        '********DO SOME READY VARIABLES
        If StrCurSides.GetUpperBound(0) < AreaCount Then
            ReDim StrCurSides(AreaCount)
            ReDim StrCounterAttack(AreaCount, AreaCount)
            ReDim StrLandEnemySupply(AreaCount)
            ReDim StrOrigAreaOwner(AreaCount)
            ReDim StrAreaEntrench(AreaCount)
            ReDim StrAreaNegPow(AreaCount)
        Else
            For loop1 = 0 To AreaCount
                StrCurSides(loop1) = 0
                '********PREPARE
                For loop2 = 0 To AreaCount
                    StrCounterAttack(loop1, loop2) = 0
                Next loop2
                StrLandEnemySupply(loop1) = 0
                StrOrigAreaOwner(loop1) = 0
                StrAreaEntrench(loop1) = 0
                StrAreaNegPow(loop1) = 0
            Next loop1
        End If
        '****
        StrTempCorpsCounter = 0
        ' The Else branch clears only the counter-attack and enemy arrays; AreaOwner, AreaEnemy
        ' and AreaStartEnemy are written again for every area further down.
        If FriendlySupply.GetUpperBound(0) < AreaCount Or AreaCounterPower.GetUpperBound(0) < AreaCount Then
            ReDim AreaOwner(AreaCount)
            ReDim AreaCounterPower(AreaCount)
            ' The second dimension runs 0 to 9.
            ReDim AreaCounterDirections(AreaCount, 9)
            ReDim AreaCounterRegime(AreaCount, 9)
            ReDim AreaCounterStep(AreaCount)
            ReDim AreaEnemy(AreaCount)
            ReDim FriendlySupply(AreaCount)
            ReDim EnemySupply(AreaCount)
            ReDim AreaStartEnemy(AreaCount)
        Else
            For loop1 = 0 To AreaCount
                AreaCounterPower(loop1) = 0
                For loop2 = 0 To 9
                    AreaCounterDirections(loop1, loop2) = 0
                    AreaCounterRegime(loop1, loop2) = 0
                Next loop2
                AreaCounterStep(loop1) = 0
                AreaEnemy(loop1) = 0
                AreaStartEnemy(loop1) = 0
            Next loop1
        End If
        ' Only the per-round corps fields are zeroed in the Else branch, because location, move,
        ' entrenchment, stance and both strength arrays are assigned for every corps in the
        ' initial corps loop.
        If CorpsTempAirStrength.GetUpperBound(0) < GroupCounter Or CorpsTopRatio.GetUpperBound(0) < GroupCounter Or CorpsLoc.GetUpperBound(0) < GroupCounter Or CorpsTarget.GetUpperBound(0) < GroupCounter Or CorpsAirEffect.GetUpperBound(0) < GroupCounter Then
            ReDim CorpsAirEffect(GroupCounter)
            ReDim CorpsEntrench(GroupCounter)
            ReDim CorpsLoc(GroupCounter)
            ReDim CorpsTarget(GroupCounter)
            ReDim CorpsMove(GroupCounter)
            ReDim CorpsMoveProgress(GroupCounter)
            ReDim CorpsStance(GroupCounter)
            ReDim CorpsTempStrength(GroupCounter)
            ReDim corpsstartStrength(GroupCounter)
            ReDim CorpsTempAirStrength(GroupCounter)
            ReDim CorpsFirstAreaBattle(GroupCounter)
            ReDim CorpsTopRatio(GroupCounter)
        Else
            For loop1 = 0 To GroupCounter
                CorpsAirEffect(loop1) = 0
                CorpsTarget(loop1) = 0
                CorpsMoveProgress(loop1) = 0
                CorpsTempAirStrength(loop1) = 0
                CorpsFirstAreaBattle(loop1) = 0
                CorpsTopRatio(loop1) = 0
            Next loop1
        End If
        If CorpsStance.GetUpperBound(0) < GroupCounter Then ReDim CorpsStance(GroupCounter)
        ' Preserve keeps the existing air strengths, which are read below as input when air
        ' support is spread over corps.
        If CorpsAirStrength.GetUpperBound(0) < GroupCounter Then ReDim Preserve CorpsAirStrength(GroupCounter)
        ' Checked only after the reset, so a Nothing strategy still leaves the arrays sized and
        ' cleared for later calls.
        If IsNothing(Straty) Then Return -99999
        Dim roundcounter, a, k, x, Score, temp, templow, temppos As Integer
        Dim compare As Single
        Dim small4position As Integer
        Dim i2, i3, w, win, winrate As Single
        Dim templast As Integer
        Dim AAEffect As Integer
        Dim GrandTotalEnemyStrength As Integer
        Dim TempStrength As Integer
        Dim TempCounter As Integer

        'find out max of round to be carried for this turn
        If AreaGroupRound = 1 And AreaGroupCount > 1 Then
            ' The first pass over several area groups gets 4 rounds, a single group gets 10, and
            ' every other case gets 7.
            howmanyturns = 4
        ElseIf AreaGroupCount <= 1 Then
            howmanyturns = 10
        ElseIf AreaGroupCount <= 3 Then
            howmanyturns = 7
        Else
            howmanyturns = 7

        End If


        ' A production bonus of 250 or more forces Progress to 1 outright; from 100 it does so
        ' only once Progress is above 0.4.
        If game.Data.RegimeObj(GetGameDataTurn).ProdBonus >= 100 And Progress > 0.4 Then
            Progress = 1
        End If
        If game.Data.RegimeObj(GetGameDataTurn).ProdBonus >= 250 Then
            Progress = 1
        End If

        '**********ADD AREAS CONTROL TO LIST. LIST EVERY UNIT IN DEPLOYMENT PHASE
        'get normal (land) enemy strength
        For a = 1 To AreaCount
            ' Ownership is read from the hex at each area's centre; StrOrigAreaOwner keeps this
            ' starting owner while AreaOwner is changed by the simulation.
            AreaOwner(a) = game.Data.MapObj(0).HexObj(AreaCenter(a).x, AreaCenter(a).y).Regime
            StrOrigAreaOwner(a) = AreaOwner(a)
            AreaEnemy(a) = AreaStrength(a)
            AreaStartEnemy(a) = AreaStrength(a)
            StrAreaEntrench(a) = AverageAreaEntrench(a)
        Next a
        '**********INITIAL CORPS DECISIONS
        For i = 0 To GroupCounter
            '***CORPS NOT MOVING ANY MORE EXCEPT TO ATTACK
            CorpsLoc(i) = CorpsStartLoc(i)
            ' Every corps starts at its start area with full air effect (100) and with its
            ' starting strength copied into both the working and the start strength.
            CorpsMove(i) = 1
            CorpsMoveProgress(i) = 0
            CorpsAirEffect(i) = 100 'set starting with full effect
            CorpsEntrench(i) = GetAverageCorpsEntrench(i, 1)
            a = Straty.FindNr(i + 99000, -1, -1, -1, -1, -1)
            If a > -1 Then
                CorpsStance(i) = Straty.Data1(a)
            Else
                ' Corps without a stance entry in the strategy fall back to stance 2.
                CorpsStance(i) = 2 'safety measure
            End If
            CorpsTempStrength(i) = CorpsStrength(i)
            corpsstartStrength(i) = CorpsStrength(i)
        Next i

        ' The accumulated air strength acts as a weight for a running average of air effect.
        ' Example: a supported corps at 100 effect with 0 air gets a supporter 4 away with 50 air,
        ' so k = 80 and the effect becomes (100*0 + 80*50)/50 = 80. A second supporter 10 away
        ' with 50 air gives k = 50 and (80*50 + 50*50)/100 = 65.
        For i = 0 To GroupCounter
            'calculate Closeness for air effect from allied units
            a = Straty.FindNr(i + 199000, -1, -1, -1, -1, -1)
            If a > -1 Then
                If Straty.Data1(a) > -1 Then
                    k = game.HandyFunctionsObj.Distance(AreaCenter(CorpsLoc(i)).x, AreaCenter(CorpsLoc(i)).y, 0, AreaCenter(CorpsLoc(Straty.Data1(a))).x, AreaCenter(CorpsLoc(Straty.Data1(a))).y, 0, 9999)
                    ' Effect falls by 5 per unit of distance and is clamped at 0, so supporters 20
                    ' or more away add weight but no effect.
                    k = 100 - k * 5
                    If k < 0 Then k = 0
                    'Target
                    If CorpsAirStrength(i) > 0 Then
                        CorpsAirEffect(Straty.Data1(a)) = (CorpsAirEffect(Straty.Data1(a)) * CorpsTempAirStrength(Straty.Data1(a)) + k * CorpsAirStrength(i)) / (CorpsTempAirStrength(Straty.Data1(a)) + CorpsAirStrength(i))

                        CorpsTempAirStrength(Straty.Data1(a)) += CorpsAirStrength(i)
                    End If
                End If
            End If
        Next i
        '************CALCULATE ROUND BY ROUND
        Score = 0
        If makelog Then AddLog("STRATEGY SCORE")
        If makelog Then AddLog("Is attacker = " & Str(Attacker))
        '
        StrConsistSame = 0 'temporary variables outside STRATEGY should be initiated in STRATEGY defining section
        StrConsistDifferent = 0 'temporary variables outside STRATEGY should be initiated in STRATEGY defining section
        ' Logs the seeded enemy strength and supply of every occupied area before round 1.
        If makelog = True Then
            If makelog Then AddLog("INITIAL SETUP****" & Str(roundcounter) & "****")
            GrandTotalEnemyStrength = 0
            For a = 1 To AreaCount
                If makelog = True And AreaEnemy(a) > 0 Then
                    AddLog(GetAreaName(a, True) & ", Owner = " & Str(AreaOwner(a)) & ", AreaEnemy = " & Str(AreaEnemy(a)) & ", AreaSupply = " & Str(EnemySupply(a)))
                    GrandTotalEnemyStrength += AreaEnemy(a)
                End If
            Next a
            If makelog Then AddLog("TOTAL AreaEnemy = " & Str(GrandTotalEnemyStrength))
            If makelog Then AddLog("***")
        End If
        ' Each round runs corps targeting, then friendly supply, then enemy supply, troop
        ' placement and enemy movement, then attacks, and only then scores; later helpers rely on
        ' the state the earlier ones left.
        Do Until roundcounter >= howmanyturns
            roundcounter += 1
            If makelog Then AddLog("ROUND " & Str(roundcounter))
            '
            GetStrategyScore_CorpsTarget(Straty, roundcounter, makelog)
            GetStrategyScore_FriendlySupply(False, roundcounter)
            ' Below a production bonus of 100, enemy supply is recomputed only in round 1, every
            ' third round, or when not attacking, and the enemy moves only in rounds 1 and 2,
            ' every third round, in a meeting, or when not attacking.
            If game.Data.RegimeObj(GetGameDataTurn).ProdBonus < 100 Then
                If roundcounter = 1 Or roundcounter Mod 3 = 0 Or Attacker = False Then
                    GetStrategyScore_EnemySupply()
                End If
                GetStrategyScore_TroopsPlace(roundcounter, makelog)
                If roundcounter <= 2 Or roundcounter Mod 3 = 0 Or Meeting = True Or Attacker = False Then
                    GetStrategyScore_MoveEnemy(roundcounter, makelog)
                End If
            Else
                GetStrategyScore_EnemySupply()
                GetStrategyScore_TroopsPlace(roundcounter, makelog)
                GetStrategyScore_MoveEnemy(roundcounter, makelog)
            End If

            ' Logs the state of every area and every corps after the movement phase; the strength
            ' total variable is reused here only as a logging sum.
            If makelog = True Then
                If makelog Then AddLog("****" & Str(roundcounter) & "****")
                GrandTotalEnemyStrength = 0
                For a = 1 To AreaCount
                    If makelog = True And AreaEnemy(a) > 0 Then
                        AddLog(GetAreaName(a, True) & ", Owner = " & Str(AreaOwner(a)) & ", AreaEnemy = " & Str(AreaEnemy(a)) & ", AreaSupply = " & Str(EnemySupply(a)))
                        GrandTotalEnemyStrength += AreaEnemy(a)
                    End If
                Next a
                If makelog Then AddLog("TOTAL AreaEnemy = " & Str(GrandTotalEnemyStrength))
                If makelog Then AddLog("***")
                GrandTotalEnemyStrength = 0
                For i = 0 To GroupCounter
                    If makelog = True And CorpsTempStrength(i) > 0 Then
                        AddLog(GroupName(i) & ", TempStr = " & Str(CorpsTempStrength(i)) & ", Str = " & Str(CorpsStrength(i)) & ", Area = " & GetAreaName(CorpsLoc(i), True) & ", Target = " & GetAreaName(CorpsTarget(i), True) & " Stance = " & Str(CorpsStance(i)) & ", Supply=" & Str(FriendlySupply(CorpsLoc(i))))
                    End If
                    GrandTotalEnemyStrength += CorpsTempStrength(i)
                Next i
                If makelog Then AddLog("TOTAL TempStr = " & Str(GrandTotalEnemyStrength))
            End If

            GetStrategyScore_Attacks(Straty, roundcounter, makelog) 'ATTACK FOR VICTORY   ***MAY CHANGE CORPS TARGETS
            '*******CHECK SCORE FOR VP
            '******* TAKE SCORE OWN VP AREAS
            GrandTotalEnemyStrength = GetStrategyScoreForVP(makelog, roundcounter)
            ' GrandTotalEnemyStrength is reused from here on as the round's score, starting from
            ' the VP points.
            If makelog Then AddLog(Str(roundcounter) & ") SCORE FOR VP= " & Str(GrandTotalEnemyStrength))
            ' An attacker's early gains count more: the VP score is multiplied by 5 in round 1, by
            ' 3 in round 2 and by 2 in round 3. Example: 100 VP points in round 1 become 500.
            If Attacker = True Then
                If roundcounter = 1 Then GrandTotalEnemyStrength *= 5
                If roundcounter = 2 Then GrandTotalEnemyStrength *= 3
                If roundcounter = 3 Then GrandTotalEnemyStrength *= 2
                If roundcounter = 4 Then GrandTotalEnemyStrength *= 1
                If roundcounter = 5 Then GrandTotalEnemyStrength *= 1
                If roundcounter = 6 Then GrandTotalEnemyStrength *= 1
            End If
            If makelog Then AddLog(Str(roundcounter) & ") SCORE AFTER ADJUSTMENT ROUND NR = " & Str(GrandTotalEnemyStrength))
            ' Half of an attacker's score is scaled by the enemy-left factor; 500 with a factor of
            ' 0.4 gives 250 + 100 = 350.
            If Attacker = True Then GrandTotalEnemyStrength = GrandTotalEnemyStrength * 0.5 + GrandTotalEnemyStrength * 0.5 * GetStrategyScoreForEnemyLeft()
            If makelog = True And Attacker = True Then AddLog(Str(roundcounter) & ") SCORE AFTER ADJUSTMENT ENEMY RATIO (" & Str(GetStrategyScoreForEnemyLeft()) & ") = " & Str(GrandTotalEnemyStrength))
            ' Ten percent of the score is scaled by the kill ratio, for example 350 with ratio 2
            ' gives 315 + 70 = 385. A score at or below 0 but above -1000 uses the reciprocal
            ' instead, so -100 with ratio 2 gives -90 - 5 = -95. Scores of -1000 or less are kept
            ' as they are.
            If GrandTotalEnemyStrength > 0 Then
                GrandTotalEnemyStrength = GrandTotalEnemyStrength * 0.9 + GrandTotalEnemyStrength * 0.1 * GetStrategyScoreForKillRatio()
            ElseIf GrandTotalEnemyStrength > -1000 Then
                GrandTotalEnemyStrength = GrandTotalEnemyStrength * 0.9 + GrandTotalEnemyStrength * 0.1 * (1 / GetStrategyScoreForKillRatio())
            End If
            If makelog Then AddLog(Str(roundcounter) & ") SCORE AFTER ADJUSTMENT 0.1 (" & Str(GetStrategyScoreForKillRatio()) & ") KILL RATIO = " & Str(GrandTotalEnemyStrength))
            Score += GrandTotalEnemyStrength
            '
            If Attacker = True Then
                'get score for how many corps are still intact in comparison to those used and destroyed
                If GrandTotalEnemyStrength > 0 Then
                    ' For attackers the round is counted a second time, with 80% of it scaled by
                    ' the unused-corps factor (the reciprocal when the score is not positive).
                    ' Example: 385 with factor 0.5 adds 77 + 154 = 231 on top of the 385 already
                    ' counted.
                    GrandTotalEnemyStrength = GrandTotalEnemyStrength * 0.2 + GrandTotalEnemyStrength * 0.8 * GetStrategyScoreForUnusedCorps(makelog)
                Else
                    GrandTotalEnemyStrength = GrandTotalEnemyStrength * 0.2 + GrandTotalEnemyStrength * 0.8 * (1 / GetStrategyScoreForUnusedCorps(makelog))
                End If
                If makelog Then AddLog(Str(roundcounter) & ") SCORE AFTER ADJUSTMENT (" & Str(GetStrategyScoreForUnusedCorps(False)) & ") UNUSED RATIO = " & Str(GrandTotalEnemyStrength))
                Score += GrandTotalEnemyStrength
            End If
            '
            For loop1 = 0 To TempPowerAbove.Counter
                GrandTotalEnemyStrength = 0
                For loop2 = 0 To GroupCounter
                    If CorpsLoc(loop2) = TempPowerAbove.Id(loop1) Then GrandTotalEnemyStrength += CorpsTempStrength(loop2)
                Next loop2
                If GrandTotalEnemyStrength > TempPowerAbove.Data1(loop1) Then
                    GrandTotalEnemyStrength -= TempPowerAbove.Data1(loop1)
                    GrandTotalEnemyStrength *= TempPowerAbove.Data2(loop1)
                    GrandTotalEnemyStrength = GrandTotalEnemyStrength / (1 + (howmanyturns - roundcounter))
                    Score += GrandTotalEnemyStrength
                    If makelog Then AddLog(Str(GrandTotalEnemyStrength) & " points for PowerAbove Points in area " & GetAreaName(TempPowerAbove.Id(loop1), True))
                End If
            Next loop1
            '
            If makelog Then AddLog("***=> END OF ROUND SCORE = " & Str(Score))
        Loop

        '*****CHECK CONSISTENCY SCORE (MORE EXPERIENCE IN DUEL SENARIO THENE HELPING OTHER SENARIO).
        Dim s2 As Single = 0.0
        ' Applied only after the first game round and when at least one same or different count
        ' exists; s2 is the share of same outcomes.
        If (StrConsistSame + StrConsistDifferent) > 0 And game.Data.Round > 1 Then
            s2 = CSng(StrConsistSame / (StrConsistSame + StrConsistDifferent))
            If makelog = True Then AddLog("CONSISTENCY MODIFIER (FOR 1/2 OF SCORE) = " & Str(s2))
            ' A positive score keeps half and scales the other half by s2, so 1000 with s2 = 0.6
            ' gives 800. A negative score keeps half and divides the other half by s2, so -1000
            ' with s2 = 0.5 gives -1500; with s2 = 0 it is just halved.
            If Score > 0 Then
                Score = Score * 0.5 + Score * 0.5 * s2
            ElseIf s2 = 0 Then
                Score = Score * 0.5
            Else
                Score = Score * 0.5 + Score * 0.5 * (1 / s2)
            End If
        End If
        '****SOME BONUSES AND PENALTIES****
        '*porximity penalty
        Score -= ClosenessToFrontScore(makelog)
        ' The penalty for distance to the simulated enemy front is subtracted above, and the
        ' half-weight penalty for the present front follows.
        If makelog Then AddLog("***=> SCORE AFTER ADDING CLOSENESS TO PROGNOSED ENEMY POSITION = " & Str(Score))
        Score -= ClosenessToCurrentFrontScore(makelog)
        If makelog Then AddLog("***=> SCORE AFTER ADDING CLOSENESS TO CURRENT ENEMY POSITION= " & Str(Score))
        '*surviving instantly enemy rear attack
        For loop1 = 0 To GroupCounter 'takes some risk calculating with effective troops here.
            ' A corps that started in an area without friendly supply and ends the simulation in a
            ' supplied one earns its remaining working strength as points.
            If StartFriendlySupply(CorpsStartLoc(loop1)) = 0 And FriendlySupply(CorpsLoc(loop1)) = 1 Then
                k = CorpsTempStrength(loop1)
                Score += k
                If makelog Then AddLog(Str(k) & " points for surving power points from encirclement ")
            End If
        Next loop1

        '*multi corps distance to target penalty
        For i = 0 To GroupCounter
            ' Only corps of group type 5 or below whose strategy target is above 0 are checked
            ' against each other corps from the same start area with a different target. The loop
            ' meets i itself, but that pair always has the same target and is skipped.
            a = Straty.FindNr(i, -1, -1, -1, -1, -1)
            If a > -1 And GroupType(i) <= 5 Then
                If Straty.Data1(a) > 0 Then
                    For loop1 = 0 To GroupCounter
                        If CorpsStartLoc(loop1) = CorpsStartLoc(i) Then
                            x = Straty.FindNr(loop1, -1, -1, -1, -1, -1)
                            If x > -1 And GroupType(loop1) <= 5 Then
                                If Straty.Data1(x) <> Straty.Data1(a) Then
                                    'different target
                                    If HisAreaDistance(i, Straty.Data1(a)) > HisAreaDistance(loop1, Straty.Data1(a)) Then
                                        'more distance from target
                                        k = CInt(Math.Min(corpsstartStrength(loop1), corpsstartStrength(i)) * ((HisAreaDistance(i, Straty.Data1(a)) - HisAreaDistance(loop1, Straty.Data1(a))) / 500)) 'works also with points
                                        'changed to sqrt(k) to have less negative effect from small groups
                                        k = CInt(Math.Sqrt(k))
                                        ' The penalty is the square root of the smaller start
                                        ' strength times the extra distance divided by 500.
                                        ' Example: strengths 400 and 900 with 250 more distance
                                        ' give 400 * 0.5 = 200, then sqrt gives 14.
                                        Score -= k
                                        If makelog Then AddLog(Str(k) & " points for having group " & GroupName(i) & " moving while " & GroupName(loop1) & " would have been quicker. = " & Str(k) & " penalty.")
                                    End If
                                End If
                            End If
                        End If
                    Next loop1
                End If
            End If
        Next i

        If makelog Then AddLog("***=> FINAL SCORE AFTER ALL ROUNDS = " & Str(Score))

        'add bonus for overall strength at the moment. To improve further, corps kills by enemy should be subtracted for some better calculation. Accurate calculation of enemy troops killed should probably be good enough.
        TempStrength = 0
        ' Adds the square root of the total strength left in all corps, so 10000 left adds 100 and
        ' larger armies gain less per point.
        For loop1 = 0 To GroupCounter
            TempStrength += CorpsTempStrength(loop1)
        Next loop1
        Score += CInt(Math.Sqrt(TempStrength))
        If makelog Then AddLog("***=> FINAL SCORE AFTER SQRT(TOTALTROOPS) added = " & Str(Score))
        '
        Return Score
    End Function
    ''' <summary>
    ''' Returns a penalty that grows with each land corps' step distance to the nearest hostile area
    ''' holding VP, judged by the simulated AreaOwner. A corps counts only if it is in the current
    ''' area group, has a location above 0 and has not lost strength below its starting
    ''' CorpsStrength in the simulation.
    ''' </summary>
    Function ClosenessToFrontScore(ByVal makelog As Boolean) As Integer
        Dim i, k, distance, distancestep, closeness As Integer
        For loop1 = 0 To GroupCounter
            distance = 999999
            distancestep = 0
            i = 0
            closeness = 0
            ' A corps that fails these tests keeps distance at 999999 and adds nothing.
            If GroupType(loop1) <= 5 And CorpsLoc(loop1) > 0 Then
                If AreaGroup(CorpsLoc(loop1)) = CurrentAreaGroup Then
                    If CorpsStrength(loop1) <= CorpsTempStrength(loop1) Then
                        For k = 1 To AreaCount
                            'if the area is worth to attack
                            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, AreaOwner(k)) Then
                                ' An area qualifies if the AI VP map or the hex itself gives its
                                ' centre more than 0 VP.
                                If game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(AreaCenter(k).x, AreaCenter(k).y) > 0 Or game.Data.MapObj(0).HexObj(AreaCenter(k).x, AreaCenter(k).y).VP > 0 Then
                                    i = AreaSteps(k, CorpsLoc(loop1))
                                    ' Steps map to a multiplier of 0 for up to 1 step, then 2 more
                                    ' for each further step, up to 14 for more than 7 steps.
                                    If AreaSteps(k, CorpsLoc(loop1)) <= 1 Then
                                        distancestep = 0
                                    ElseIf AreaSteps(k, CorpsLoc(loop1)) <= 2 Then
                                        distancestep = 2
                                    ElseIf AreaSteps(k, CorpsLoc(loop1)) <= 3 Then
                                        distancestep = 4
                                    ElseIf AreaSteps(k, CorpsLoc(loop1)) <= 4 Then
                                        distancestep = 6
                                    ElseIf AreaSteps(k, CorpsLoc(loop1)) <= 5 Then
                                        distancestep = 8
                                    ElseIf AreaSteps(k, CorpsLoc(loop1)) <= 6 Then
                                        distancestep = 10
                                    ElseIf AreaSteps(k, CorpsLoc(loop1)) <= 7 Then
                                        distancestep = 12
                                    Else '>7
                                        distancestep = 14
                                    End If
                                    ' Zero steps, the corps' own area, is skipped, and the nearest
                                    ' qualifying area sets the multiplier.
                                    If i > 0 Then
                                        If i < distance Then
                                            distance = i
                                            closeness = distancestep
                                        End If
                                    End If
                                End If
                            End If
                        Next k
                    End If
                    If distance <= 99999 Then
                        If makelog Then AddLog(Str(closeness) & " point multiplier for " & GroupName(loop1) & ". Closest enemy dist =" & Str(distance))
                        ' The multiplier is weighted by the fourth root of start strength, cut to
                        ' an integer. Example: strength 256 gives 4, and a nearest target 3 steps
                        ' away gives 4 * 4 = 16.
                        closeness = CInt(Math.Sqrt(Math.Sqrt(corpsstartStrength(loop1)))) * closeness
                        ClosenessToFrontScore += closeness
                        If makelog Then AddLog("Removes -" & Str(closeness))
                    End If
                End If
            End If
        Next loop1
    End Function
    ''' <summary>
    ''' Works like ClosenessToFrontScore, but hostility is judged from the regime on the live map
    ''' hex at each area centre instead of the simulated owner, and each corps' penalty is halved.
    ''' </summary>
    Function ClosenessToCurrentFrontScore(ByVal makelog As Boolean) As Integer
        Dim i, k, distance, distancestep, closeness As Integer
        For loop1 = 0 To GroupCounter
            distance = 999999
            distancestep = 0
            i = 0
            closeness = 0
            If GroupType(loop1) <= 5 And CorpsLoc(loop1) > 0 Then
                If AreaGroup(CorpsLoc(loop1)) = CurrentAreaGroup Then
                    If CorpsStrength(loop1) <= CorpsTempStrength(loop1) Then
                        For k = 1 To AreaCount
                            'if the area is worth to attack
                            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(AreaCenter(k).x, AreaCenter(k).y).Regime) Then
                                ' Qualifying areas need VP above 0 either on the AI VP map or on
                                ' the hex itself.
                                If game.Data.RegimeObj(game.Data.Turn).AIVP(0).Value(AreaCenter(k).x, AreaCenter(k).y) > 0 Or game.Data.MapObj(0).HexObj(AreaCenter(k).x, AreaCenter(k).y).VP > 0 Then
                                    i = AreaSteps(k, CorpsLoc(loop1))
                                    If AreaSteps(k, CorpsLoc(loop1)) <= 1 Then
                                        distancestep = 0
                                    ElseIf AreaSteps(k, CorpsLoc(loop1)) <= 2 Then
                                        distancestep = 2
                                    ElseIf AreaSteps(k, CorpsLoc(loop1)) <= 3 Then
                                        distancestep = 4
                                    ElseIf AreaSteps(k, CorpsLoc(loop1)) <= 4 Then
                                        distancestep = 6
                                    ElseIf AreaSteps(k, CorpsLoc(loop1)) <= 5 Then
                                        distancestep = 8
                                    ElseIf AreaSteps(k, CorpsLoc(loop1)) <= 6 Then
                                        distancestep = 10
                                    ElseIf AreaSteps(k, CorpsLoc(loop1)) <= 7 Then
                                        distancestep = 12
                                    Else '>7
                                        distancestep = 14
                                    End If
                                    If i > 0 Then
                                        If i < distance Then
                                            distance = i
                                            closeness = distancestep
                                        End If
                                    End If
                                End If
                            End If
                        Next k
                    End If
                    If distance <= 99999 Then
                        If makelog Then AddLog(Str(closeness) & " point multiplier for " & GroupName(loop1) & ". Closest CURRENT FRONT enemy dist =" & Str(distance))
                        closeness = CInt(Math.Sqrt(Math.Sqrt(corpsstartStrength(loop1)))) * closeness
                        ' Halving goes through Integer assignment, so 16 becomes 8 and an odd 15
                        ' rounds to 8.
                        closeness = closeness / 2
                        ClosenessToCurrentFrontScore += closeness
                        If makelog Then AddLog("Removes -" & Str(closeness))
                    End If
                End If
            End If
        Next loop1
    End Function
    ''' <summary>
    ''' Breadth-first search over AreaSupplyBorder links; temp(n) holds 1 plus the step count at
    ''' which area n was reached. Returns the step count to too, or 9999 when too is not reached
    ''' within maxstep steps or the search runs out of new areas. A too equal to from is already
    ''' marked, so it is never reported and the call ends with 9999. Example: too is a neighbour of
    ''' a neighbour of from, so the result is 2.
    ''' </summary>
    Function GetAreaBorderSteps(ByVal from As Integer, ByVal too As Integer, ByVal maxstep As Integer) As Integer
        GetAreaBorderSteps = 0
        Dim i, p, [Continue], Back, step1 As Integer
        Dim temp(AreaCount) As Integer
        ' The temp array is local and zero-filled, so each call starts with only from marked.
        temp(from) = 1
        [Continue] = 1
        Back = 0
        Do While [Continue] = 1
            [Continue] = 0
            Back = Back + 1
            If Back > maxstep Then
                Return 9999
            End If
            ' Only areas reached in the previous step (marked Back) are expanded, which keeps the
            ' step count exact.
            For i = 1 To AreaCount
                If temp(i) = Back Then
                    For p = 1 To AreaSupplyBorderCount(i)
                        step1 = AreaSupplyBorder(i, p)
                        If temp(step1) = 0 Then
                            temp(step1) = Back + 1
                            If too = step1 Then
                                Return Back
                            End If
                            [Continue] = 1
                        End If
                    Next p
                End If
            Next i
        Loop
        Return 9999
    End Function
    ''' <summary>
    ''' Same breadth-first step count as GetAreaBorderSteps, but the links come from scanning the
    ''' full AreaNarrowBorder matrix, and the marks are kept in the shared stemp array, which must
    ''' cover indexes 0 to AreaCount.
    ''' </summary>
    Function GetAreaNarrowBorderSteps(ByVal from As Integer, ByVal too As Integer, ByVal maxstep As Integer) As Integer
        Dim i, p, [continue], back, step1 As Integer
        ' stemp is shared, so it is cleared at the start of every call before from is marked.
        For i = 0 To AreaCount
            stemp(i) = 0
        Next i
        stemp(from) = 1
        [continue] = 1 'means yes
        back = 0
        Do While [continue] = 1
            [continue] = 0 'no
            back += 1
            If back > maxstep Then
                Return 9999
            End If
            For i = 1 To AreaCount
                If stemp(i) = back Then
                    For p = 1 To AreaCount
                        ' Only entries above 0 and below 99 count as a link, and an area never
                        ' links to itself.
                        If AreaNarrowBorder(i, p) > 0 And AreaNarrowBorder(i, p) < 99 And i <> p Then
                            If stemp(p) = 0 Then
                                stemp(p) = back + 1
                                If too = p Then
                                    Return back
                                End If
                                [continue] = 1
                            End If
                        End If
                    Next p
                End If
            Next i
        Loop
        Return 9999
    End Function
    ''' <summary>
    ''' Returns the entrenchment of every subformation in placed units of AI group grp, averaged
    ''' with power points times quantity as weights, optionally only for units whose TempCategory
    ''' equals CatOnly. Example: 20 power at entrench 50 and 20 power at entrench 100 give (1000 +
    ''' 2000) / 40 = 75.
    ''' </summary>
    Function GetAverageCorpsEntrench(ByVal grp As Integer, Optional ByVal CatOnly As Integer = -1) As Integer
        Dim SFTotalEntrench As Integer = 0
        Dim EntrenchVariable As Integer
        Dim SFTotalPowerPts As Integer = 0
        Dim PowerVariable As Integer
        Dim loop1, loop2, un, sf As Integer
        For un = 0 To game.Data.UnitCounter
            ' PreDef = -1 and X above -1 pick out units that are actually on the map.
            If game.Data.UnitObj(un).PreDef = -1 Then
                'only functioning units
                If game.Data.UnitObj(un).AIGroup = grp And game.Data.UnitObj(un).X > -1 Then
                    '*ADDED CATEGORY SELECTOR
                    If game.Data.UnitObj(un).TempCategory = CatOnly Or CatOnly = -1 Then
                        For loop2 = 0 To game.Data.UnitObj(un).SFCount
                            sf = game.Data.UnitObj(un).SFList(loop2)
                            PowerVariable = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).PowerPts * game.Data.SFObj(sf).Qty
                            SFTotalEntrench += PowerVariable * game.Data.SFObj(sf).CurrentEntrench
                            SFTotalPowerPts += PowerVariable
                        Next loop2
                    End If
                End If
            End If
        Next un
        '*FIX FOR ZERO POWER POINTS
        If SFTotalPowerPts = 0 Then
            ' No matching power points gives 0 instead of a division by zero.
            Return 0
        Else
            Return SFTotalEntrench / SFTotalPowerPts
        End If
    End Function
    ''' <summary>
    ''' Same power-weighted average as GetAverageCorpsEntrench, but over units not of the regime
    ''' whose turn it is that stand on hexes which AreaMatrixNarrow maps to Area.
    ''' </summary>
    Function GetAverageAreaEntrench(ByVal Area As Integer, Optional ByVal CatOnly As Integer = -1) As Integer
        Dim SFTotalEntrench As Integer = 0
        Dim EntrenchVariable As Integer
        Dim SFTotalPowerPts As Integer = 0
        Dim PowerVariable As Integer
        Dim loop1, loop2, un, sf As Integer
        For un = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(un).PreDef = -1 Then
                'only functioning units
                'only enemy counted, ours got their TempStrength in resupply phase
                If GetRegime(game.Data.UnitObj(un).Regime) <> GetGameDataTurn() And game.Data.UnitObj(un).X > -1 Then
                    ' Units count toward an area only through the AreaMatrixNarrow lookup of their
                    ' hex.
                    If AreaMatrixNarrow(game.Data.UnitObj(un).X, game.Data.UnitObj(un).Y) = Area Then
                        '*SAME CAT CHECK USED.
                        If game.Data.UnitObj(un).TempCategory = CatOnly Or CatOnly = -1 Then
                            For loop2 = 0 To game.Data.UnitObj(un).SFCount
                                sf = game.Data.UnitObj(un).SFList(loop2)
                                PowerVariable = game.Data.SFTypeObj(game.Data.SFObj(sf).Type).PowerPts * game.Data.SFObj(sf).Qty
                                SFTotalEntrench += PowerVariable * game.Data.SFObj(sf).CurrentEntrench
                                SFTotalPowerPts += PowerVariable
                            Next loop2
                        End If
                    End If
                End If
            End If
        Next un
        '*FIX FOR ZERO POWER POINTS
        If SFTotalPowerPts = 0 Then
            ' An area with no enemy power points reports 0 entrenchment.
            Return 0
        Else
            Return SFTotalEntrench / SFTotalPowerPts
        End If

    End Function
End Class
