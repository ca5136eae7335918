''' <summary>
''' Simulates a few turns of fighting on a per-hex grid so the AI can score a front plan. Ownership,
''' front IDs, troop power, supply distances, bottleneck value and VP live in matrix fields that
''' every method reads and changes. The constructor builds these from the AI's matrices and game
''' data, runs the three supply spreads and records the starting troop and VP totals.
''' CellularAutomatonStartXIterations then plays rounds in a fixed order: friendly moves and
''' attacks, enemy supply, enemy moves and attacks, friendly supply, pocket and front adjustments,
''' then per-front statistics. GetScore compares the final troop and VP ratios with the starting
''' ones.
''' </summary>
Public Class AIWorld
    ''' <summary>
    ''' The owning AI object; every matrix, map lookup, tuning value and game-data access goes
    ''' through it.
    ''' </summary>
    Public ai As DC2AIClass
    ''' <summary>
    ''' owner marks each hex REGIME_SELF or REGIME_ENEMY and flips when the automaton captures a
    ''' hex. frontline holds the front ID a friendly hex belongs to, with 0 for none. troops holds
    ''' simulated power per hex; it can go negative after losses are spread until a later step
    ''' clears it. move is filled alongside troops by SetTroopsAndAPMatrix.
    ''' </summary>
    Public owner, frontline, troops, move As AIMatrix
    ''' <summary>
    ''' friendlyBottleneck comes from SetFriendlyBottleNeckMatrix and biases friendly spreading,
    ''' enemy spreading and enemy target choice. encircleId labels each cut-off friendly pocket with
    ''' a number from 1 upward and holds 0 elsewhere.
    ''' </summary>
    Public friendlyBottleneck, encircleId As AIMatrix
    ''' <summary>
    ''' Holds one entry per pocket: Id is the encircleId label and Weight is its hex count.
    ''' MagicRetreatsFriendly reads these to pick a retreat range.
    ''' </summary>
    Public encircleSize As SimpleList
    ''' <summary>
    ''' Supply matrices hold a distance-like value: 0 at supply sources, rising outward, and 9999
    ''' where the spread never reached. Throughout the class a value of 999 or more is treated as
    ''' cut off.
    ''' </summary>
    Public vp, friendlySupply, friendlySupplyRoute, enemySupply As AIMatrix
    ''' <summary>
    ''' Set once by SetStartValues after the supply spreads have run. GetScore divides by the enemy
    ''' totals, which is why SetStartValues forces them to at least 1.
    ''' </summary>
    Public startFriendlyTroops, startEnemyTroops As Integer
    Public startFriendlyVP, startEnemyVP As Integer
    ''' <summary>
    ''' Holds a score snapshot per round index 0 to 99. A value of -999999 marks an empty slot, and
    ''' only the other values take part in the average in GetScore.
    ''' </summary>
    Public halfScore(99) As Integer
    ''' <summary>
    ''' FriendlyMod multiplies friendly hex power in the constructor and the reserve power delivered
    ''' by CellularAutomatonReserveDelivery.
    ''' </summary>
    Public AbsoluteFriendlyMod, FriendlyMod As Single
    ''' <summary>
    ''' Percentage of the starting friendly power that sits within VAR_SUPPLY_MAXIMUM_RANGE, set by
    ''' SetStartValues.
    ''' </summary>
    Public InitialPercentageInSupply As Integer
    Public frontList As AIFrontList
    ''' <summary>
    ''' Iteration counter shared across calls of CellularAutomatonStartXIterations. It is 1 during
    ''' the first round, and attack eligibility, river crossing, enemy loss scaling and statistics
    ''' all branch on it.
    ''' </summary>
    Public run As Integer = 0

    ''' <summary>
    ''' Returns the percentage of a unit's subformation quantity whose type has AIRoleScore(10)
    ''' above 0. The loop runs from 0 through SFCount, so SFCount is the last index. Example: a
    ''' quantity of 3 with that role and 7 without gives 3 / 10 * 100 = 30.
    ''' </summary>
    Public Function UnitOffensiveModifier(ByVal unr As Integer) As Integer
        '4 counters, unit nr, sf nr, sftype nr
        Dim a, cnt1, cnt2 As Integer
        Dim totalCount, stCount, SFs As Integer
        Dim stNr As Integer
        Dim ratio As Single

        totalCount = 0
        stCount = 0
        For a = 0 To ai.game.Data.UnitObj(unr).SFCount
            SFs = ai.game.Data.UnitObj(unr).SFList(a)
            stNr = ai.game.Data.SFObj(SFs).Type
            If (ai.game.Data.SFTypeObj(stNr).AIRoleScore(10) > 0) Then
                totalCount = totalCount + ai.game.Data.SFObj(SFs).Qty
                stCount = stCount + ai.game.Data.SFObj(SFs).Qty
            Else
                totalCount = totalCount + ai.game.Data.SFObj(SFs).Qty
            End If
        Next

        ratio = CSng(stCount / totalCount) * 100
        UnitOffensiveModifier = CInt(ratio)

    End Function
    ''' <summary>
    ''' Builds the starting world, and the order of steps matters. owner must exist before the enemy
    ''' boost scan, troops before the scaling passes, and friendlySupply before the bottleneck
    ''' matrix and SetStartValues, which both read it. ModifyForUnitRatio scales friendly front
    ''' hexes by their front's UnitCountRatio. The bottleneck weakness option raises or lowers enemy
    ''' hex power relative to the average enemy boost.
    ''' </summary>
    Sub New(ByRef tai As DC2AIClass, ByVal tfrontList As AIFrontList, Optional ByVal tFriendlyMod As Single = 1, _
            Optional ByVal tAbsoluteFriendlyMod As Single = 0, _
            Optional ByVal ModifyForUnitRatio As Boolean = False)
        'relies on frontMatrix as frontline units and friendlyUnitMatrix as "ammo resources", ie unit power(so this is only damaged units)
        ai = tai
        frontList = tfrontList

        '1. set owner, troops
        '2. regime vp matrix is used
        '3. supply matrix is not set here, will be set when running cellular automaton
        frontline = ai.frontMatrix.Clone
        SetOwner()

        Dim ownerX, ownerY, ownerStack, TC3 As Integer
        Dim x, y As Integer
        Dim value1 As Integer
        Dim value2 As Integer
        Dim value3 As Integer
        Dim value4 As Integer

        Dim unr As Integer


        ' When the option is on, this scans enemy-owned hexes that hold units. ownerStack ends as
        ' the largest enemyBoostMatrix value, and TC3 as the average over those hexes; TC3 is the
        ' baseline the per-hex tiers below measure against.
        If ai.VAR_STRATEGIC_WEAKNESS_AT_BOTTLENECK Then
            Dim totalHexes As Integer = 0

            For ownerX = 0 To ai.map.MapWidth
                For ownerY = 0 To ai.map.MapHeight
                    If owner.Value(ownerX, ownerY) = REGIME_ENEMY Then
                        If ai.map.HexObj(ownerX, ownerY).UnitCounter > -1 Then
                            totalHexes = totalHexes + 1
                            If ai.enemyBoostMatrix.Value(ownerX, ownerY) > ownerStack Then
                                ownerStack = ai.enemyBoostMatrix.Value(ownerX, ownerY)
                            End If
                            TC3 = TC3 + ai.enemyBoostMatrix.Value(ownerX, ownerY)
                        End If
                    End If
                Next
            Next
            ' When no enemy-held hex carries units, TC3 stays 0 and no division takes place.
            If totalHexes > 0 Then
                TC3 = CInt(TC3 / totalHexes)
            End If
        End If

        ' Fills the troops and move matrices for the whole map from frontList. Nothing else in the
        ' constructor assigns troops before the loops below read it.
        ai.SetTroopsAndAPMatrix(troops, move, ai.map.MapWidth, ai.map.MapHeight, 0, 0, frontList, -1, False, False, frontline, -1)
        FriendlyMod = tFriendlyMod
        AbsoluteFriendlyMod = tAbsoluteFriendlyMod

        For ownerX = 0 To ai.map.MapWidth
            For ownerY = 0 To ai.map.MapHeight
                ' Custom extra troops are added before any scaling, so FriendlyMod and the
                ' unit-ratio factor also apply to them.
                If ai.CustomCalls.HasCustumCalls Then troops.Value(ownerX, ownerY) = troops.Value(ownerX, ownerY) + ai.CustomCalls.CustomRuleWorld_ExtraTroopsOnHex(ownerX, ownerY, troops.Value(ownerX, ownerY))
                If owner.Value(ownerX, ownerY) = REGIME_SELF Then
                    ' Example: a FriendlyMod of 0.8 turns 50 into 40.
                    troops.Value(ownerX, ownerY) = CInt(troops.Value(ownerX, ownerY) * FriendlyMod)
                End If
                ' The front's UnitCountRatio is clamped to 0.2..1. A ratio of 0.1 therefore still
                ' keeps a fifth, so 50 becomes 10, and a ratio above 1 never adds power. Only
                ' hexes already assigned to a front are affected.
                If owner.Value(ownerX, ownerY) = REGIME_SELF And ModifyForUnitRatio = True And frontline.Value(ownerX, ownerY) > 0 Then
                    troops.Value(ownerX, ownerY) = CInt(troops.Value(ownerX, ownerY) * Math.Max(0.2, Math.Min(1, frontList.Front(frontList.GetFrontNr(frontline.Value(ownerX, ownerY))).UnitCountRatio)))
                End If

                If owner.Value(ownerX, ownerY) = REGIME_ENEMY Then
                    value1 = troops.Value(ownerX, ownerY)

                    ' The tiers compare the hex's boost minus the average TC3 with multiples of
                    ' TC3. Example with TC3 = 10: a boost of 100 gives 90, at least 90, so power
                    ' doubles; 50 gives 40, at least 30, so x1.25; 15 gives 5, so power is
                    ' unchanged; 5 gives -5, so x0.75. When TC3 is 0 every threshold is 0, and any
                    ' nonnegative difference lands in the doubling tier.
                    If ai.VAR_STRATEGIC_WEAKNESS_AT_BOTTLENECK And value1 > 0 Then
                        value2 = ai.enemyBoostMatrix.Value(ownerX, ownerY) - TC3
                        If value2 >= TC3 * 9 Then
                            value1 = value1 * 2
                        ElseIf value2 >= TC3 * 7 Then
                            value1 = CInt(value1 * 1.75)
                        ElseIf value2 >= TC3 * 5 Then
                            value1 = CInt(value1 * 1.5)
                        ElseIf value2 >= TC3 * 3 Then
                            value1 = CInt(value1 * 1.25)
                        ElseIf value2 >= 0 Then
                            value2 = value2
                        ElseIf value2 <= 0 Then
                            value1 = CInt(value1 * 0.75)
                        End If

                        troops.Value(ownerX, ownerY) = value1
                    End If
                End If
                ' Averages UnitOffensiveModifier over the hex's units that have a land
                ' subformation. An empty hex has UnitCounter -1, so the loop does not run and
                ' value1 stays 0.
                If owner.Value(ownerX, ownerY) = REGIME_ENEMY Then
                    value1 = 0
                    value2 = 0
                    For value3 = 0 To ai.map.HexObj(ownerX, ownerY).UnitCounter
                        value4 = ai.map.HexObj(ownerX, ownerY).UnitList(value3)
                        If ai.game.HandyFunctionsObj.HasUnitlandSF(value4) = True Then
                            value1 = value1 + UnitOffensiveModifier(value4)
                            value2 = value2 + 1
                        End If
                    Next

                    If value2 > 0 And value1 > 0 Then
                        value1 = CInt(value1 / value2)
                    End If
                End If
            Next
        Next

        ' Damps power near the map edge: the outer ring is divided by 4, the next by 2 and the
        ' third by 1.5. The three tests are independent, so a hex matching more than one ring is
        ' divided repeatedly. At x = 0, y = 1, a value of 80 becomes 20 and then 10.
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If x = 0 Or y = 0 Or x = ai.map.MapWidth Or y = ai.map.MapHeight Then troops.Value(x, y) = CInt(troops.Value(x, y) / 4)
                If x = 1 Or y = 1 Or x = ai.map.MapWidth - 1 Or y = ai.map.MapHeight - 1 Then troops.Value(x, y) = CInt(troops.Value(x, y) / 2)
                If x = 2 Or y = 2 Or x = ai.map.MapWidth - 2 Or y = ai.map.MapHeight - 2 Then troops.Value(x, y) = CInt(troops.Value(x, y) / 1.5)
            Next
        Next

        ' Holds VP per hex; enemy target scoring and enemy movement toward the front read it.
        vp = ai.SetVPMatrix()

        ' Friendly supply, the friendly supply route and enemy supply are each seeded at the
        ' supply source coordinates and spread over the current owner matrix. Later rounds repeat
        ' these calls after ownership has changed.
        CellularAutomatonSetFriendlySupply()
        CellularAutomatonSetFriendlySupplyRoute()
        CellularAutomatonSetEnemySupply()

        ' Built after friendlySupply because it reads that matrix together with owner.
        friendlyBottleneck = ai.SetFriendlyBottleNeckMatrix(Nothing, friendlySupply, owner, False, 2)
        ' Records the starting totals from the scaled troops and fresh supply; GetScore measures
        ' change against them.
        SetStartValues()

        ' Empties every round slot, so GetScore averages nothing until SetHalfScore fills one.
        For value2 = 0 To 99
            halfScore(value2) = -999999
        Next
    End Sub
    ''' <summary>
    ''' Bare constructor for Clone, which fills the fields itself.
    ''' </summary>
    Sub New()
    End Sub
    ''' <summary>
    ''' Copies the state a trial run changes: owner, frontline, troops, move and the three supply
    ''' matrices are cloned, while ai and vp are assigned directly. Before copying, this instance's
    ''' own frontline is reset from ai.frontMatrix, so both the source and the copy start from the
    ''' AI's fronts. Fields not set here, such as frontList, friendlyBottleneck, the encircle data,
    ''' FriendlyMod and run, keep their defaults in the copy.
    ''' </summary>
    Public Function Clone() As AIWorld
        Dim t As AIWorld
        Dim a As Integer

        t = New AIWorld()
        t.ai = ai
        frontline = ai.frontMatrix.Clone
        t.owner = owner.Clone
        t.frontline = frontline.Clone
        t.troops = troops.Clone
        t.move = move.Clone
        t.friendlySupply = friendlySupply.Clone
        t.friendlySupplyRoute = friendlySupplyRoute.Clone
        t.enemySupply = enemySupply.Clone
        t.startEnemyTroops = startEnemyTroops
        t.startFriendlyTroops = startFriendlyTroops
        t.startEnemyVP = startEnemyVP
        t.startFriendlyVP = startFriendlyVP
        t.vp = vp

        For a = 0 To 99
            t.halfScore(a) = halfScore(a)
        Next
        Clone = t
    End Function
    ''' <summary>
    ''' Stores the score of the current state for round tround, which must be 0..99. halfscoreCalc
    ''' is True, so the stored value is the raw score rather than an average that already contains
    ''' other rounds.
    ''' </summary>
    Public Sub SetHalfScore(ByVal tround As Integer, ByVal tPlan As AIFrontList)
        halfScore(tround) = GetScore("", False, tPlan, True)
    End Sub
    ''' <summary>
    ''' Sums VP and positive troop power for each side, plus the friendly troops inside maximum
    ''' supply range, and stores them as the start values. The Integer result is False converted, so
    ''' it is always 0.
    ''' </summary>
    Function SetStartValues() As Integer
        Dim x, y As Integer
        Dim ownerCount, realOwnerCount As Integer
        Dim ownerPower, realOwnerPower As Integer
        Dim supplyPower, VPself As Integer

        ownerCount = 0
        realOwnerCount = 0
        ownerPower = 0
        realOwnerPower = 0
        supplyPower = 0
        VPself = 0

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If owner.Value(x, y) = REGIME_SELF Then
                    ' A hex's VP is its map VP plus the value of the regime's AIVP layer 0 at that
                    ' hex; only positive sums are counted.
                    If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y) > 0 Then VPself = VPself + ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y)
                    If troops.Value(x, y) > 0 Then realOwnerPower = realOwnerPower + troops.Value(x, y)
                    ' This adds the hex's troops whether positive or not, unlike realOwnerPower,
                    ' which skips values of 0 or below.
                    If friendlySupply.Value(x, y) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                        supplyPower = supplyPower + troops.Value(x, y)
                    End If
                ElseIf owner.Value(x, y) = REGIME_ENEMY Then
                    If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y) > 0 Then ownerCount = ownerCount + ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y)
                    If troops.Value(x, y) > 0 Then ownerPower = ownerPower + troops.Value(x, y)
                End If
            Next
        Next

        ' Example: 300 of 400 friendly power in range gives 75. Math.Max keeps the divisor at
        ' least 1 when friendly power is 0.
        InitialPercentageInSupply = CInt(supplyPower * 100 / Math.Max(1, realOwnerPower))

        ' The enemy totals become divisors in GetScore, so 0 becomes 1. The friendly totals are
        ' numerators and may stay 0.
        If ownerPower = 0 Then ownerPower = 1
        If ownerCount = 0 Then ownerCount = 1

        startFriendlyTroops = realOwnerPower
        startEnemyTroops = ownerPower
        startFriendlyVP = VPself
        startEnemyVP = ownerCount

        SetStartValues = False
    End Function
    ''' <summary>
    ''' The score is the change in the friendly-to-enemy troop ratio plus the change in the VP
    ''' ratio, each times 100. Unless halfscoreCalc is set, it is then averaged with the stored
    ''' round scores. With DoLog, the method also writes the breakdown, each front of the plan and
    ''' its unit names to a log whose name begins with the score.
    ''' </summary>
    Function GetScore(ByVal logFileName As String, ByVal DoLog As Boolean, ByVal plan As AIFrontList, ByVal halfscoreCalc As Boolean) As Integer
        'returns a value (worldscore), higher = better

        Dim x, y As Integer
        Dim ownerCount, friendlyVP, enemyVP As Integer
        Dim ownerPower, friendlyPower As Integer
        Dim enemyPower As Integer
        Dim startRatio, EndRatio, value As Single
        Dim startRatioVP, EndRatioVP, value2 As Single
        Dim score As Integer
        Dim score1, score2 As Integer
        Dim zz As String
        Dim g As Integer


        score = 0
        ownerPower = 0
        friendlyPower = 0
        startRatio = 0

        friendlyVP = 0
        enemyVP = 0
        startRatioVP = 0

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If owner.Value(x, y) = REGIME_SELF Then
                    If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y) > 0 Then friendlyVP = friendlyVP + ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y)
                    If troops.Value(x, y) > 0 Then friendlyPower = friendlyPower + troops.Value(x, y)
                ElseIf owner.Value(x, y) = REGIME_ENEMY Then
                    If ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y) > 0 Then enemyVP = enemyVP + ai.map.HexObj(x, y).VP + ai.game.Data.RegimeObj(ai.GetGameDataTurn).AIVP(0).Value(x, y)
                    If troops.Value(x, y) > 0 Then ownerPower = ownerPower + troops.Value(x, y)
                End If
            Next
        Next

        ' Enemy totals of 0 become 1 so the end ratios stay finite.
        If ownerPower = 0 Then ownerPower = 1
        If enemyVP = 0 Then enemyVP = 1
        ' Example: start troops of 100 against 200 give 0.5 and end troops of 120 against 150 give
        ' 0.8, so score1 = 30. Start VP of 10 against 20 give 0.5 and end VP of 15 against 10 give
        ' 1.5, so score2 = 100 and the score is 130.
        startRatio = startFriendlyTroops / startEnemyTroops
        EndRatio = friendlyPower / ownerPower
        score1 = CInt((EndRatio - startRatio) * 100)
        startRatioVP = startFriendlyVP / startEnemyVP
        EndRatioVP = friendlyVP / enemyVP
        score2 = CInt((EndRatioVP - startRatioVP) * 100)
        score2 = score2 * 1
        score = score1 + score2


        ' h starts at 1 to count the current score. Example: stored rounds of 40 and 20 with a
        ' current 130 give (130 + 40 + 20) / 3 = 63.33, which rounds to 63.
        If halfscoreCalc = False Then
            Dim h As Integer

            h = 1
            For x = 0 To 99
                If halfScore(x) > -999999 Then
                    h = h + 1
                    score = score + halfScore(x)
                End If
            Next
            score = CInt(score / h)
        End If

        ' The log is cleared first, so it shows only this call.
        If DoLog = True Then
            ai.ClearLog()
            ai.AddLog("StartFriendlyTroops = " & startFriendlyTroops.ToString)
            ai.AddLog("StartEnemyTroops = " & startEnemyTroops.ToString)
            ai.AddLog("EndFriendlyTroops = " & friendlyPower.ToString)
            ai.AddLog("EndEnemyTroops = " & ownerPower.ToString)
            ai.AddLog("Initial Ratio = " & startRatio.ToString & ", End Ratio = " & EndRatio.ToString)
            ai.AddLog("------------")
            ai.AddLog("Score1 = " & score1.ToString)
            ai.AddLog("")
            ai.AddLog("StartFriendlyVP = " & startFriendlyVP.ToString)
            ai.AddLog("StartEnemyVP = " & startEnemyVP.ToString)
            ai.AddLog("EndFriendlyVP = " & friendlyVP.ToString)
            ai.AddLog("EndEnemyVP = " & enemyVP.ToString)
            ai.AddLog("Initial Ratio = " & startRatioVP.ToString & ", End Ratio = " & EndRatioVP.ToString)
            ai.AddLog("------------")
            ai.AddLog("Score2 = " & score2.ToString)
            ai.AddLog("")
            If halfscoreCalc = False Then
                For x = 0 To 99
                    If halfScore(x) > -999999 Then ai.AddLog("Round " & x.ToString & " score: " & halfScore(x).ToString)
                Next
            End If
            ai.AddLog("")

            ai.AddLog("Final Score = " & score.ToString)
            ai.AddLog("")
            ai.AddLog("---------------------")
            ai.AddLog("FRONTS:")
            ai.AddLog("")
            ' Lists every front of the plan: its type, the stance for frontline fronts, its
            ' average strength, and the target and distance for reserves, followed by the names of
            ' its units.
            For x = 0 To plan.Counter
                Dim TFname As String

                TFname = ""
                If plan.Front(x).FrontType = FRONTTYPE_FRONTLINE Then TFname = " , type: FRONTLINE"
                If plan.Front(x).FrontType = FRONTTYPE_RESERVE Then TFname = " , type: RESERVE"
                If plan.Front(x).FrontType = FRONTTYPE_FRONTLINE Then
                    TFname = TFname & vbNewLine & "STANCE: "
                    If plan.Front(x).StartStance = FRONTSTANCE_ATTACK Then TFname = TFname & "ATTACK"
                    If plan.Front(x).StartStance = FRONTSTANCE_HOLD Then TFname = TFname & "HOLD"
                    If plan.Front(x).StartStance = FRONTSTANCE_RETREAT Then TFname = TFname & "RETREAT"
                End If
                TFname = TFname & ", AVG.STRENGTH: " & plan.Front(x).AverageStrength.ToString
                If plan.Front(x).FrontType = FRONTTYPE_RESERVE Then
                    TFname = TFname & vbNewLine & "TARGET-FRONT: " & plan.Front(x).TargetFrontID.ToString
                    TFname = TFname & ", DISTANCE: " & plan.Front(x).Distance.ToString
                End If
                ai.AddLog("FRONT " & plan.Front(x).FrontID.ToString & TFname)
                ai.AddLog("----------------------------------")
                For y = 0 To plan.Front(x).units.counter
                    g = plan.Front(x).units.unr(y)
                    ai.AddLog(ai.game.Data.UnitObj(g).Name)
                Next
                ai.AddLog("")
            Next
            ' The file name carries the final score ahead of logFileName, so logs of different
            ' plans show their score in the name.
            ai.WriteLog("score=" & score.ToString & "_" & logFileName)
        End If
        GetScore = score

    End Function
    ''' <summary>
    ''' Builds owner for the full map from the AI's owner matrix; every automaton step reads and
    ''' updates it.
    ''' </summary>
    Sub SetOwner()
        'owner matrix is used in automaton
        owner = ai.SetOwnerMatrix(0, 0, ai.map.MapWidth, ai.map.MapHeight)
        Dim startx, starty As Integer
    End Sub
    ''' <summary>
    ''' Seeds 0 at each of up to four active supply sources of the AI's regime and leaves every
    ''' other hex at 9999. The values are then spread over REGIME_SELF hexes with the friendly move
    ''' type. Hexes the spread never reaches stay at 9999, which later code reads as out of supply.
    ''' </summary>
    Public Sub CellularAutomatonSetFriendlySupply()
        Dim a, x, y As Integer

        friendlySupply = New AIMatrix(ai)
        friendlySupply.SetAllValuesTo(9999)
        For a = 0 To 3
            If ai.VAR_SUPPLY_ACTIVE(ai.GetGameDataTurn, a) = True Then
                x = ai.VAR_SUPPLY_X(ai.GetGameDataTurn, a)
                y = ai.VAR_SUPPLY_Y(ai.GetGameDataTurn, a)
                friendlySupply.Value(x, y) = 0
            End If
        Next

        friendlySupply.ExpandAsSimplifiedSupplyMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, REGIME_SELF, Nothing)
    End Sub
    ''' <summary>
    ''' Uses the same seeds as friendlySupply but spreads with the route variant.
    ''' CellularAutomatonFallBack moves troops toward hexes with lower route values.
    ''' </summary>
    Public Sub CellularAutomatonSetFriendlySupplyRoute()
        Dim a, x, y As Integer

        friendlySupplyRoute = New AIMatrix(ai)
        friendlySupplyRoute.SetAllValuesTo(9999)
        For a = 0 To 3
            If ai.VAR_SUPPLY_ACTIVE(ai.GetGameDataTurn, a) = True Then
                x = ai.VAR_SUPPLY_X(ai.GetGameDataTurn, a)
                y = ai.VAR_SUPPLY_Y(ai.GetGameDataTurn, a)
                friendlySupplyRoute.Value(x, y) = 0
            End If
        Next

        friendlySupplyRoute.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, REGIME_SELF, False, False, True, 0, False, 1, 0, Nothing)
    End Sub
    ''' <summary>
    ''' Seeds 0 at the active sources of every regime that is neither allied with nor the same as
    ''' the regime whose turn it is. The values are then spread over REGIME_ENEMY hexes with the
    ''' enemy move type.
    ''' </summary>
    Public Sub CellularAutomatonSetEnemySupply()
        Dim b, a, x, y As Integer

        enemySupply = New AIMatrix(ai)
        enemySupply.SetAllValuesTo(9999)
        For b = 0 To ai.game.Data.RegimeCounter
            If ai.game.HandyFunctionsObj.IsAlliedOrSelf(b, ai.game.Data.Turn, False) = False Then
                For a = 0 To 3
                    If ai.VAR_SUPPLY_ACTIVE(b, a) = True Then
                        x = ai.VAR_SUPPLY_X(b, a)
                        y = ai.VAR_SUPPLY_Y(b, a)
                        enemySupply.Value(x, y) = 0
                    End If
                Next
            End If
        Next

        enemySupply.ExpandAsSimplifiedSupplyMatrix(ai.VAR_SUPPLY_ENEMY_MOVETYPE, owner, REGIME_ENEMY, Nothing)

    End Sub
    ''' <summary>
    ''' Of the listed steps, only the enemy supply refresh happens here. Enemy spreading and attacks
    ''' follow in CellularAutomatonEnemyForces, which the iteration loop calls next, so those
    ''' attacks use supply that matches the ownership left by the friendly phase.
    ''' </summary>
    Public Sub CellularAutomatonEnemyNextTurn()
        '1. set supply sphere
        '2. spread out enemy troops (2 steps)
        '3. set number of troops wanted for the front
        '4. attack  (*can deliver supply)
        '5. spread out enemy troops  (*can deliver supply)
        'there are more enemy front then friendly, but not more than 2 enemy fronts on the same area

        'this one is called inside a second automaton instance, so no ai functions:
        CellularAutomatonSetEnemySupply()

    End Sub
    ''' <summary>
    ''' Recomputes friendly supply and route after the enemy phase, so pocket detection and the next
    ''' round's attacks see the new ownership.
    ''' </summary>
    Public Sub CellularAutomatonFriendlyNextTurn()
        '1. set supply spheres (2)
        '2. spread out mathimatically and allocate number of troops wanted for the front 
        '3. deliver supply
        '4. attack
        '5. spread out mathimatically and allocate number of troops wanted for the front. Move as well
        '6. deliver supply, new supply spheres (2)


        'This one is called inside a second automaton instance, so no ai functions:
        CellularAutomatonSetFriendlySupply()
        CellularAutomatonSetFriendlySupplyRoute()
    End Sub
    ''' <summary>
    ''' Runs the post-round adjustments. EncirclementSizesFriendly must run before
    ''' MagicRetreatsFriendly, because the retreat reads encircleId and encircleSize. The two
    ''' equalizers run last, so they average the troops after the retreats have moved them.
    ''' </summary>
    Public Sub CellularImprovementsDc4()

        IncreaseFrontAreaSize()

        EncirclementSizesFriendly()

        MagicRetreatsFriendly()

        EqualizeFrontFriendly()

        EqualizeFrontEnemy()

    End Sub
    ''' <summary>
    ''' Widens fronts inward. A mask is expanded from the enemy-owned hexes and shifted down by 2.
    ''' Values above VAR_FRONTLINE_DEPTH then become 0 and the other positive values become 1, and
    ''' frontline IDs are expanded only into hexes marked 1, with VAR_FRONTLINE_DEPTH + 1 as the
    ''' expansion argument.
    ''' </summary>
    Public Sub IncreaseFrontAreaSize()
        Dim tOwner As AIMatrix
        Dim x, y As Integer

        tOwner = owner.Clone
        tOwner.SetAllValuesNotValueXTo(0, REGIME_ENEMY)
        tOwner.ExpandAndAddValueForAnyRegime(9999, False)
        tOwner.SetAllValuesSubtractWith(2)
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If tOwner.Value(x, y) > ai.VAR_FRONTLINE_DEPTH Then
                    tOwner.Value(x, y) = 0
                ElseIf tOwner.Value(x, y) > 0 Then
                    tOwner.Value(x, y) = 1
                End If
            Next
        Next

        frontline.ExpandValueForAnyRegimeWithinMask(tOwner, ai.VAR_FRONTLINE_DEPTH + 1)
    End Sub
    ''' <summary>
    ''' Labels every friendly hex at supply 999 or more with a pocket number, grouping connected
    ''' cut-off hexes, and counts the size of each pocket.
    ''' </summary>
    Public Sub EncirclementSizesFriendly()
        Dim a As Coordinate
        Dim x, y, i, encircleCounter, b, c, d As Integer
        Dim tOwner As AIMatrix
        Dim stop1 As Integer

        ' A fresh label matrix is created on each call, so labels from earlier rounds never carry
        ' over.
        encircleId = New AIMatrix(ai)
        tOwner = owner.Clone
        ' The mask keeps REGIME_SELF hexes. In-supply hexes that touch an unsupplied hex are removed
        ' below, so a pocket's flood fill cannot run out into the supplied area.
        tOwner.SetAllValuesNotValueXTo(0, REGIME_SELF)

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If friendlySupply.Value(x, y) > 999 Then
                    For i = 1 To 6
                        a = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
                        If a.onmap = True Then
                            If friendlySupply.Value(a.x, a.y) <= 999 Then
                                tOwner.Value(a.x, a.y) = 0
                            End If
                        End If
                    Next
                End If
            Next
        Next

        encircleSize = New SimpleList
        encircleCounter = 0
        stop1 = 1
        ' Repeats full-map scans until a scan finds no unlabelled cut-off friendly hex. Each seed
        ' is labelled directly before the mask-limited expansion, so every pass that sets stop1
        ' labels at least one new hex and the loop must end. Labels count up from 1 in scan order.
        Do While stop1 = 1
            stop1 = 0
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    If friendlySupply.Value(x, y) >= 999 And owner.Value(x, y) = REGIME_SELF And encircleId.Value(x, y) < 1 Then
                        encircleCounter = encircleCounter + 1
                        encircleId.Value(x, y) = encircleCounter
                        encircleId.ExpandSpecificValueForSameRegimeWithinMask(encircleCounter, 99, tOwner)
                        stop1 = 1
                        b = b
                    End If
                Next
            Next
        Loop

        ' Each labelled hex adds weight 1 to its pocket's entry, and MagicRetreatsFriendly reads
        ' Weight as the pocket size. Example: a pocket of 5 hexes with label 3 ends as Id 3,
        ' Weight 5.
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If encircleId.Value(x, y) > 0 Then encircleSize.AddWeight(encircleId.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
            Next
        Next

    End Sub
    ''' <summary>
    ''' Moves troops out of small pockets to nearby supplied friendly hexes, preferring hexes of the
    ''' same front and well-supplied ones.
    ''' </summary>
    Public Sub MagicRetreatsFriendly()
        Dim retreatOwner As AIMatrix
        Dim x, y As Integer

        ' Before the expansion, retreatOwner keeps nonzero values only on supplied friendly hexes
        ' outside any pocket. Afterwards its value on a pocket hex is compared with the retreat
        ' range to decide whether that hex's troops may leave.
        retreatOwner = owner.Clone
        retreatOwner.SetAllValuesNotValueXTo(0, REGIME_SELF)
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If encircleId.Value(x, y) > 0 Or friendlySupply.Value(x, y) >= 999 Then
                    retreatOwner.Value(x, y) = 0
                End If
            Next
        Next
        retreatOwner.ExpandAndAddValueForAnyRegime(9999, False)

        Dim a, b, x2, y2, i As Integer
        Dim c, size As Integer
        Dim d As Integer
        Dim retreats As Integer
        Dim x3, y3, bestx, besty, bestRetreat As Integer
        Dim distToEnd As Integer


        'loops thru encirclements
        For a = 0 To encircleSize.Counter
            c = encircleSize.Id(a)
            size = encircleSize.Weight(a)
            d = 0
            ' Smaller pockets get a longer reach: up to 4 hexes gives 4, up to 14 gives 3, up to
            ' 25 gives 2, and larger pockets get 0. Example: a 10-hex pocket uses 3.
            If size <= 4 Then
                d = 4
            ElseIf size <= 14 Then
                d = 3
            ElseIf size <= 25 Then
                d = 2
            End If
            retreats = d
            'loops thru all coordinates
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight

                    'if coordinate is apart of the current encirclement, and also within retreat range plus extra unit, then:
                    If encircleId.Value(x, y) = c And retreatOwner.Value(x, y) <= retreats And troops.Value(x, y) > 0 Then
                        bestx = -1
                        bestRetreat = 999999

                        'loops thru all coordinates within retreat distance
                        For x2 = x - (retreats + 1) To x + (retreats + 1)
                            For y2 = y - (retreats + 1) To y + (retreats + 1)

                                If x2 >= 0 And y2 >= 0 And x2 <= ai.map.MapWidth And y2 <= ai.map.MapHeight Then
                                    If friendlySupply.Value(x2, y2) < 999 And owner.Value(x2, y2) = REGIME_SELF Then

                                        'found spot to retreat to
                                        distToEnd = 0
                                        i = ai.game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, retreats)

                                        If i <= retreats Then
                                            'check to see if unit is already on frontline on spot to retreat to (if retreat is valid):
                                            If frontline.Value(x2, y2) = frontline.Value(x, y) Then
                                                'it was:
                                                If friendlySupply.Value(x2, y2) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                    distToEnd = retreats * 10
                                                Else
                                                    distToEnd = retreats * 20
                                                End If
                                            Else
                                                'it was not, unit is ordered to retreat to hex not presently defended by chosen front
                                                'will go into "reserve" area
                                                If friendlySupply.Value(x2, y2) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                    distToEnd = retreats * 100
                                                Else
                                                    distToEnd = retreats * 200
                                                End If
                                            End If
                                            ' The cost is retreats times 10 for a same-front
                                            ' target below the 25% supply range and 20 if it is
                                            ' less supplied; a hex of another front costs 100 or
                                            ' 200 instead. Example with retreats = 3: 30, 60, 300
                                            ' or 600. The strict comparison keeps the first hex
                                            ' found on ties.
                                            If distToEnd < bestRetreat Then
                                                bestRetreat = distToEnd
                                                bestx = x2
                                                besty = y2
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next
                        'consider bestLoc 
                        If bestx > -1 And bestRetreat < 999999 Then
                            ' All troops of the pocket hex move. The target has supply below 999
                            ' and is never a pocket seed, so those troops are not picked up again
                            ' while the other pocket hexes are processed.
                            troops.Value(bestx, besty) = troops.Value(bestx, besty) + troops.Value(x, y)
                            troops.Value(x, y) = 0
                        End If
                    End If
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' For each front, sets every supplied friendly hex of that front that sits at value 3 in the
    ''' matrix expanded from enemy hexes to the rounded-up average of those hexes' troops. Example:
    ''' 10, 20 and 31 give 61 / 3 = 20.33, so each becomes 21 and the total rises to 63.
    ''' </summary>
    Public Sub EqualizeFrontFriendly()
        Dim tOwner As AIMatrix
        Dim sl As SimpleList
        Dim a, x, y, value1 As Integer
        Dim temp() As Integer

        tOwner = owner.Clone
        tOwner.SetAllValuesNotValueXTo(0, REGIME_ENEMY)
        tOwner.ExpandAndAddValueForAnyRegime(9999, False)

        sl = New SimpleList


        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If friendlySupply.Value(x, y) < 999 And owner.Value(x, y) = REGIME_SELF Then
                    If frontline.Value(x, y) > 0 Then
                        If tOwner.Value(x, y) = 3 Then
                            ' FindNr returns -1 for an unknown front. In that case an entry is
                            ' added and looked up again to get its index.
                            value1 = sl.FindNr(frontline.Value(x, y), -1, -1, -1, -1, -1)
                            If value1 = -1 Then
                                sl.Add(frontline.Value(x, y), 0, 0, 0, 0, 0, 0, True, False)
                                value1 = sl.FindNr(frontline.Value(x, y), -1, -1, -1, -1, -1)
                            End If
                            ' temp refers to the list's own array, so raising temp(value1) changes
                            ' sl.Weight and sl.Data1 directly. Weight counts the hexes and Data1
                            ' sums their troops.
                            temp = sl.Weight
                            temp(value1) = temp(value1) + 1
                            temp = sl.Data1
                            temp(value1) = temp(value1) + troops.Value(x, y)
                        End If
                    End If
                End If
            Next
        Next

        For a = 0 To sl.Counter
            ' Data2 receives the per-front average, rounded up.
            If sl.Weight(a) > 0 Then sl.Data2(a) = CInt(Math.Ceiling(sl.Data1(a) / sl.Weight(a)))
        Next


        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If friendlySupply.Value(x, y) < 999 And owner.Value(x, y) = REGIME_SELF Then
                    If frontline.Value(x, y) > 0 Then
                        If tOwner.Value(x, y) = 3 Then
                            value1 = sl.FindNr(frontline.Value(x, y), -1, -1, -1, -1, -1)
                            ' A front with no counted hex keeps its troops as they are.
                            If value1 > -1 AndAlso sl.Weight(value1) > 0 Then
                                troops.Value(x, y) = sl.Data2(value1)
                            End If
                        End If
                    End If
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' This is the enemy counterpart of EqualizeFrontFriendly. Enemy hexes take the front IDs of
    ''' friendly fronts expanded four steps into them. Supplied enemy hexes at value 2 in the matrix
    ''' expanded from friendly hexes are then set to the rounded-up average troops of their group.
    ''' </summary>
    Public Sub EqualizeFrontEnemy()
        Dim tOwner, tFrontline As AIMatrix
        Dim sl As SimpleList
        Dim value101, x, y, value1 As Integer
        Dim temp() As Integer

        tOwner = owner.Clone
        tOwner.SetAllValuesNotValueXTo(0, REGIME_SELF)
        tOwner.ExpandAndAddValueForAnyRegime(9999, False)

        tFrontline = frontline.Clone
        tFrontline.ExpandValueForAnyRegime(4, -1)

        sl = New SimpleList


        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                ' Clears negative troops left by loss spreading on every hex before summing, so
                ' they do not pull the averages down. This applies to all hexes, not only those
                ' averaged.
                If troops.Value(x, y) < 0 Then troops.Value(x, y) = 0
                If enemySupply.Value(x, y) < 999 And owner.Value(x, y) = REGIME_ENEMY Then
                    If tFrontline.Value(x, y) > 0 Then
                        If tOwner.Value(x, y) = 2 Then
                            value1 = sl.FindNr(tFrontline.Value(x, y), -1, -1, -1, -1, -1)
                            If value1 = -1 Then
                                sl.Add(tFrontline.Value(x, y), 0, 0, 0, 0, 0, 0, True, False)
                                value1 = sl.FindNr(tFrontline.Value(x, y), -1, -1, -1, -1, -1)
                            End If
                            temp = sl.Weight
                            temp(value1) = temp(value1) + 1
                            temp = sl.Data1
                            temp(value1) = temp(value1) + troops.Value(x, y)
                        Else
                            'not considered to be within frontline now since no enemy units there
                        End If
                    End If
                End If
            Next
        Next

        For value101 = 0 To sl.Counter
            If sl.Weight(value101) > 0 Then sl.Data2(value101) = CInt(Math.Ceiling(sl.Data1(value101) / sl.Weight(value101)))
        Next


        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If enemySupply.Value(x, y) < 999 And owner.Value(x, y) = REGIME_ENEMY Then
                    If tFrontline.Value(x, y) > 0 Then
                        If tOwner.Value(x, y) = 2 Then
                            value1 = sl.FindNr(tFrontline.Value(x, y), -1, -1, -1, -1, -1)
                            If value1 > -1 AndAlso sl.Weight(value1) > 0 Then
                                troops.Value(x, y) = sl.Data2(value1)
                            End If
                        Else
                            'not considered to be within frontline now since no enemy units there
                        End If
                    End If
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Runs the enemy phase according to VAR_ENEMYMOVE_PROGNOSIS_MODE. Modes 0 and 1 spread, attack
    ''' at 0.3, spread, attack with a strength that falls as run grows, spread again, and then move
    ''' rear troops toward the front. Mode 0 adds an extra spread only in the first two runs. Other
    ''' modes do nothing here.
    ''' </summary>
    Public Sub CellularAutomatonEnemyForces()
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE <= 1 Then
            CellularAutomatonEnemySpreadOut(1)
            CellularAutomatonEnemyAttack(0.3)
            CellularAutomatonEnemySpreadOut(2)
            ' Loss scaling for the second attack is 0.6, 0.55, 0.5 and 0.45 in runs 1 to 4, then 2
            ' / run, for example 0.4 in run 5 and 0.25 in run 8.
            If run = 1 Then
                CellularAutomatonEnemyAttack(0.6)
            ElseIf run = 2 Then
                CellularAutomatonEnemyAttack(0.55)
            ElseIf run = 3 Then
                CellularAutomatonEnemyAttack(0.5)
            ElseIf run = 4 Then
                CellularAutomatonEnemyAttack(0.45)
            Else
                CellularAutomatonEnemyAttack(2 / run)
            End If
            If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 0 Then
                If run <= 2 Then CellularAutomatonEnemySpreadOut(2)
            Else
                CellularAutomatonEnemySpreadOut(1)
            End If

            CellularAutomatonEnemySpreadOut(2)
        End If
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 0 Then
            CellularAutomatonMoveEnemyTowardsFront(8, 3)
        End If
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 1 Then
            CellularAutomatonMoveEnemyTowardsFront(8, 3)
        End If
    End Sub
    ''' <summary>
    ''' Runs iterations rounds. run keeps counting across calls, while the iteration number passed
    ''' to CellularAutomatonFriendlyForces restarts at 1 on each call. Each round runs friendly
    ''' forces, the initial statistics in the first run only, enemy supply, enemy forces, friendly
    ''' supply, the adjustments and then the statistics.
    ''' </summary>
    Public Sub CellularAutomatonStartXIterations(ByVal iterations As Integer)
        Dim a As Integer
        For a = 1 To iterations
            run = run + 1
            ' From the second run, front IDs spread two steps over neighbouring hexes and are then
            ' cleared on enemy-owned hexes, so fronts follow captures without marking enemy
            ' ground.
            If run > 1 Then
                frontline.ExpandUniquesValuesForSameRegime(2, -1, -1)
                frontline.RemoveValuesByMask(owner, REGIME_ENEMY, -1)
            End If

            '1. spread out enemy troops (2 steps) (*dont remove supply)
            '2. attack  (*dont remove supply)
            '3. spread out enemy troops  (*dont remove supply)
            CellularAutomatonFriendlyForces(frontList, a)
            ' The baseline power per front is taken after the first friendly phase, so it already
            ' includes that phase's moves and losses; later statistics compare against it.
            If run = 1 Then CellularAutomatonSetStatsInitial()


            CellularAutomatonEnemyNextTurn()
            CellularAutomatonEnemyForces()


            CellularAutomatonFriendlyNextTurn()
            CellularImprovementsDc4()
            CellularAutomatonSetStats()
        Next

    End Sub
    ''' <summary>
    ''' Updates each frontline front's statistics after a round: the share of its power out of
    ''' supply, the share of its original area still held, and the power left relative to the
    ''' baseline, adjusted by the AI's retreat matrix.
    ''' </summary>
    Public Sub CellularAutomatonSetStats()
        Dim front As AIFront
        Dim x, y, a As Integer
        Dim canStopRetreat, counterOutOfSupply As Integer
        Dim VPtotal, VPowned, unitPowerInFront As Integer
        Dim counter2, unitPowerModifier As Integer
        Dim counteredRetreats, counterRetreatDistance As Integer
        Dim flag As Integer
        Dim value As Integer
        Dim value2 As Integer
        Dim value3 As Integer

        value2 = 0
        value = 0
        ' Friendly hexes that belong to a front in the AI's matrix but have lost their ID in this
        ' world get it back before counting.
        For x = 0 To owner.Width
            For y = 0 To owner.Height
                If owner.Value(x, y) = REGIME_SELF Then
                    If ai.frontMatrix.Value(x, y) > 0 And frontline.Value(x, y) < 1 Then
                        frontline.Value(x, y) = ai.frontMatrix.Value(x, y)
                    End If
                End If
            Next
        Next

        For a = 0 To frontList.Counter
            front = frontList.Front(a)
            If a = 11 Then value = value
            VPtotal = 0
            VPowned = 0

            counteredRetreats = 0
            counterRetreatDistance = 0
            unitPowerInFront = 0
            counterOutOfSupply = 0
            canStopRetreat = 0
            counter2 = 0
            If front.FrontType = FRONTTYPE_FRONTLINE Then

                For x = 0 To ai.map.MapWidth
                    For y = 0 To ai.map.MapHeight
                        If frontline.Value(x, y) = front.FrontID And owner.Value(x, y) = REGIME_SELF Then
                            unitPowerInFront = unitPowerInFront + troops.Value(x, y)
                            ' Out-of-supply weighting, with illustrative ranges of 20 for maximum,
                            ' 12 for 25% and 8 for 50%: the thresholds are 16 and 10, so a hex at
                            ' 17 with 30 troops adds 30 and one at 12 adds 10. Only hexes whose
                            ' real game owner is the regime whose turn it is are counted.
                            If friendlySupply.Value(x, y) > CInt((ai.VAR_SUPPLY_MAXIMUM_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2) Then
                                If ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then counterOutOfSupply = counterOutOfSupply + troops.Value(x, y)
                            ElseIf friendlySupply.Value(x, y) > CInt((ai.VAR_SUPPLY_50PERCENT_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2) Then
                                If ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then counterOutOfSupply = counterOutOfSupply + CInt(troops.Value(x, y) / 3)
                            End If
                        End If

                        ' Counts original front hexes that hold troops or lie on the AI's
                        ' frontline. A retreat value of 1..25 counts as a retreat that can be
                        ' stopped, and any other value up to 50, including 0 and below, counts as
                        ' countered.
                        If ai.frontMatrix.Value(x, y) = front.FrontID And (troops.Value(x, y) > 0 Or ai.frontlinesMatrix.Value(x, y) = 1) Then
                            If ai.VAR_MATRIX_RETREAT.Value(x, y) <= 25 And ai.VAR_MATRIX_RETREAT.Value(x, y) > 0 Then
                                'stops retreat if no or 1 hex retreat is necessary
                                canStopRetreat = canStopRetreat + 1
                            ElseIf ai.VAR_MATRIX_RETREAT.Value(x, y) <= 50 Then
                                'stops retreat if 2 hex retreat is necessary
                                counteredRetreats = counteredRetreats + 1
                            End If
                        End If

                        ' These are the hexes the AI's retreat matrix wants left; the method
                        ' counts them and sums their retreat values for the average below.
                        If ai.frontMatrix.Value(x, y) = front.FrontID And ai.VAR_MATRIX_RETREAT.Value(x, y) > 0 Then
                            'hexes to retreat from
                            counter2 = counter2 + 1
                            counterRetreatDistance = counterRetreatDistance + ai.VAR_MATRIX_RETREAT.Value(x, y)
                        End If

                        ' Area measures: VPtotal adds 1 plus VP for each original front hex still
                        ' owned in the game, and VPowned adds the same for this front's hexes the
                        ' automaton still holds.
                        If ai.frontMatrix.Value(x, y) = front.FrontID And ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then
                            'area size calc
                            VPtotal = VPtotal + 1
                            VPtotal = VPtotal + ai.game.Data.MapObj(0).HexObj(x, y).VP
                        End If
                        If frontline.Value(x, y) = front.FrontID And owner.Value(x, y) = REGIME_SELF And ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then
                            'area size calc
                            VPowned = VPowned + 1
                            VPowned = VPowned + ai.game.Data.MapObj(0).HexObj(x, y).VP
                        End If

                    Next
                Next

            End If
            If front.FrontID = 13 Then value3 = value3
            ' Percentage of the front's power that is out of supply. Example: 30 of 120 gives 25.
            If counterOutOfSupply > 0 Then
                unitPowerModifier = CInt(counterOutOfSupply * 100 / unitPowerInFront)
            Else
                unitPowerModifier = 0
            End If

            If ai.game.Data.Turn = 4 And front.FrontID = 2 Then
                unitPowerModifier = unitPowerModifier
            End If
            ' The statistics change only while the front still has more than a tenth of its
            ' baseline power; at a tenth or less they stay as they were.
            If unitPowerInFront > front.tempOrigAutomatonPower * 0.1 Then
                ' With average 20, count 1 and new 50, the result is (20*1+50)/2 = 35.
                front.StatAvgPercentageOutOfSupply = CInt((front.StatAvgPercentageOutOfSupply * front.StatIterationCount + unitPowerModifier) / (front.StatIterationCount + 1))
                front.StatLastPercentageOutOfSupply = unitPowerModifier
                front.StatIterationCount += 1
            End If

            ' Rounded up: 7 of 9 gives 77.8, stored as 78.
            If VPtotal > 0 Then front.statsHexLeftPercentage = CInt(Math.Ceiling(100 * VPowned / VPtotal))

            ' First-run power percentage, capped at 100. The +1 on both sides avoids division by
            ' zero, so a front with 0 power and a baseline of 0 reads 100.
            If run = 1 Then
                front.statLastPowerPercentageRun1 = CInt((unitPowerInFront + 1) * 100 / (front.tempOrigAutomatonPower + 1))
                If front.statLastPowerPercentageRun1 > 100 Then front.statLastPowerPercentageRun1 = 100
            End If

            ' Blends the average retreat distance with the front's retreatAverageScore and shrinks
            ' it where hexes can stop the retreat. Example: a retreat sum of 240 over 4 hexes
            ' gives 60, blending with 100 gives 80, four stoppable hexes divide by 2 to give 40,
            ' and 19 countered hexes divide by the fourth root of 16 to give 20.
            If counter2 > 0 Then
                counterRetreatDistance = CInt(counterRetreatDistance / counter2)
                counterRetreatDistance = CInt((counterRetreatDistance + front.retreatAverageScore) / 2)
                If canStopRetreat > 0 Then
                    counterRetreatDistance = CInt(counterRetreatDistance / Math.Sqrt(canStopRetreat))
                End If
                If counteredRetreats > 3 Then
                    counterRetreatDistance = CInt(counterRetreatDistance / Math.Sqrt(Math.Sqrt(counteredRetreats - 3)))
                End If

                ' In run 1 the adjustment needs a distance of at least 100, and in later runs a
                ' distance of 1..99, so the divisor is never 0. Example in run 2 with distance 20,
                ' power 100 and baseline 160: 100 + 20 = 120, and 120 times 100 / 20 gives 600.
                ' The cap below then limits the result to 100 percent.
                If (counterRetreatDistance >= 100 And run = 1) Or (counterRetreatDistance > 0 And counterRetreatDistance < 100 And run > 1) Then
                    unitPowerInFront = unitPowerInFront + CInt(front.tempOrigAutomatonPower / 8)
                    unitPowerInFront = CInt(unitPowerInFront * (100 / counterRetreatDistance))
                End If
            End If

            front.StatLastPowerPercentageFullRun = CInt((unitPowerInFront + 1) * 100 / (front.tempOrigAutomatonPower + 1))
            If front.StatLastPowerPercentageFullRun > 100 Then front.StatLastPowerPercentageFullRun = 100
        Next
    End Sub
    ''' <summary>
    ''' Stores each front's baseline power, the sum of troops on friendly hexes carrying its ID in
    ''' frontline. Fronts that are not of frontline type get 0.
    ''' </summary>
    Public Sub CellularAutomatonSetStatsInitial()
        Dim front As AIFront
        Dim x, y, a As Integer
        Dim unitPowerInFront As Integer
        Dim counterOutOfSupply, unitPowerModifier As Integer
        Dim flag As Integer
        Dim value As Integer

        For a = 0 To frontList.Counter
            front = frontList.Front(a)
            value = 0
            unitPowerModifier = 0
            unitPowerInFront = 0
            counterOutOfSupply = 0
            If front.FrontType = FRONTTYPE_FRONTLINE Then

                For x = 0 To ai.map.MapWidth
                    For y = 0 To ai.map.MapHeight
                        If frontline.Value(x, y) = front.FrontID And owner.Value(x, y) = REGIME_SELF Then
                            unitPowerInFront = unitPowerInFront + troops.Value(x, y)
                            If friendlySupply.Value(x, y) > CInt((ai.VAR_SUPPLY_MAXIMUM_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2) Then
                                If ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then counterOutOfSupply = counterOutOfSupply + troops.Value(x, y)
                            ElseIf friendlySupply.Value(x, y) > CInt((ai.VAR_SUPPLY_50PERCENT_RANGE + ai.VAR_SUPPLY_25PERCENT_RANGE) / 2) Then
                                If ai.game.Data.MapObj(0).HexObj(x, y).Regime = ai.game.Data.Turn Then counterOutOfSupply = counterOutOfSupply + CInt(troops.Value(x, y) / 3)
                            End If

                        End If
                    Next
                Next

            End If

            front.tempOrigAutomatonPower = unitPowerInFront
        Next
    End Sub
    ''' <summary>
    ''' Runs the friendly phase of a round. Rear troops first move toward the enemy. When the
    ''' current regime's ProdBonus is at least 100, each front then spreads, attacks and spreads
    ''' again according to its stance; otherwise a simpler pass spreads, attacks and spreads once
    ''' more.
    ''' </summary>
    Public Sub CellularAutomatonFriendlyForces(ByVal frontList As AIFrontList, ByVal iteration As Integer)

        '1. spread out mathimatically and allocate number of troops wanted for the front
        If iteration = 1 Then
            CellularAutomatonMoveTowardsFront(10, 3)
        Else
            CellularAutomatonMoveTowardsFront(10, 3)
        End If

        Dim front As AIFront
        Dim a As Integer
        If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus >= 100 Then
            For a = 0 To frontList.Counter
                front = frontList.Front(a)
                CellularAutomatonSpreadOut(front, 2)
            Next

            For a = 0 To frontList.Counter
                front = frontList.Front(a)
                Dim b As Integer
                If a = 11 Then
                    front.FrontID = front.FrontID
                End If
                ' Spread range b is 4 for hold, 5 for attack with OrigAverageStrength of at least
                ' 3.5, 4 for other attacks, and 3 for any other stance.
                If front.FrontType = FRONTTYPE_FRONTLINE Then
                    b = 4
                    If front.Stance = FRONTSTANCE_HOLD Then
                        b = 4
                    ElseIf front.Stance = FRONTSTANCE_ATTACK And front.OrigAverageStrength >= 3.5 Then
                        b = 5
                    ElseIf front.Stance = FRONTSTANCE_ATTACK Then
                        b = 4
                    Else
                        b = 3
                    End If
                    If front.Stance = FRONTSTANCE_ATTACK Then


                        ' Fronts with an ID of 1000000 or more do not attack in run 1. Attack
                        ' steps are Max(1, CInt(b / 2)); CInt rounds halves to even, so b = 5
                        ' gives 2, and b = 4 also gives 2.
                        If front.FrontID < 1000000 Or run > 1 Then
                            CellularAutomatonAttack(front, Math.Max(1, CInt(b / 2)))
                        End If

                        ' The spread after attacking reaches b + 3 in the first iteration of a
                        ' call and b + 2 afterwards.
                        If iteration = 1 Then
                            CellularAutomatonSpreadOut(front, b + 3)
                        Else
                            CellularAutomatonSpreadOut(front, b + 2)
                        End If

                    ElseIf front.Stance = FRONTSTANCE_HOLD Or iteration > 1 Then
                        ' Hold fronts, and from the second iteration every front that is not
                        ' attacking, make one attack step. A retreating front therefore falls back
                        ' only in the first iteration of a call.
                        If front.FrontID < 1000000 Or run > 1 Then
                            If b >= 2 Then CellularAutomatonAttack(front, 1)
                        End If
                        If iteration = 1 Then
                            CellularAutomatonSpreadOut(front, b + 3)
                        Else
                            CellularAutomatonSpreadOut(front, b + 2)
                        End If
                        front = front
                    ElseIf front.Stance = FRONTSTANCE_RETREAT Or front.Stance = 4 Then
                        ' A retreat stance, or stance 4, falls back up to four hexes along the
                        ' supply route.
                        CellularAutomatonFallBack(front, 4)
                    End If

                ElseIf front.FrontType = FRONTTYPE_RESERVE Then

                End If
            Next

        Else
            ' front has not been assigned in this branch, so it is Nothing, and this range-2
            ' spread covers every friendly hex.
            CellularAutomatonSpreadOut(front, 2)

            For a = 0 To frontList.Counter
                front = frontList.Front(a)
                If front.FrontType = FRONTTYPE_FRONTLINE Then
                    Dim b As Integer


                    b = 4

                    If front.Stance = FRONTSTANCE_ATTACK Then


                        If front.FrontID < 1000000 Or run > 1 Then
                            CellularAutomatonAttack(front, Math.Max(1, CInt(b / 2)))
                        End If

                    ElseIf front.Stance = FRONTSTANCE_HOLD Or iteration > 1 Then
                        If front.FrontID < 1000000 Or run > 1 Then
                            If b >= 2 Then CellularAutomatonAttack(front, 1)
                        End If
                        front = front
                    End If
                ElseIf front.FrontType = FRONTTYPE_RESERVE Then

                End If
            Next
            ' After the loop, front holds the last entry of frontList when the list has entries,
            ' so this range-5 spread works on that front's hexes.
            CellularAutomatonSpreadOut(front, 5)
        End If

    End Sub
    ''' <summary>
    ''' Runs friendly attacks for one front, repeated for up to MAX_STEPS passes while any attack
    ''' happened. A supplied hex with troops picks the adjacent hostile enemy hex with the most
    ''' friendly power around it. It fights if the power ratio reaches the stance and terrain
    ''' minimum, and captures the hex at a ratio of 3 for attack, 6 for hold or 10 otherwise.
    ''' </summary>
    Public Sub CellularAutomatonAttack(ByVal front As AIFront, ByVal MAX_STEPS As Integer)
        Dim modPower, bestModPower, defPower As Single
        Dim x, y, riv, totLoss As Integer
        Dim bestx, besty, bestRiv, bestTotPower As Integer
        Dim attackCount, attackCounter As Integer
        Dim defLoss As Integer
        Dim att As Coordinate
        Dim hasAttacked, bestTotRealPower As Integer
        Dim tBlocked As AIMatrix
        'we allow counter attacks

        attackCount = 0
        Dim a As Integer
        Dim x2, y2 As Integer
        Dim minAtt As Single
        Dim sum As Integer
        Dim b As Integer

        Do
            hasAttacked = 0
            ' Blocked marks are cleared at the start of each pass, so a hex fought over in one
            ' pass can be attacked again in the next.
            tBlocked = New AIMatrix(ai)
            For x2 = 0 To ai.map.MapWidth
                For y2 = 0 To ai.map.MapHeight
                    ' From run 2 the front test is bypassed, so every supplied hex with troops
                    ' attacks on behalf of this front. Power is still summed only from hexes of
                    ' this front.
                    If (frontline.Value(x2, y2) = front.FrontID Or run > 1) And friendlySupply.Value(x2, y2) <= ai.VAR_SUPPLY_25PERCENT_RANGE And troops.Value(x2, y2) > 0 And tBlocked.Value(x2, y2) = 0 Then
                        bestx = -1
                        besty = -1
                        bestRiv = -1
                        bestTotPower = -1
                        bestTotRealPower = 0

                        For a = 0 To 5
                            att = ai.TempHexNeighbour(x2, y2, a)

                            If att.onmap = True And owner.Value(att.x, att.y) = REGIME_ENEMY Then
                                ' Only hexes whose real owner has relation 0 with the current
                                ' regime, and whose terrain has no AIBlock, are targets.
                                If ai.game.Data.RegimeObj(ai.game.Data.Turn).RegimeRel(ai.map.HexObj(att.x, att.y).Regime) = 0 Then
                                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(att.x, att.y).LandscapeType).AIBlock < 1 Then
                                        sum = CellularAutomatonGetTotalPowerOn(att.x, att.y, front, tBlocked, False)
                                        ' bestTotPower starts at -1, so a neighbour with a summed
                                        ' power of 0 can still be chosen; on ties the earlier
                                        ' direction wins.
                                        If sum > bestTotPower Then

                                            bestx = att.x
                                            besty = att.y
                                            bestTotPower = sum
                                            bestTotRealPower = CellularAutomatonGetTotalPowerOn(att.x, att.y, front, tBlocked, True)
                                            bestRiv = CellularAutomatonGetBestRiver(att.x, att.y, tBlocked)
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        If bestx > -1 Then
                            If troops.Value(bestx, besty) <= 0 Then x2 = x2

                            minAtt = CellularAutomatonGetMinimumAttackAdvantage(front.Stance, ai.map.HexObj(bestx, besty).LandscapeType, bestRiv)

                            ' Ratio of the summed attacker power to the defender's supply-adjusted
                            ' power. Example: 90 against 20 gives 4.5, which is above the attack
                            ' minimum of 2 on open ground and above the capture threshold of 3.
                            modPower = bestTotPower / ModifyPower(troops.Value(bestx, besty), enemySupply.Value(bestx, besty), True, Nothing, False)

                            If modPower >= minAtt Then
                                ' Attacker losses use the real summed power without the offensive
                                ' modifier, while the ratio above uses the modified sum.
                                totLoss = CellularAutomatonGetLossForAttacker _
                                (front.Stance, bestTotPower, ModifyPower(troops.Value(bestx, besty), enemySupply.Value(bestx, besty), True, Nothing, False), _
                                ai.map.HexObj(bestx, besty).LandscapeType, bestRiv, bestTotRealPower)
                                ' At more than 100 to 1 the attackers take no losses.
                                If modPower > 100 Then totLoss = 0

                                defLoss = CellularAutomatonGetLossForDefender _
                                    (front.Stance, bestTotPower, ModifyPower(troops.Value(bestx, besty), enemySupply.Value(bestx, besty), True, Nothing, False))


                                ' Attacker losses are split across the unblocked friendly
                                ' neighbours of the target. Defender losses come off the target
                                ' and are floored at 0.
                                If totLoss > 0 Then CellularAutomatonModifyTroopsOn(bestx, besty, front, totLoss, tBlocked)
                                troops.Value(bestx, besty) = troops.Value(bestx, besty) - defLoss


                                If troops.Value(bestx, besty) < 0 Then troops.Value(bestx, besty) = 0

                                defPower = 10
                                If front.Stance = FRONTSTANCE_ATTACK Then defPower = 3 'we take control
                                ' The target is blocked for the rest of the pass whether or not it
                                ' is taken.
                                tBlocked.Value(bestx, besty) = 1
                                If front.Stance = FRONTSTANCE_HOLD Then defPower = 6 'we take control

                                If modPower >= defPower Then
                                    ' Capture order matters. Enemy troops retreat first, then
                                    ' owner flips to REGIME_SELF so that CellularAutomatonMoveIn
                                    ' counts enemy neighbours without the captured hex. The hex
                                    ' then joins this front and inherits the attacking hex's
                                    ' supply value.
                                    CellularAutomatonRetreatEnemyTroops(bestx, besty, front)
                                    owner.Value(bestx, besty) = REGIME_SELF
                                    CellularAutomatonMoveIn(bestx, besty, front, tBlocked)
                                    tBlocked.Value(bestx, besty) = 1

                                    frontline.Value(bestx, besty) = front.FrontID
                                    friendlySupply.Value(bestx, besty) = friendlySupply.Value(x2, y2)
                                End If
                                hasAttacked = 1
                            End If
                        End If
                    End If
                Next
            Next
            attackCounter = attackCounter + 1
        Loop While hasAttacked > 0 And attackCounter < MAX_STEPS

    End Sub
    ''' <summary>
    ''' Runs enemy attacks in up to three passes, or two in prognosis mode 1, continuing only while
    ''' a pass captured a hex; mode 2 skips attacking. attackForceModifier scales both sides'
    ''' losses. Unlike the friendly attack, blocked marks persist across all passes.
    ''' </summary>
    Public Sub CellularAutomatonEnemyAttack(ByVal attackForceModifier As Single)
        Dim modPower, defPower As Single
        Dim x, y, riv, totLoss As Integer
        Dim bestx, besty, bestRiv, bestTotPower As Integer
        Dim attackCount, attackCounter As Integer
        Dim defLoss As Integer
        Dim att As Coordinate
        Dim hasAttacked, bestFriendlySupply, defTerrain As Integer
        Dim tBlocked As AIMatrix
        Dim attackMaxSteps, defendMaxSteps As Integer
        Dim canBeAttacked, moveTowardsFriendlyBottleneck, moveTowardsFriendlyBottleneckY As Integer
        Dim bottleneckScore As Integer

        attackMaxSteps = 3
        defendMaxSteps = 2

        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 1 Then
            defendMaxSteps = 1
            attackMaxSteps = 2
        End If
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 2 Then Exit Sub
        attackCount = 0
        Dim a As Integer
        Dim x2, y2 As Integer
        Dim minAtt As Single
        Dim sum As Integer
        Dim b As Integer

        tBlocked = New AIMatrix(ai)

        Dim enemyHasAttacked As Integer
        Do
            hasAttacked = 0
            For x2 = 0 To ai.map.MapWidth
                For y2 = 0 To ai.map.MapHeight
                    If x2 = 10 And y2 = 17 Then
                        x2 = x2
                    End If
                    ' Attackers are enemy-owned hexes with more than 10 troops whose real owner is
                    ' either at relation 0 with the current regime or is the current regime
                    ' itself. Supply does not restrict which enemy hexes may attack.
                    If owner.Value(x2, y2) = REGIME_ENEMY AndAlso (ai.game.Data.RegimeObj(ai.game.Data.Turn).RegimeRel(ai.map.HexObj(x2, y2).Regime) = 0 Or ai.map.HexObj(x2, y2).Regime = ai.game.Data.Turn) AndAlso (enemySupply.Value(x2, y2) < 999 Or True) AndAlso troops.Value(x2, y2) > 10 And tBlocked.Value(x2, y2) = 0 Then

                        bestTotPower = 0
                        moveTowardsFriendlyBottleneck = -1
                        moveTowardsFriendlyBottleneckY = -1

                        ' The first scan finds the crossable friendly neighbour with the highest
                        ' bottleneck value plus twice its VP, and that hex's later score is
                        ' doubled. A score of 0 never marks a hex.
                        For a = 0 To 5
                            att = ai.TempHexNeighbour(x2, y2, a)

                            If att.onmap = True And owner.Value(att.x, att.y) = REGIME_SELF Then
                                If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(att.x, att.y).LandscapeType).AIBlock < 1 Then
                                    Dim cant As Boolean

                                    cant = True
                                    ' An unbridged river blocks the crossing while run * 50 does
                                    ' not exceed the river's MovePenalty(2); the second scan uses
                                    ' the same rule. Example with a penalty of 80: blocked in run
                                    ' 1 (50), allowed from run 2 (100).
                                    riv = ai.game.Data.MapObj(0).HexObj(x2, y2).RiverType(a)
                                    If riv > -1 Then
                                        If Not ai.game.Data.MapObj(0).HexObj(x2, y2).Bridge(a) = True Then

                                            defTerrain = ai.game.Data.RiverTypeObj(riv).MovePenalty(2)

                                            If run * 50 > defTerrain Then
                                                defTerrain = defTerrain
                                            Else
                                                cant = False
                                            End If

                                        End If
                                    End If
                                    If cant Then
                                        bottleneckScore = friendlyBottleneck.Value(att.x, att.y)
                                        bottleneckScore += vp.Value(att.x, att.y) * 2

                                        If bottleneckScore > bestTotPower Then
                                            moveTowardsFriendlyBottleneck = att.x
                                            moveTowardsFriendlyBottleneckY = att.y
                                            bestTotPower = bottleneckScore
                                        End If

                                    End If

                                End If
                            End If
                        Next

                        bestx = -1
                        besty = -1
                        bestTotPower = -9999
                        bestRiv = -1
                        ' The second scan scores each unblocked, crossable friendly neighbour by
                        ' the enemy power around it and picks the highest.
                        For a = 0 To 5
                            att = ai.TempHexNeighbour(x2, y2, a)

                            If att.x = 31 And att.y = 30 Then
                                bestx = bestx
                            End If

                            If att.onmap = True And tBlocked.Value(att.x, att.y) < 1 And owner.Value(att.x, att.y) = REGIME_SELF Then


                                If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(att.x, att.y).LandscapeType).AIBlock < 1 Then
                                    Dim cant As Boolean

                                    cant = True
                                    riv = ai.game.Data.MapObj(0).HexObj(x2, y2).RiverType(a)
                                    If riv > -1 Then
                                        If Not ai.game.Data.MapObj(0).HexObj(x2, y2).Bridge(a) = True Then

                                            defTerrain = ai.game.Data.RiverTypeObj(riv).MovePenalty(2)

                                            If run * 50 > defTerrain Then
                                            Else
                                                cant = False
                                            End If

                                        End If
                                    End If
                                    If cant Then

                                        sum = CellularAutomatonGetTotalEnemyPowerOn(att.x, att.y, tBlocked)
                                        ' An empty target scores 25 times the adjacent enemy
                                        ' power. Otherwise the score is half the power plus half
                                        ' times the power-to-troops ratio clamped to 0.2..5: power
                                        ' 60 against 30 troops gives 30 + 30 * 2 = 90.
                                        If troops.Value(att.x, att.y) < 1 Then
                                            sum *= 25
                                            If att.x > 50 And att.y < 7 Then
                                                att.x = att.x
                                            End If
                                        Else
                                            sum = CInt(sum / 2 + sum / 2 * Math.Max(0.2, Math.Min(5, sum / troops.Value(att.x, att.y))))

                                        End If
                                        ' Adds the attacker's troops times the square root of the
                                        ' target's bottleneck value over 50: 100 troops and a
                                        ' bottleneck of 400 add 100 * 20 / 50 = 40.
                                        sum += CInt(troops.Value(x2, y2) * 1 * (Math.Sqrt(friendlyBottleneck.Value(att.x, att.y)) / 50))

                                        If moveTowardsFriendlyBottleneck = att.x And moveTowardsFriendlyBottleneckY = att.y Then
                                            sum *= 2
                                        End If
                                        sum += vp.Value(x2, y2) * Math.Max(3, vp.Value(x2, y2))

                                        If sum > bestTotPower Then

                                            bestx = att.x
                                            besty = att.y
                                            bestTotPower = sum
                                            bestFriendlySupply = CellularAutomatonGetTotalEnemyPowerOn(att.x, att.y, tBlocked)
                                            bestRiv = CellularAutomatonGetBestRiver(att.x, att.y, tBlocked)
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        If bestx > -1 Then
                            ' bestTotPower is recomputed as the plain adjacent enemy power for the
                            ' loss formulas. bestFriendlySupply holds the same measure, taken when
                            ' the target was chosen.
                            bestTotPower = CellularAutomatonGetTotalEnemyPowerOn(bestx, besty, tBlocked)


                            minAtt = CellularAutomatonGetMinimumAttackAdvantage(FRONTSTANCE_ATTACK, ai.map.HexObj(bestx, besty).LandscapeType, bestRiv)

                            ' The attack needs more than 10 power and more than the defender's
                            ' adjusted power times the minimum advantage for attack stance.
                            ' Example on open ground: 100 against 30 passes, since 100 > 60.
                            If bestFriendlySupply > 10 And bestFriendlySupply > ModifyPower(troops.Value(bestx, besty), friendlySupply.Value(bestx, besty), True, Nothing, True) * minAtt Then
                                totLoss = CellularAutomatonGetLossForAttacker _
                                   (FRONTSTANCE_ATTACK, bestTotPower, ModifyPower(troops.Value(bestx, besty), friendlySupply.Value(bestx, besty), True, Nothing, True), _
                                   ai.map.HexObj(bestx, besty).LandscapeType, bestRiv, -1)

                                defLoss = CellularAutomatonGetLossForDefender _
                                   (FRONTSTANCE_ATTACK, bestTotPower, ModifyPower(troops.Value(bestx, besty), friendlySupply.Value(bestx, besty), True, Nothing, True))

                                totLoss = CInt(totLoss * attackForceModifier)
                                defLoss = CInt(defLoss * attackForceModifier)

                                CellularAutomatonModifyEnemyTroopsOn(bestx, besty, totLoss, tBlocked)
                                ' defPower keeps half of the defender's troops before losses. On
                                ' capture the remaining troops are raised back to at least that
                                ' half before they retreat, so a hex of 30 that drops to 12
                                ' retreats with 15.
                                defPower = CInt(troops.Value(bestx, besty) / 2)
                                troops.Value(bestx, besty) = troops.Value(bestx, besty) - defLoss
                                ' Capture needs adjacent enemy power above three times the
                                ' remaining defenders and a loss of at least a third of what
                                ' remains. Only captures set hasAttacked, so another pass runs
                                ' only after a capture.
                                If CellularAutomatonGetTotalEnemyPowerOn(bestx, besty, tBlocked) > troops.Value(bestx, besty) * 3 AndAlso defLoss * 3 >= troops.Value(bestx, besty) Then

                                    If defPower > troops.Value(bestx, besty) Then troops.Value(bestx, besty) = defPower
                                    CellularAutomatonRetreatFriendlyTroops(bestx, besty, frontline)
                                    owner.Value(bestx, besty) = REGIME_ENEMY
                                    CellularAutomatonEnemyMoveIn(bestx, besty, tBlocked)
                                    tBlocked.Value(bestx, besty) = 1

                                    frontline.Value(bestx, besty) = 0
                                    enemySupply.Value(bestx, besty) = enemySupply.Value(x2, y2)

                                    hasAttacked = 1
                                End If
                            End If
                            ' The target is blocked for all remaining passes whether or not it
                            ' fell.
                            tBlocked.Value(bestx, besty) = 1
                        End If
                    End If
                Next
            Next
            attackCounter = attackCounter + 1
        Loop While hasAttacked > 0 And attackCounter < attackMaxSteps

    End Sub
    ''' <summary>
    ''' Spreads a lost enemy hex's troops evenly over its enemy neighbours and empties the hex. The
    ''' share is computed over all enemy neighbours, but only those without AIBlock terrain receive
    ''' it: 30 troops with three enemy neighbours, one blocked, give 10 each to two hexes. The
    ''' return value is always 0.
    ''' </summary>
    Public Function CellularAutomatonRetreatEnemyTroops(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront) As Integer
        Dim a, totFriendly, value, value2 As Integer
        Dim newLoc As Coordinate


        totFriendly = 0
        newLoc = New Coordinate(0, 0)
        For a = 0 To 5
            newLoc = ai.TempHexNeighbour(x, y, a)
            If newLoc.onmap = True Then
                If owner.Value(newLoc.x, newLoc.y) = REGIME_ENEMY Then
                    totFriendly = totFriendly + 1
                End If
            End If
        Next
        If totFriendly > 0 Then
            value = CInt(troops.Value(x, y) / totFriendly)
            For a = 0 To 5
                newLoc = ai.TempHexNeighbour(x, y, a)
                If newLoc.onmap = True Then
                    If owner.Value(newLoc.x, newLoc.y) = REGIME_ENEMY Then
                        If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(newLoc.x, newLoc.y).LandscapeType).AIBlock < 1 Then
                            troops.Value(newLoc.x, newLoc.y) = troops.Value(newLoc.x, newLoc.y) + value
                        End If
                    End If
                End If
            Next
        End If

        troops.Value(x, y) = 0
        Return value2

    End Function
    ''' <summary>
    ''' Spreads a lost friendly hex's troops evenly, preferring passable friendly neighbours in the
    ''' same front as the lost hex. When there are none, every passable friendly neighbour takes a
    ''' share, and a neighbour without a front inherits the lost hex's front. CInt rounding can add
    ''' or remove troops: 10 over 3 gives 3 each, and 11 over 2 gives 6 each. The hex ends empty and
    ''' the return value is always 0.
    ''' </summary>
    Public Function CellularAutomatonRetreatFriendlyTroops(ByVal x As Integer, ByVal y As Integer, ByVal frontlines As AIMatrix) As Integer
        Dim a, totFriendly, value, value2 As Integer
        Dim newLoc As Coordinate


        value2 = 0
        totFriendly = 0
        a = 0
        newLoc = New Coordinate(0, 0)
        For a = 0 To 5
            newLoc = ai.TempHexNeighbour(x, y, a)
            If newLoc.onmap = True Then
                If owner.Value(newLoc.x, newLoc.y) = REGIME_SELF Then
                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(newLoc.x, newLoc.y).LandscapeType).AIBlock < 1 Then
                        If frontlines.Value(newLoc.x, newLoc.y) = frontlines.Value(x, y) Then
                            totFriendly = totFriendly + 1
                        End If
                    End If
                End If
            End If
        Next
        If totFriendly > 0 Then
            value = CInt(troops.Value(x, y) / totFriendly)
            For a = 0 To 5

                newLoc = ai.TempHexNeighbour(x, y, a)
                If newLoc.onmap = True Then
                    If owner.Value(newLoc.x, newLoc.y) = REGIME_SELF Then
                        If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(newLoc.x, newLoc.y).LandscapeType).AIBlock < 1 Then
                            If frontlines.Value(newLoc.x, newLoc.y) = frontlines.Value(x, y) Then
                                troops.Value(newLoc.x, newLoc.y) = troops.Value(newLoc.x, newLoc.y) + value
                                If frontlines.Value(newLoc.x, newLoc.y) = 0 Then frontlines.Value(newLoc.x, newLoc.y) = frontlines.Value(x, y)
                            End If
                        End If
                    End If
                End If
            Next
        Else
            'no "front" hexes to move to, ie retreating from middle
            value = 0
            totFriendly = 0
            a = 0
            For a = 0 To 5
                newLoc = ai.TempHexNeighbour(x, y, a)
                If newLoc.onmap = True Then
                    If owner.Value(newLoc.x, newLoc.y) = REGIME_SELF Then
                        If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(newLoc.x, newLoc.y).LandscapeType).AIBlock < 1 Then
                            totFriendly = totFriendly + 1
                        End If
                    End If
                End If
            Next
            If totFriendly > 0 Then
                value = CInt(troops.Value(x, y) / totFriendly)
                For a = 0 To 5

                    newLoc = ai.TempHexNeighbour(x, y, a)
                    If newLoc.onmap = True Then
                        If owner.Value(newLoc.x, newLoc.y) = REGIME_SELF Then
                            If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(newLoc.x, newLoc.y).LandscapeType).AIBlock < 1 Then
                                troops.Value(newLoc.x, newLoc.y) = troops.Value(newLoc.x, newLoc.y) + value
                                If frontlines.Value(newLoc.x, newLoc.y) = 0 Then frontlines.Value(newLoc.x, newLoc.y) = frontlines.Value(x, y)
                            End If
                        End If
                    End If
                Next
            End If

        End If

        troops.Value(x, y) = 0
        Return value2

    End Function
    ''' <summary>
    ''' Sums the supply-adjusted attacking power of the unblocked friendly neighbours that belong to
    ''' front. With getRealScore True the front's OffensiveModifier is left out, giving the
    ''' unmodified figure used for attacker losses.
    ''' </summary>
    Public Function CellularAutomatonGetTotalPowerOn(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront, ByVal blocked As AIMatrix, ByVal getRealScore As Boolean) As Integer
        Dim a, tPower, returnValue As Integer
        Dim newLoc As Coordinate

        a = 0
        newLoc = New Coordinate(0, 0)
        Do
            newLoc = ai.TempHexNeighbour(x, y, a)
            If newLoc.onmap = True Then
                If owner.Value(newLoc.x, newLoc.y) = REGIME_SELF Then
                    If frontline.Value(newLoc.x, newLoc.y) = front.FrontID Then
                        If blocked.Value(newLoc.x, newLoc.y) = 0 Then
                            tPower = troops.Value(newLoc.x, newLoc.y)
                            If getRealScore = True Then
                                tPower = ModifyPower(tPower, friendlySupply.Value(newLoc.x, newLoc.y), False, Nothing, True)
                            Else
                                tPower = ModifyPower(tPower, friendlySupply.Value(newLoc.x, newLoc.y), False, front, True)
                            End If
                            returnValue = returnValue + tPower
                        End If
                    End If
                End If
            End If
            a = a + 1
        Loop While a <= 5

        Return returnValue
    End Function
    ''' <summary>
    ''' Returns the river type on the target's sides that face hexes of a different owner, choosing
    ''' the one with the highest positive TempDefenseBonus; returns -1 when none applies. Sides
    ''' toward blocked hexes are ignored.
    ''' </summary>
    Public Function CellularAutomatonGetBestRiver(ByVal x As Integer, ByVal y As Integer, ByVal blocked As AIMatrix) As Integer
        Dim a, defBonus, bestRiv As Integer
        Dim newLoc As Coordinate

        defBonus = 0
        bestRiv = -1

        For a = 0 To 5
            newLoc = ai.TempHexNeighbour(x, y, a)

            If newLoc.onmap = True And owner.Value(newLoc.x, newLoc.y) <> owner.Value(x, y) Then
                If blocked.Value(newLoc.x, newLoc.y) = 0 Then
                    If ai.map.HexObj(x, y).RiverType(a) > -1 Then
                        Dim tDefBonus As Integer

                        tDefBonus = ai.game.Data.RiverTypeObj(ai.map.HexObj(x, y).RiverType(a)).TempDefenseBonus

                        If tDefBonus > defBonus Then
                            defBonus = tDefBonus
                            bestRiv = ai.map.HexObj(x, y).RiverType(a)
                        End If
                    End If
                End If
            End If
        Next
        Return bestRiv
    End Function
    ''' <summary>
    ''' Sums the supply-adjusted power of the unblocked enemy neighbours. When the game's Product is
    ''' 6, four contributing neighbours double the total and five quadruple it, while six leave it
    ''' unchanged. Because ModifyPower returns 1 for empty hexes, an empty neighbour still counts
    ''' toward that number.
    ''' </summary>
    Public Function CellularAutomatonGetTotalEnemyPowerOn(ByVal x As Integer, ByVal y As Integer, ByVal blocked As AIMatrix) As Integer
        Dim a, number, tPower, returnValue As Integer
        Dim newLoc As Coordinate

        a = 0
        number = 0
        newLoc = New Coordinate(0, 0)
        Do
            newLoc = ai.TempHexNeighbour(x, y, a)
            If newLoc.onmap = True Then
                If owner.Value(newLoc.x, newLoc.y) = REGIME_ENEMY Then
                    If blocked.Value(newLoc.x, newLoc.y) = 0 Then
                        tPower = troops.Value(newLoc.x, newLoc.y)
                        tPower = ModifyPower(tPower, enemySupply.Value(newLoc.x, newLoc.y), False, Nothing, False)

                        If tPower > 0 Then number = number + 1

                        returnValue = returnValue + tPower
                    End If
                End If
            End If
            a = a + 1
        Loop While a <= 5

        If DrawMod.TGame.Data.Product = 6 Then
            If number = 4 Then returnValue = returnValue * 2
            If number = 5 Then returnValue = returnValue * 4
        End If

        Return returnValue
    End Function
    ''' <summary>
    ''' Scales power by supply distance. Defenders keep 50%, 75% or 90% past the maximum, 25% and
    ''' 50% ranges; attackers keep 40%, 60%, 80% or 90% past the maximum, 25%, 50% and 75% ranges.
    ''' Attackers then gain the front's OffensiveModifier as a percentage, and defenders take their
    ''' side's world defensive modifier. Zero or negative power returns 1. Example: an attacker of
    ''' 50 past the 25% range gives 30, and a 20% modifier makes it 36.
    ''' </summary>
    Public Function ModifyPower(ByVal power As Integer, ByVal supply As Integer, ByVal IsDefender As Boolean, ByVal front As AIFront, ByVal isFriendly As Boolean) As Integer
        '5-6 = full power, lose more troops while attacking. Norm 3, defend more, attack less
        If power <= 0 Then Return 1
        'not defending forces modifier or attacking force modifier is lower if they are not in supply:
        If IsDefender = True Then
            If supply > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                power = CInt(power * 0.5)
            ElseIf supply > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                power = CInt(power * 0.75)
            ElseIf supply > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                power = CInt(power * 0.9)
            ElseIf supply > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                power = power * 1
            End If
        Else
            If supply > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                power = CInt(power * 0.4)
            ElseIf supply > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                power = CInt(power * 0.6)
            ElseIf supply > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                power = CInt(power * 0.8)
            ElseIf supply > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                power = CInt(power * 0.9)
            End If
            If IsNothing(front) = False Then power = power + CInt(power * (front.OffensiveModifier / 100))
        End If

        If IsDefender = True Then
            If isFriendly = False Then
                power = CInt(power * ai.VAR_DEFENSIVE_WORLD_MODIFIER_ENEMY)
            Else
                power = CInt(power * ai.VAR_DEFENSIVE_WORLD_MODIFIER_FRIENDLY)
            End If

        End If

        Return power
    End Function
    ''' <summary>
    ''' Each unblocked friendly neighbour of the same front sends troops / (n + 1) into the captured
    ''' hex, where n is its count of enemy neighbours. Example: 30 troops with two enemy neighbours
    ''' sends 10. This must run after owner has flipped, so the captured hex is not counted in n.
    ''' </summary>
    Public Sub CellularAutomatonMoveIn(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront, ByVal blocked As AIMatrix)
        Dim a, value, n As Integer
        Dim newLoc As Coordinate

        a = 0
        Do
            newLoc = ai.TempHexNeighbour(x, y, a)
            If newLoc.onmap = True Then
                If owner.Value(newLoc.x, newLoc.y) = REGIME_SELF Then
                    If frontline.Value(newLoc.x, newLoc.y) = front.FrontID Then
                        If blocked.Value(newLoc.x, newLoc.y) = 0 Then
                            n = CellularAutomatonGetNumberOfEnemyNeighbours(newLoc.x, newLoc.y)
                            value = CInt(troops.Value(newLoc.x, newLoc.y) / (n + 1))
                            troops.Value(x, y) = troops.Value(x, y) + value
                            troops.Value(newLoc.x, newLoc.y) = troops.Value(newLoc.x, newLoc.y) - value
                        End If
                    End If
                End If
            End If
            a = a + 1
        Loop While a <= 5

    End Sub
    ''' <summary>
    ''' In the enemy version, each unblocked enemy neighbour sends troops / (n + 1), where n is its
    ''' count of friendly neighbours, with no front test. Values below 1 left behind are cleared to
    ''' 0.
    ''' </summary>
    Public Sub CellularAutomatonEnemyMoveIn(ByVal x As Integer, ByVal y As Integer, ByVal blocked As AIMatrix)
        Dim a, value, n As Integer
        Dim newLoc As Coordinate

        a = 0
        Do
            newLoc = ai.TempHexNeighbour(x, y, a)
            If newLoc.onmap = True Then
                If owner.Value(newLoc.x, newLoc.y) = REGIME_ENEMY Then
                    If blocked.Value(newLoc.x, newLoc.y) = 0 Then
                        n = CellularAutomatonGetNumberOfFriendlyNeighbours(newLoc.x, newLoc.y)
                        value = CInt(troops.Value(newLoc.x, newLoc.y) / (n + 1))
                        troops.Value(x, y) = troops.Value(x, y) + value
                        troops.Value(newLoc.x, newLoc.y) = troops.Value(newLoc.x, newLoc.y) - value
                        If troops.Value(newLoc.x, newLoc.y) < 1 Then
                            troops.Value(newLoc.x, newLoc.y) = 0
                        End If
                    End If
                End If
            End If
            a = a + 1
        Loop While a <= 5

    End Sub
    ''' <summary>
    ''' Counts enemy-owned hexes among the six neighbours; off-map directions are ignored.
    ''' </summary>
    Public Function CellularAutomatonGetNumberOfEnemyNeighbours(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim n As Integer
        Dim a As Integer
        Dim newLoc As Coordinate


        n = 0
        a = 0
        Do
            newLoc = ai.TempHexNeighbour(x, y, a)
            If newLoc.onmap = True Then
                If owner.Value(newLoc.x, newLoc.y) = REGIME_ENEMY Then
                    n = n + 1
                End If
            End If
            a = a + 1
        Loop While a <= 5

        Return n
    End Function
    ''' <summary>
    ''' Counts friendly-owned hexes among the six neighbours; off-map directions are ignored.
    ''' </summary>
    Public Function CellularAutomatonGetNumberOfFriendlyNeighbours(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim n As Integer
        Dim a As Integer
        Dim newLoc As Coordinate

        n = 0
        a = 0
        Do
            newLoc = ai.TempHexNeighbour(x, y, a)
            If newLoc.onmap = True Then
                If owner.Value(newLoc.x, newLoc.y) = REGIME_SELF Then
                    n = n + 1
                End If
            End If
            a = a + 1
        Loop While a <= 5

        Return n
    End Function
    ''' <summary>
    ''' Splits an attacker loss evenly over the unblocked friendly neighbours of the target,
    ''' rounding each share with CInt: 7 over 3 takes 2 from each, 6 in total. Troops are not
    ''' floored here, so a hex can go negative.
    ''' </summary>
    Public Sub CellularAutomatonModifyTroopsOn(ByVal x As Integer, ByVal y As Integer, ByVal front As AIFront, ByVal attLoss As Integer, ByVal Blocked As AIMatrix)
        Dim a, totEnemy, b As Integer
        Dim newLoc As Coordinate

        totEnemy = 0
        a = 0
        Do
            newLoc = ai.TempHexNeighbour(x, y, a)
            If newLoc.onmap = True Then
                If owner.Value(newLoc.x, newLoc.y) = REGIME_SELF Then
                    If Blocked.Value(newLoc.x, newLoc.y) = 0 Then
                        totEnemy = totEnemy + 1
                    End If
                End If
            End If
            a = a + 1
        Loop While a <= 5

        b = CInt(attLoss / totEnemy)
        a = 0
        Do
            newLoc = ai.TempHexNeighbour(x, y, a)
            If newLoc.onmap = True Then
                If owner.Value(newLoc.x, newLoc.y) = REGIME_SELF Then
                    If Blocked.Value(newLoc.x, newLoc.y) = 0 Then
                        troops.Value(newLoc.x, newLoc.y) = troops.Value(newLoc.x, newLoc.y) - b
                    End If
                End If
            End If
            a = a + 1
        Loop While a <= 5

    End Sub
    ''' <summary>
    ''' Uses the same split for enemy neighbours, but the share is truncated: 8 over 3 takes 2 from
    ''' each, where CInt would take 3. Negative values are cleared later in EqualizeFrontEnemy.
    ''' </summary>
    Public Sub CellularAutomatonModifyEnemyTroopsOn(ByVal x As Integer, ByVal y As Integer, ByVal attLoss As Integer, ByVal Blocked As AIMatrix)
        Dim a, totEnemy, b As Integer
        Dim newLoc As Coordinate

        totEnemy = 0
        a = 0
        Do
            newLoc = ai.TempHexNeighbour(x, y, a)
            If newLoc.onmap = True Then
                If owner.Value(newLoc.x, newLoc.y) = REGIME_ENEMY Then
                    If Blocked.Value(newLoc.x, newLoc.y) = 0 Then
                        totEnemy = totEnemy + 1
                    End If
                End If
            End If
            a = a + 1
        Loop While a <= 5

        b = CInt(Int(attLoss / totEnemy))
        a = 0
        Do
            newLoc = ai.TempHexNeighbour(x, y, a)
            If newLoc.onmap = True Then
                If owner.Value(newLoc.x, newLoc.y) = REGIME_ENEMY Then
                    If Blocked.Value(newLoc.x, newLoc.y) = 0 Then
                        If troops.Value(newLoc.x, newLoc.y) > 10000 Then
                            newLoc.x = newLoc.x
                        End If
                        troops.Value(newLoc.x, newLoc.y) = troops.Value(newLoc.x, newLoc.y) - b
                    End If
                End If
            End If
            a = a + 1
        Loop While a <= 5

    End Sub
    ''' <summary>
    ''' Returns the minimum power ratio needed to fight: 2 for attack, 3.5 for hold and 5 otherwise,
    ''' raised by a third of each positive terrain and river defence bonus. Example: hold on 50%
    ''' terrain gives 3.5 + 3.5 * 0.33 * 0.5 = 4.08, and a 100% river then gives 4.08 * 1.33 = 5.42.
    ''' </summary>
    Public Function CellularAutomatonGetMinimumAttackAdvantage(ByVal stance As Integer, ByVal ltnr As Integer, ByVal riv As Integer) As Single
        Dim minAtt As Single

        minAtt = 5

        If stance = FRONTSTANCE_ATTACK Then
            minAtt = 2
        ElseIf stance = FRONTSTANCE_HOLD Then
            minAtt = 3.5
        ElseIf stance = FRONTSTANCE_RETREAT Then
            minAtt = 5
        End If

        If ai.game.Data.LandscapeTypeObj(ltnr).TempDefenseBonus > 0 Then
            minAtt = minAtt + minAtt * 0.33 * (ai.game.Data.LandscapeTypeObj(ltnr).TempDefenseBonus / 100)
        End If
        If riv > -1 Then
            If ai.game.Data.RiverTypeObj(riv).TempDefenseBonus > 0 Then
                minAtt = minAtt + minAtt * 0.33 * (ai.game.Data.RiverTypeObj(riv).TempDefenseBonus / 100)
            End If
        End If

        Return minAtt
    End Function
    ''' <summary>
    ''' The attacker loss rate is 0.06 divided by the power ratio capped at 5, raised by each
    ''' positive terrain and river bonus percentage, and applied to realAttackerPower when given.
    ''' Example: a ratio of 3 gives 0.02, 50% terrain raises it to 0.03, and 200 real power loses 6
    ''' + 1 = 7. Losses never exceed the power used, and an unknown stance leaves the rate at 0, so
    ''' the loss is 1.
    ''' </summary>
    Public Function CellularAutomatonGetLossForAttacker(ByVal stance As Integer, _
                                                        ByVal attackPower As Integer, _
                                                        ByVal defendPower As Integer, _
                                                        ByVal ltnr As Integer, _
                                                        ByVal rivtype As Integer, _
                                                        Optional ByVal realAttackerPower As Integer = -1) As Integer
        Dim defTerLoss As Single
        Dim totLoss As Integer

        If stance = FRONTSTANCE_ATTACK Then
            defTerLoss = CType(0.06 / Math.Min(5, attackPower / defendPower), Single)
        ElseIf stance = FRONTSTANCE_HOLD Then
            defTerLoss = CType(0.06 / Math.Min(5, attackPower / defendPower), Single)
        ElseIf stance = FRONTSTANCE_RETREAT Then
            defTerLoss = CType(0.06 / Math.Min(5, attackPower / defendPower), Single)
        End If

        If ai.game.Data.LandscapeTypeObj(ltnr).TempDefenseBonus > 0 Then
            defTerLoss = defTerLoss + CType(defTerLoss * (ai.game.Data.LandscapeTypeObj(ltnr).TempDefenseBonus / 100), Single)
        End If
        If rivtype > -1 Then
            If ai.game.Data.RiverTypeObj(rivtype).TempDefenseBonus > 0 Then
                defTerLoss = defTerLoss + CType(defTerLoss * (ai.game.Data.RiverTypeObj(rivtype).TempDefenseBonus / 100), Single)
            End If
        End If
        If realAttackerPower > -1 Then
            totLoss = CInt(realAttackerPower * defTerLoss) + 1
            If totLoss > realAttackerPower Then totLoss = realAttackerPower
        Else
            totLoss = CInt(attackPower * defTerLoss) + 1
            If totLoss > attackPower Then totLoss = attackPower
        End If

        Return totLoss

    End Function
    ''' <summary>
    ''' Above four times VAR_HEX_STACK_REGULAR, extra power is compressed to its square root, times
    ''' 4 for the attacker. The rate is 0.12 times the compressed ratio capped at 5; it is applied
    ''' to the uncompressed attack power and capped at the compressed defence. Example with a stack
    ''' of 10: attack 140 becomes 80, defence 40 stays, the rate is 0.24, and the loss is 140 * 0.24
    ''' = 33.6, rounded to 34, plus 1 = 35.
    ''' </summary>
    Public Function CellularAutomatonGetLossForDefender(ByVal stance As Integer, _
                                                        ByVal attackPower As Integer, _
                                                        ByVal defendPower As Integer) As Integer
        Dim defTerLoss As Single
        Dim totLoss As Integer
        Dim origAtt As Integer


        origAtt = attackPower
        If attackPower > ai.VAR_HEX_STACK_REGULAR * 4 Then
            attackPower = CInt(ai.VAR_HEX_STACK_REGULAR * 4 + 4 * (Math.Sqrt(attackPower - ai.VAR_HEX_STACK_REGULAR * 4)))
        End If
        If defendPower > ai.VAR_HEX_STACK_REGULAR * 4 Then
            defendPower = CInt(ai.VAR_HEX_STACK_REGULAR * 4 + (Math.Sqrt(defendPower - ai.VAR_HEX_STACK_REGULAR * 4)))
        End If
        If stance = FRONTSTANCE_ATTACK Then
            defTerLoss = CType(0.12 * Math.Min(5, attackPower / defendPower), Single)
        ElseIf stance = FRONTSTANCE_HOLD Then
            defTerLoss = CType(0.12 * Math.Min(5, attackPower / defendPower), Single)
        ElseIf stance = FRONTSTANCE_RETREAT Then
            defTerLoss = CType(0.12 * Math.Min(5, attackPower / defendPower), Single)
        End If

        'defender wont win without a modifier
        totLoss = CInt(origAtt * defTerLoss) + 1
        If totLoss > defendPower Then totLoss = defendPower

        Return totLoss

    End Function
    ''' <summary>
    ''' Adds a reserve front's power to its target front once, when Distance is below iteration
    ''' times 4. The real power of its units, times FriendlyMod, is shared over every hex carrying
    ''' the target front ID: each hex gets the whole part, plus 1 with a probability equal to the
    ''' fraction. Example: 50 over 8 hexes gives 6 each, plus 1 with a chance of 0.25, about 50 in
    ''' total.
    ''' </summary>
    Public Sub CellularAutomatonReserveDelivery(ByVal front As AIFront, ByVal iteration As Integer)
        Dim a, totFriendly As Integer
        Dim value, value2 As Single
        Dim totalPower As Integer
        Dim totalRealPower As Integer
        Dim x, y As Integer
        Dim cellsPerTurn As Integer

        cellsPerTurn = 4

        If front.tempDelivered = False Then
            If front.Distance < iteration * cellsPerTurn Then

                totFriendly = 0
                For x = 0 To ai.map.MapWidth
                    For y = 0 To ai.map.MapHeight
                        If frontline.Value(x, y) = front.TargetFrontID Then totFriendly = totFriendly + 1
                    Next
                Next
                totalRealPower = 0
                Dim unr As Integer
                For a = 0 To front.units.counter
                    unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(a))
                    If unr > -1 Then
                        totalRealPower = totalRealPower + ai.game.Data.UnitObj(unr).TempUnitPower
                    End If
                Next
                totalRealPower = CInt(totalRealPower * FriendlyMod)

                value = CSng(totalRealPower / totFriendly)
                a = CInt(Int(value))
                value2 = value - a
                For x = 0 To ai.map.MapWidth
                    For y = 0 To ai.map.MapHeight
                        If frontline.Value(x, y) = front.TargetFrontID Then
                            troops.Value(x, y) = troops.Value(x, y) + a
                            ' Rnd() returns a value in [0, 1), so the extra troop is added with
                            ' probability value2.
                            If Rnd() < value2 Then
                                troops.Value(x, y) = troops.Value(x, y) + 1
                            End If
                        End If
                    Next
                Next
                front.tempDelivered = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Spreads VAR_REINFORCEMENTS_ENEMY over enemy hexes that hold troops and are below the 50%
    ''' supply range. It uses the same split as reserve delivery: the whole part to each hex plus a
    ''' random fraction.
    ''' </summary>
    Public Sub CellularAutomatonGiveEnemyReinforcements()
        Dim a, totFriendly As Integer
        Dim value, value2 As Single
        Dim totalPower As Integer
        Dim totalRealPower As Integer
        Dim x, y As Integer
        Dim cellsPerTurn As Integer

        cellsPerTurn = 4

        totFriendly = 0
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If owner.Value(x, y) = REGIME_ENEMY And troops.Value(x, y) > 0 Then
                    If enemySupply.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                        totFriendly = totFriendly + 1
                    End If
                End If
            Next
        Next
        totalRealPower = ai.VAR_REINFORCEMENTS_ENEMY

        value = CSng(totalRealPower / totFriendly)
        a = CInt(Int(value))
        value2 = value - a
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If owner.Value(x, y) = REGIME_ENEMY And troops.Value(x, y) > 0 Then
                    If enemySupply.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                        troops.Value(x, y) = troops.Value(x, y) + a
                        If Rnd() < value2 Then
                            troops.Value(x, y) = troops.Value(x, y) + 1
                        End If
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Friendly counterpart: VAR_REINFORCEMENTS_FRIENDLY goes to owned front hexes below the 50%
    ''' supply range, split the same way.
    ''' </summary>
    Public Sub CellularAutomatonGiveFriendlyReinforcements()
        Dim a, totFriendly As Integer
        Dim value, value2 As Single
        Dim totalPower As Integer
        Dim totalRealPower As Integer
        Dim x, y As Integer
        Dim cellsPerTurn As Integer

        cellsPerTurn = 4

        totFriendly = 0
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If frontline.Value(x, y) > 0 Then
                    If owner.Value(x, y) = REGIME_SELF Then
                        If friendlySupply.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                            totFriendly = totFriendly + 1
                        End If
                    End If
                End If
            Next
        Next
        totalRealPower = ai.VAR_REINFORCEMENTS_FRIENDLY

        value = CSng(totalRealPower / totFriendly)
        a = CInt(Int(value))
        value2 = value - a
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If frontline.Value(x, y) > 0 Then
                    If owner.Value(x, y) = REGIME_SELF Then
                        If friendlySupply.Value(x, y) < ai.VAR_SUPPLY_50PERCENT_RANGE Then
                            troops.Value(x, y) = troops.Value(x, y) + a
                            If Rnd() < value2 Then
                                troops.Value(x, y) = troops.Value(x, y) + 1
                            End If
                        End If
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' For each frontline front none of whose hexes touches an enemy hex, clears that front's ID
    ''' from frontline; the front entries in the list stay.
    ''' </summary>
    Public Sub CellularAutomatonRemoveFrontsWithoutFrontline(ByRef frontList As AIFrontList)
        Dim a, cx, cy, x, y, onFrontLine, counter1 As Integer
        Dim tempcoord As Coordinate

        'remove fronts without frontline
        For a = 0 To frontList.Counter
            If frontList.Front(a).FrontType = FRONTTYPE_FRONTLINE Then

                onFrontLine = 0
                For cx = 0 To ai.map.MapWidth
                    For cy = 0 To ai.map.MapHeight
                        If frontline.Value(cx, cy) = frontList.Front(a).FrontID Then

                            'for all neig. hexes:
                            For x = 0 To 5
                                tempcoord = ai.TempHexNeighbour(cx, cy, x)
                                If owner.Value(tempcoord.x, tempcoord.y) = REGIME_ENEMY Then onFrontLine = 1
                            Next
                            ' Once one touching hex is found, both scan loops exit.
                            If onFrontLine = 1 Then Exit For

                        End If
                    Next
                    If onFrontLine = 1 Then Exit For
                Next

                If onFrontLine = 0 Then
                    'remove front hexes from front and allocateFront
                    For cx = 0 To ai.map.MapWidth
                        For cy = 0 To ai.map.MapHeight

                            If frontline.Value(cx, cy) = frontList.Front(a).FrontID Then frontline.Value(cx, cy) = 0

                        Next
                    Next
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Moves all troops of friendly hexes that are off any front, or farther than mindist by
    ''' owner2, to the passable friendly hex within range with the lowest owner2 value; the first
    ''' found wins ties. Arrivals wait in temp until the end, so a following pass sees only cells
    ''' that found no target and troops move at most once per call. The local run hides the class
    ''' field here.
    ''' </summary>
    Public Sub CellularAutomatonMoveTowardsFront(ByVal range As Integer, ByVal mindist As Integer)
        Dim owner2 As AIMatrix
        Dim temp As AIMatrix
        Dim distanciumFriendly As Single
        Dim x, y, bestDist, bestx, besty, d, n, m, i, j As Integer
        Dim troopsToMove, unr, x3, y3 As Integer
        Dim run As Integer
        Dim hasMoved, stepCounter As Integer

        distanciumFriendly = 0.2
        run = 5

        ' owner2 is expanded from the enemy-owned hexes, and lower values are preferred as
        ' destinations.
        owner2 = owner.Clone
        owner2.SetAllValuesNotValueXTo(0, REGIME_ENEMY)
        owner2.ExpandAndAddValueForAnyRegime(9999, False)

        temp = New AIMatrix(ai)
        Do
            hasMoved = 0
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight

                    If (frontline.Value(x, y) = 0 Or owner2.Value(x, y) > mindist) And troops.Value(x, y) > 0 And owner.Value(x, y) = REGIME_SELF Then

                        bestDist = 999999
                        bestx = -1
                        besty = -1

                        'expanded loop
                        For i = x - (range + 1) To x + (range + 1)
                            For j = y - (range + 1) To y + (range + 1)
                                x3 = i
                                y3 = j

                                ' On a looping map x wraps, so the search box can cross the seam.
                                If ai.map.MapLoop = True Then
                                    If x3 < 0 Then x3 = (ai.map.MapWidth + 1) + x3
                                    If x3 > ai.map.MapWidth Then x3 = x3 - ((ai.map.MapWidth + 1))
                                End If

                                If x3 >= 0 And y3 >= 0 And x3 <= ai.map.MapWidth And y3 <= ai.map.MapHeight Then
                                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(x3, y3).LandscapeType).AIBlock < 1 Then
                                        n = ai.game.HandyFunctionsObj.Distance(x, y, 0, x3, y3, 0, 9999) 'This should be some kind of real dist
                                        If n > 0 And n <= range Then 'if distance is within range
                                            If owner.Value(x3, y3) = REGIME_SELF Then
                                                If owner2.Value(x3, y3) < bestDist Then

                                                    bestDist = owner2.Value(x3, y3)
                                                    bestx = x3
                                                    besty = y3

                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        If bestx > -1 Then
                            troopsToMove = troops.Value(x, y)

                            troops.Value(x, y) = troops.Value(x, y) - troopsToMove
                            temp.Value(bestx, besty) = temp.Value(bestx, besty) + troopsToMove
                            hasMoved = 1
                        End If
                    End If
                Next
            Next
            stepCounter = stepCounter + 1
        Loop While hasMoved > 0 And stepCounter < 5

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                troops.Value(x, y) = troops.Value(x, y) + temp.Value(x, y)
            Next
        Next

    End Sub
    ''' <summary>
    ''' Enemy counterpart: enemy troops farther than mindist from friendly ground move to the enemy
    ''' hex within range with the lowest owner2 * 100 + VP. Example: distance 2 with VP 5 scores 205
    ''' and loses to distance 2 with VP 0, which scores 200.
    ''' </summary>
    Public Sub CellularAutomatonMoveEnemyTowardsFront(ByVal range As Integer, ByVal mindist As Integer)
        Dim owner2 As AIMatrix
        Dim temp As AIMatrix
        Dim distanciumFriendly As Single
        Dim x, y, bestDist, bestx, besty, d, n, m, i, j As Integer
        Dim troopsToMove, unr, x3, y3 As Integer
        Dim run As Integer
        Dim hasMoved, stepCounter As Integer

        distanciumFriendly = 0.2
        run = 5

        owner2 = owner.Clone
        owner2.SetAllValuesNotValueXTo(0, REGIME_SELF)
        owner2.ExpandAndAddValueForAnyRegime(25, False)

        temp = New AIMatrix(ai)
        Do
            hasMoved = 0
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight

                    If owner2.Value(x, y) > mindist And troops.Value(x, y) > 0 And owner.Value(x, y) = REGIME_ENEMY Then

                        bestDist = 999999
                        bestx = -1
                        besty = -1

                        'expanded loop
                        For i = x - (range + 1) To x + (range + 1)
                            For j = y - (range + 1) To y + (range + 1)
                                x3 = i
                                y3 = j

                                If ai.map.MapLoop = True Then
                                    If x3 < 0 Then x3 = (ai.map.MapWidth + 1) + x3
                                    If x3 > ai.map.MapWidth Then x3 = x3 - ((ai.map.MapWidth + 1))
                                End If

                                If x3 >= 0 And y3 >= 0 And x3 <= ai.map.MapWidth And y3 <= ai.map.MapHeight Then
                                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(x3, y3).LandscapeType).AIBlock < 1 Then
                                        n = ai.game.HandyFunctionsObj.Distance(x, y, 0, x3, y3, 0, 9999) 'This should be some kind of real dist
                                        If n > 0 And n <= range Then 'if distance is within range
                                            If owner.Value(x3, y3) = REGIME_ENEMY Then
                                                If owner2.Value(x3, y3) * 100 + vp.Value(x3, y3) < bestDist Then

                                                    bestDist = owner2.Value(x3, y3) * 100 + vp.Value(x3, y3)
                                                    bestx = x3
                                                    besty = y3

                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        If bestx > -1 Then
                            troopsToMove = troops.Value(x, y)

                            troops.Value(x, y) = troops.Value(x, y) - troopsToMove
                            temp.Value(bestx, besty) = temp.Value(bestx, besty) + troopsToMove
                            hasMoved = 1
                        End If
                    End If
                Next
            Next
            stepCounter = stepCounter + 1
        Loop While hasMoved > 0 And stepCounter < 5

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                troops.Value(x, y) = troops.Value(x, y) + temp.Value(x, y)
            Next
        Next

    End Sub
    ''' <summary>
    ''' Shifts 40% of a hex's troops, at least 1, toward the friendly hex within range that has the
    ''' lowest troops-to-pressure ratio minus bottleneck value, when that figure plus the troops
    ''' already sent there is below the source's own ratio. front Nothing means every friendly hex
    ''' takes part. There are up to five passes, and arrivals are parked in moveHereCounterX and
    ''' added at the end.
    ''' </summary>
    Public Sub CellularAutomatonSpreadOut(ByVal front As AIFront, ByVal range As Integer)
        Dim owner2 As AIMatrix
        Dim temp, counter1, counter2 As AIMatrix
        Dim distanciumFriendly As Single
        Dim x, y, val, valC, valE, f, n, m1, j, i As Integer
        Dim troopsToMove, unr, x3, y3 As Integer
        Dim run As Integer

        Dim minKeep As Integer
        Dim frontID As Integer
        Dim value As Integer
        Dim value2 As Integer
        Dim ownRatio As Integer
        Dim tempLoc As Coordinate
        Dim hasMoved, stepCounter As Integer

        distanciumFriendly = 0.4
        run = 1


        ' counter1 starts as enemy-only troops passed through AverageValuesForSameRegime with
        ' range 5, then has the troop matrix added, zeros set to 1 and non-enemy hexes cleared. It
        ' feeds SetEnemyPressureMatrix, and counter2 holds each hex's troops as a percentage of
        ' that pressure.
        counter1 = troops.Clone
        counter1.RemoveValuesByNotMask(owner, REGIME_ENEMY)
        counter1 = counter1.AverageValuesForSameRegime(5, owner, False, REGIME_ENEMY)

        frontID = -1
        If IsNothing(front) = False Then frontID = front.FrontID

        counter1.AddValue(troops, 1)
        counter1.SetValueXToValueY(0, 1)
        counter1.RemoveValuesByNotMask(owner, REGIME_ENEMY)
        temp = ai.SetEnemyPressureMatrix(owner, counter1, frontline, frontID)
        counter2 = ai.SetRatioInPercentage(troops, temp, frontline, frontID)

        'change the ratio meaning depending on how good the bottleneck is for friendly, higher will result in good ratio
        counter2.RemoveValueByPercentage(friendlyBottleneck, 100)
        counter2.RemoveValueByPercentage(friendlyBottleneck, 100)

        Dim moveHereCounterX As AIMatrix
        moveHereCounterX = New AIMatrix(ai)

        ' value caps moves into hexes that have no troops and none arriving: it is the front's
        ' unit count (counter + 1), doubled when Product is 6 or more. Example: a counter of 3
        ' allows 4, or 8. Without a front the cap is 9999. Once the cap reaches 0, only hexes
        ' already holding or receiving troops are targets.
        value2 = 9999
        value = 9999
        If frontID > -1 Then
            value2 = front.units.counter
            value = value2 + 1
        End If

        If ai.game.Data.Product >= 6 Then value = value * 2

        If value < 0 Then value = 0

        Do
            hasMoved = 0
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    'has to be same front
                    If (frontline.Value(x, y) = frontID Or frontID = -1) And owner.Value(x, y) = REGIME_SELF And troops.Value(x, y) > 0 Then

                        val = 999999
                        valC = -1
                        valE = -1

                        'expanded loop
                        For n = x - (range + 1) To x + (range + 1)
                            For m1 = y - (range + 1) To y + (range + 1)
                                j = n
                                f = m1

                                If ai.map.MapLoop = True Then
                                    If j < 0 Then j = (ai.map.MapWidth + 1) + j
                                    If j > ai.map.MapWidth Then j = j - ((ai.map.MapWidth + 1))
                                End If

                                If j >= 0 And f >= 0 And j <= ai.map.MapWidth And f <= ai.map.MapHeight Then
                                    If (frontline.Value(j, f) = frontID Or frontID = -1) _
                                        And ai.game.Data.LandscapeTypeObj(ai.map.HexObj(j, f).LandscapeType).AIBlock < 1 Then
                                        i = ai.game.HandyFunctionsObj.Distance(x, y, 0, j, f, 0, 9999) 'This should be some kind of real dist
                                        If i > 0 And i <= range Then 'if distance is within range
                                            If owner.Value(j, f) = REGIME_SELF Then
                                                ' Targets must feel enemy pressure and be reachable
                                                ' by friendly supply.
                                                If temp.Value(j, f) > 0 _
                                                    And counter2.Value(j, f) - friendlyBottleneck.Value(j, f) < val _
                                                    And friendlySupply.Value(j, f) < 9999 Then
                                                    If value > 0 Or (troops.Value(j, f) + moveHereCounterX.Value(j, f) > 0) Then 'limitation of self work (1 of 2)
                                                        val = counter2.Value(j, f) - friendlyBottleneck.Value(j, f)
                                                        valC = j
                                                        valE = f
                                                    Else
                                                        j = j
                                                    End If
                                                End If
                                            Else
                                                j = j
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        If valC > -1 Then
                            value2 = val + moveHereCounterX.Value(valC, valE)
                            ownRatio = counter2.Value(x, y)

                            If value2 < ownRatio Then
                                If troops.Value(valC, valE) + moveHereCounterX.Value(valC, valE) < 1 Then
                                    value = value - 1
                                End If
                                ' Example: 12 troops send CInt(4.8) = 5; a single troop gives
                                ' CInt(0.4) = 0, which is raised to 1.
                                troopsToMove = CInt(distanciumFriendly * troops.Value(x, y))
                                If troopsToMove < 1 Then
                                    If troops.Value(x, y) >= 1 Then
                                        troopsToMove = 1
                                    Else
                                        troopsToMove = troops.Value(x, y)
                                    End If
                                End If

                                ' A target without a front joins the moving front, or the source's
                                ' front when all fronts spread.
                                If frontline.Value(valC, valE) = 0 And frontID > -1 Then
                                    frontline.Value(valC, valE) = frontID
                                ElseIf frontline.Value(valC, valE) = 0 And frontline.Value(x, y) > 0 Then
                                    frontline.Value(valC, valE) = frontline.Value(x, y)
                                End If

                                troops.Value(x, y) = troops.Value(x, y) - troopsToMove
                                moveHereCounterX.Value(valC, valE) = moveHereCounterX.Value(valC, valE) + troopsToMove


                                ' Both ratios are refreshed so later hexes in the pass see the
                                ' change; a hex with no pressure reads as 999.
                                If temp.Value(x, y) = 0 Then
                                    counter2.Value(x, y) = 999
                                Else
                                    counter2.Value(x, y) = CInt(100 * (troops.Value(x, y) / temp.Value(x, y)))
                                End If
                                If temp.Value(valC, valE) = 0 Then
                                    counter2.Value(valC, valE) = 999
                                Else
                                    counter2.Value(valC, valE) = CInt(100 * ((troops.Value(valC, valE) + moveHereCounterX.Value(valC, valE)) / temp.Value(valC, valE)))
                                End If

                                hasMoved = 1
                            End If
                        End If
                    End If
                Next
            Next
            stepCounter = stepCounter + 1
        Loop While hasMoved > 0 And stepCounter < 5


        ' Arrivals are added only now, so troops that arrived cannot move again within the call,
        ' although a source can send several times as its own count shrinks.
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                troops.Value(x, y) = troops.Value(x, y) + moveHereCounterX.Value(x, y)
            Next
        Next

    End Sub
    ''' <summary>
    ''' Retreats one front. Each front hex moves all its troops to the friendly hex within
    ''' MAX_NUMBER_OF_STEPS that has the lowest supply route value plus troops already sent there,
    ''' if that is below its own route value. Example: with its own route at 6, a hex at route 4
    ''' with 3 incoming scores 7 and is skipped, while a hex at 3 with none is chosen. The search
    ''' does not wrap, and arrivals are added after the loop.
    ''' </summary>
    Public Sub CellularAutomatonFallBack(ByVal front As AIFront, ByVal MAX_NUMBER_OF_STEPS As Integer)
        Dim owner2 As AIMatrix
        Dim temp, counter1, counter2 As AIMatrix
        Dim distanciumFriendly As Single
        Dim x, y, val, valC, valE, f, n, m1, j, i As Integer
        Dim troopsToMove, unr, x3, y3 As Integer
        Dim run As Integer
        Dim value As Integer
        Dim value2 As Integer
        Dim tempLoc As Coordinate
        Dim hasMoved, stepCounter As Integer

        distanciumFriendly = 0.2
        value = 99999

        temp = ai.SetEnemyPressureMatrix(owner, troops, frontline, front.FrontID)
        counter2 = ai.SetRatioInPercentage(troops, temp, frontline, front.FrontID)


        Dim moveHereCounterX As AIMatrix
        moveHereCounterX = New AIMatrix(ai)

        Do
            hasMoved = 0
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight
                    'has to be same front
                    If frontline.Value(x, y) = front.FrontID And owner.Value(x, y) = REGIME_SELF And troops.Value(x, y) > 0 Then

                        If counter2.Value(x, y) < value Then
                            val = friendlySupplyRoute.Value(x, y)

                            valC = -1
                            valE = -1

                            'expanded loop
                            For n = x - MAX_NUMBER_OF_STEPS To x + MAX_NUMBER_OF_STEPS
                                For m1 = y - MAX_NUMBER_OF_STEPS To y + MAX_NUMBER_OF_STEPS
                                    j = n
                                    f = m1


                                    If j >= 0 And f >= 0 And j <= ai.map.MapWidth And f <= ai.map.MapHeight Then
                                        If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(j, f).LandscapeType).AIBlock < 1 Then
                                            i = ai.game.HandyFunctionsObj.Distance(x, y, 0, j, f, 0, 9999) 'This should be some kind of real dist
                                            If i > 0 And i <= MAX_NUMBER_OF_STEPS Then 'if distance is within range
                                                If owner.Value(j, f) = REGIME_SELF Then
                                                    If friendlySupplyRoute.Value(j, f) + moveHereCounterX.Value(j, f) < val And Not (j = x And f = y) Then
                                                        val = friendlySupplyRoute.Value(j, f) + moveHereCounterX.Value(j, f)
                                                        valC = j
                                                        valE = f
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Next

                            If valC > -1 Then
                                troopsToMove = troops.Value(x, y)

                                troops.Value(x, y) = troops.Value(x, y) - troopsToMove
                                If 0 > troops.Value(x, y) Then
                                    troops.Value(x, y) = 0
                                End If

                                moveHereCounterX.Value(valC, valE) = moveHereCounterX.Value(valC, valE) + troopsToMove

                                'get tile ratio
                                If temp.Value(x, y) = 0 Then
                                    counter2.Value(x, y) = 999
                                Else
                                    counter2.Value(x, y) = CInt(100 * (troops.Value(x, y) / temp.Value(x, y)))
                                End If
                                If temp.Value(valC, valE) = 0 Then
                                    counter2.Value(valC, valE) = 999
                                Else
                                    counter2.Value(valC, valE) = CInt(100 * ((troops.Value(valC, valE) + troopsToMove) / temp.Value(valC, valE)))
                                End If
                                hasMoved = 1
                            End If
                        End If
                    End If
                Next
            Next
            stepCounter = stepCounter + 1
        Loop While hasMoved > 0 And stepCounter < MAX_NUMBER_OF_STEPS


        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If 0 > troops.Value(x, y) Then
                    troops.Value(x, y) = 0
                End If
                troops.Value(x, y) = troops.Value(x, y) + moveHereCounterX.Value(x, y)
            Next
        Next

    End Sub
    ''' <summary>
    ''' Enemy spreading: 40% of an enemy hex's troops, at least 5 or all of them when fewer, move to
    ''' the enemy hex within range with the lowest ratio weighted by bottleneck, over up to 20
    ''' passes.
    ''' </summary>
    Public Sub CellularAutomatonEnemySpreadOut(ByVal range As Integer)
        Dim owner2 As AIMatrix
        Dim temp, counter1, counter2 As AIMatrix
        Dim distanciumFriendly As Single
        Dim x, y, val, valC, valE, f, n, m1, j, i As Integer
        Dim troopsToMove, unr, x3, y3 As Integer
        Dim run As Integer
        Dim minKeep As Integer
        Dim value, value2 As Integer
        Dim value2f As Single
        Dim tempLoc As Coordinate
        Dim troopsToMove2 As Integer
        Dim hasMoved, stepCounter As Integer

        distanciumFriendly = 0.4
        minKeep = 5

        counter1 = ai.SetFriendlyPressureMatrix(owner, troops)
        temp = ai.SetRatioForEnemyInPercentage(troops, counter1, owner)

        Dim moveHereCounterX As AIMatrix
        moveHereCounterX = New AIMatrix(ai)
        Do
            hasMoved = 0
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight

                    If owner.Value(x, y) = REGIME_ENEMY And troops.Value(x, y) > 0 Then

                        val = 999999
                        valC = -1
                        valE = -1
                        'expanded loop
                        For n = x - (range + 1) To x + (range + 1)
                            For m1 = y - (range + 1) To y + (range + 1)
                                j = n
                                f = m1

                                If ai.map.MapLoop = True Then
                                    If j < 0 Then j = (ai.map.MapWidth + 1) + j
                                    If j > ai.map.MapWidth Then j = j - ((ai.map.MapWidth + 1))
                                End If

                                If j >= 0 And f >= 0 And j <= ai.map.MapWidth And f <= ai.map.MapHeight Then
                                    If ai.game.Data.LandscapeTypeObj(ai.map.HexObj(j, f).LandscapeType).AIBlock < 1 Then
                                        i = ai.game.HandyFunctionsObj.Distance(x, y, 0, j, f, 0, 9999) 'This should be some kind of real dist

                                        If i > 0 And i <= range Then 'if distance is within range
                                            If owner.Value(j, f) = REGIME_ENEMY And temp.Value(j, f) > 0 Then
                                                ' The bottleneck difference is clamped to ±10 and
                                                ' turned into a divisor of 10 ± difference / 1.25,
                                                ' which lies between 2 and 18, so targets with a
                                                ' higher friendly bottleneck look better. Example: a
                                                ' ratio of 90 with a difference of +5 scores 9000 /
                                                ' 14 = 643, and with -5 it scores 1500.
                                                value2 = friendlyBottleneck.Value(j, f) - friendlyBottleneck.Value(x, y)

                                                If value2 > 10 Then value2 = 10
                                                If value2 < -10 Then value2 = -10
                                                'this value goes upwards. lower = better
                                                value2f = 10

                                                If value2 > 0 Then value2f = value2f + value2 / 1.25F
                                                If value2 < 0 Then value2f = value2f - Math.Abs(value2) / 1.25F

                                                If (temp.Value(j, f) * 100 / (value2f)) < val Then
                                                    val = CInt(temp.Value(j, f) * 100 / (value2f))
                                                    valC = j
                                                    valE = f
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        'allows itself to keep some % of troops.
                        If valC > -1 AndAlso (moveHereCounterX.Value(valC, valE) + CInt(distanciumFriendly * temp.Value(x, y)) < temp.Value(x, y) - CInt(distanciumFriendly * temp.Value(x, y))) Then
                            ' Moves happen only while the troops already sent to the target plus
                            ' 40% of the source's own ratio stay below 60% of that ratio; with a
                            ' ratio of 100, that is until 20 have arrived. Example amounts: 30
                            ' troops send 12, 8 send 5, and 3 send all 3.
                            value = CInt(distanciumFriendly * troops.Value(x, y))
                            If value < minKeep Then
                                If troops.Value(x, y) >= minKeep Then
                                    value = minKeep
                                Else
                                    value = troops.Value(x, y)
                                End If
                            End If
                            ' Troops leave the source at once but arrive only at the end. Both
                            ' affected ratios are then refreshed against the friendly pressure in
                            ' counter1, with no pressure reading as 999.
                            troops.Value(x, y) = troops.Value(x, y) - value
                            moveHereCounterX.Value(valC, valE) = moveHereCounterX.Value(valC, valE) + value

                            'get tile ratio
                            If counter1.Value(x, y) = 0 Then
                                temp.Value(x, y) = 999
                            Else
                                temp.Value(x, y) = CInt(100 * (troops.Value(x, y) / counter1.Value(x, y)))
                            End If
                            If counter1.Value(valC, valE) = 0 Then
                                temp.Value(valC, valE) = 999
                            Else
                                temp.Value(valC, valE) = CInt(100 * ((troops.Value(valC, valE) + moveHereCounterX.Value(valC, valE)) / counter1.Value(valC, valE)))
                            End If
                            hasMoved = 1
                        End If
                    End If
                Next
            Next
            stepCounter = stepCounter + 1
        Loop While hasMoved > 0 And stepCounter < 20

        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                troops.Value(x, y) = troops.Value(x, y) + moveHereCounterX.Value(x, y)
            Next
        Next

    End Sub

End Class
