' Scores the threat of enemy counterattacks against hexes the current side is about to hold: hexes
' that units of OpGroup plan to move to (TempX/TempY), and hexes in tArea 2 where other own units
' stand. For each such hex it traces every enemy from EnemyMatrixUnit back along
' EnemyMatrixCameFrom to see whether a planned friendly position sits on its route. It then
' compares the compressed enemy attack power against the prognosed defence, turns the ratio into
' points and sums them over all hexes. It makes two passes over the hexes and then cuts the total
' for enemy units counted in several counterattacks. MoveMatrixUnit, EnemyMatrix and
' EnemyMatrixCameFrom must already be filled for the current MoveMatrixCounter and
' EnemyMatrixCounter. The function overwrites the shared ptemp, ptemp2, ptempb, TempCounterOwner
' and CounterAttackPossible arrays, and the enemies' TempX, TempY and TempSlot.
Option Strict Off
Option Explicit On
Imports System.Math
Partial Public Class NewAIClass
    Public game As GameClass
    ''' <summary>
    ''' AI group whose planned destinations (TempX/TempY) are scored as slot-1 targets.
    ''' </summary>
    Public OpGroup As Integer
    Public MoveMatrixCounter As Integer
    ''' <summary>
    ''' Number of rows in EnemyMatrixUnit and EnemyMatrix; the enemy loop reads them from index 1 up
    ''' to this value.
    ''' </summary>
    Public EnemyMatrixCounter As Integer

    ''' <summary>
    ''' Counterattack thresholds are 50 to 66 percent of this value, and the 0 to 100 base score is
    ''' compared against them.
    ''' </summary>
    Public ATTACK_MINIMUM_ACTUAL_ATTACK As Integer '500 requires much higher threat to attack

    ''''*** New role system
    Public Const ROLEARMOUR As Integer = 10
    Public Const ROLEPARATROOP As Integer = 11
    Public Const ROLEAA As Integer = 12
    Public Const ROLEFIGHTER As Integer = 13
    Public Const ROLETACTICALBOMBER As Integer = 14
    Public Const ROLESTRATEGICBOMBER As Integer = 15

    Public Function GetCounterAttackScore(ByRef tempMove As SimpleList, ByVal makelog As Boolean) As Integer
        Dim AttackScore As Integer
        Dim THRESHOLD As Integer
        Dim DefScore As Integer
        Dim mypower As Integer
        Dim enpower As Integer
        Dim blockedpower As Integer
        Dim blockscore As Integer
        Dim reachlimit As Integer
        Dim reduce As Integer
        Dim temp As Integer
        Dim n As Integer
        Dim xpos As Integer
        Dim ypos As Integer
        Dim x As Integer
        Dim changed As Single
        Dim slot As Integer
        Dim uindex As Integer
        Dim tempcoord As sCoordinate
        Dim tempc As Coordinate
        Dim counter2 As Integer
        Dim enemydefscore As Integer
        Dim unitdefscore As Integer
        Dim counter As Integer
        Dim tempcounter As Integer
        ' Per unit, how many above-threshold counterattacks listed it in TempUnitList, summed over
        ' both passes; the final reduction uses it.
        Dim counted(game.Data.UnitCounter) As Integer
        Dim reduction As Integer
        Dim avg, old As Single
        Dim actualset As Integer
        ' Per unit, the summed excess of the target's enemy stack score over RuleVar(30) across
        ' the counterattacks it took part in.
        Dim actualdef(game.Data.UnitCounter) As Integer
        ' Holds the pass number in which a hex was last scored. Because it is local, it starts at
        ' zero on each call, so each hex is scored at most once per pass.
        Dim trackedcounter(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
        Dim totpriority As Integer
        Dim actualtotal As Integer
        Dim totalpower As Integer
        Dim LAVNP As Integer

        ' counter2 is the pass number, 1 or 2. The second pass halves the points and changes which
        ' friendly hexes count as blocking.
        GetCounterAttackScore = 0
        counter2 = 1
        Do
            For n = 0 To game.Data.UnitCounter
                ptempb(n) = False
            Next

            Dim lasthq As Integer = GetGroupHQ(OpGroup)

            For xpos = 0 To game.Data.MapObj(0).MapWidth
                For ypos = 0 To game.Data.MapObj(0).MapHeight
                    ptemp(xpos, ypos) = 0
                    ptemp2(xpos, ypos) = 0
                Next ypos
            Next xpos

            If makelog Then AddLog("Enemy Counter Attacks")

            ' Enemy units start each pass with no assigned attack hex (TempX = -1), so the loop
            ' below can record a fresh one.
            For n = 0 To game.Data.UnitCounter
                If GetRegime(game.Data.UnitObj(n).Regime) <> GetGameDataTurn() Then
                    game.Data.UnitObj(n).TempX = -1
                    game.Data.UnitObj(n).TempY = -1
                    game.Data.UnitObj(n).DidAttack = False
                End If
            Next n

            ' TempCounterOwner is restored from TempOwner at the start of each pass, so hexes
            ' flipped during one pass start the next pass unflipped. A ptemp value of -1 means no
            ' planned friendly unit on that hex.
            For xpos = 0 To game.Data.MapObj(0).MapWidth
                For ypos = 0 To game.Data.MapObj(0).MapHeight
                    TempCounterOwner(xpos, ypos) = TempOwner(xpos, ypos)
                    ptemp(xpos, ypos) = -1
                Next
            Next

            ' Maps each planned friendly position to its unit index; a unit with TempX = -1 is
            ' placed at its current hex. If two units share a hex, the later one wins.
            For counter = 1 To MoveMatrixCounter
                uindex = MoveMatrixUnit(counter)
                xpos = game.Data.UnitObj(uindex).TempX
                ypos = game.Data.UnitObj(uindex).TempY
                If xpos = -1 Then
                    xpos = game.Data.UnitObj(uindex).X
                    ypos = game.Data.UnitObj(uindex).Y
                End If
                ptemp(xpos, ypos) = uindex
            Next

            For uindex = 0 To game.Data.UnitCounter
                slot = 0
                counter = uindex
                ' Only units of the side to move whose PreDef is -1 can be targets.
                If game.Data.UnitObj(counter).Regime = game.Data.Turn And game.Data.UnitObj(counter).PreDef = -1 Then
                    If game.Data.UnitObj(counter).AIGroup = OpGroup Then
                        slot = 1
                        xpos = game.Data.UnitObj(counter).TempX
                        ypos = game.Data.UnitObj(counter).TempY
                    ElseIf game.Data.UnitObj(counter).X > -1 Then
                        If ptemp2(game.Data.UnitObj(counter).X, game.Data.UnitObj(counter).Y) < 1 Then
                            If tArea(game.Data.UnitObj(counter).X, game.Data.UnitObj(counter).Y) = 2 Then
                                slot = 2
                                xpos = -1
                            End If
                        End If
                    End If

                    If slot >= 1 Then
                        ' Marks the unit's actual hex as handled, so no further slot-2 unit there
                        ' is scored again in this pass.
                        ptemp2(game.Data.UnitObj(counter).X, game.Data.UnitObj(counter).Y) = 1

                        If xpos = -1 Then
                            xpos = game.Data.UnitObj(counter).X
                            ypos = game.Data.UnitObj(counter).Y
                        End If

                        enpower = 0
                        mypower = 0
                        blockedpower = 0

                        For n = 0 To game.Data.UnitCounter
                            ptempb(n) = False
                        Next

                        If xpos > -1 And ypos > -1 Then
                            ' trackedcounter below counter2 means the hex has not yet been scored
                            ' in this pass.
                            If trackedcounter(xpos, ypos) < counter2 Then
                                For n = 1 To EnemyMatrixCounter
                                    temp = EnemyMatrixUnit(n)
                                    game.Data.UnitObj(temp).TempX = -1
                                    game.Data.UnitObj(temp).TempY = -1
                                    game.Data.UnitObj(temp).TempSlot = -1
                                    blockscore = 0
                                    reduce = 0
                                    ' Reach limit for this enemy. For example, an average of 50
                                    ' gives 80 when SupplyConsume is above 80 (capped at 120), and
                                    ' 50 otherwise (never below 10).
                                    If game.Data.UnitObj(temp).SupplyConsume > 80 Then
                                        reachlimit = Min(120, game.HandyFunctionsObj.GetAverageRdn(temp) + 30)
                                    Else
                                        reachlimit = Max(10, game.HandyFunctionsObj.GetAverageRdn(temp))
                                    End If

                                    ' EnemyMatrix holds this enemy's movement value to the target
                                    ' hex; enemies beyond their reach limit add nothing.
                                    If EnemyMatrix(n, xpos, ypos) <= reachlimit Then
                                        reduce = 1
                                        tempc.x = xpos
                                        tempc.y = ypos
                                        tempc.onmap = True
                                        ' For units that pass HasUnitAirSF, reduce becomes 0, so
                                        ' the path walk is skipped and they are left out of this
                                        ' hex's tally.
                                        If game.HandyFunctionsObj.HasUnitAirSF(temp, False, False, False) Then reduce = 0
                                        ' Walks back from the target toward the enemy's own hex,
                                        ' one EnemyMatrixCameFrom step at a time. The walk stops
                                        ' on reaching the enemy, on an off-map predecessor (reduce
                                        ' stays 0), or on a first blocker.
                                        Do Until tempc.x = game.Data.UnitObj(temp).X And tempc.y = game.Data.UnitObj(temp).Y Or reduce = 0
                                            reduce = 0
                                            If EnemyMatrixCameFrom(n, tempc.x, tempc.y).onmap = True Then
                                                tempcoord = EnemyMatrixCameFrom(n, tempc.x, tempc.y)
                                                tempc.x = tempcoord.x
                                                tempc.y = tempcoord.y
                                                tempc.onmap = tempcoord.onmap
                                                reduce = 1
                                                tempcounter = ptemp(tempc.x, tempc.y)
                                                ' A planned friendly unit on the route blocks. In
                                                ' pass 2 it is ignored when its hex's
                                                ' TempCounterOwner maps to the current turn's
                                                ' regime.
                                                If tempcounter > -1 And Not (counter2 = 2 And GetRegime(TempCounterOwner(tempc.x, tempc.y)) = GetGameDataTurn()) Then
                                                    blockedpower = blockedpower + game.Data.UnitObj(temp).TempUnitPower
                                                    ' Each blocking unit adds its defence only once per
                                                    ' target hex. A blocker already counted does not
                                                    ' stop the walk, but it still adds the enemy's power
                                                    ' to blockedpower.
                                                    If Not ptempb(tempcounter) Then
                                                        blockscore = blockscore + GetPrognosedAndRealDefendingPowerPointsOn(tempc.x, tempc.y, True, True)
                                                        ptempb(tempcounter) = True
                                                        Exit Do
                                                    End If
                                                End If
                                            Else
                                                ' With no predecessor, reduce stays 0, so this enemy
                                                ' is not counted.
                                                tempc.onmap = False
                                                tempc.x = -1
                                            End If
                                        Loop
                                    End If
                                    ' Counted enemies get their attack hex (the step just before
                                    ' the target) and their EnemyMatrix row. mypower sums the
                                    ' reaching enemy power and enpower sums the blocker defence.
                                    If reduce = 1 Then
                                        tempcoord = EnemyMatrixCameFrom(n, xpos, ypos)
                                        tempc.x = tempcoord.x
                                        tempc.y = tempcoord.y
                                        tempc.onmap = tempcoord.onmap
                                        game.Data.UnitObj(temp).TempX = tempc.x
                                        game.Data.UnitObj(temp).TempY = tempc.y
                                        game.Data.UnitObj(temp).TempSlot = n
                                        enpower = enpower + blockscore
                                        mypower = mypower + game.Data.UnitObj(temp).TempUnitPower
                                    End If
                                Next

                                actualtotal = GetPrognosedEnemyLandAttackPowerPointsOn(xpos, ypos, False, True, True)

                                enemydefscore = GetPrognosedEnemyStackPointsOn(xpos, ypos, False, True)
                                If makelog Then
                                    AddLog("Tot enemy power on " + game.Data.UnitObj(uindex).Name + "  = " + Str(actualtotal) + ", block: " + Str(enpower))
                                End If
                                ' Tiered diminishing returns on raw enemy attack. For example, 500
                                ' becomes 100 + 400 * 0.75 = 400 at the first tier and 250 + 150 *
                                ' 0.66 = 349 at the second, then stays 349.
                                If actualtotal > 100 Then actualtotal = 100 + (actualtotal - 100) * 0.75
                                If actualtotal > 250 Then actualtotal = 250 + (actualtotal - 250) * 0.66
                                If actualtotal > 500 Then actualtotal = 500 + (actualtotal - 500) * 0.5
                                If actualtotal > 700 Then actualtotal = 700 + (actualtotal - 700) * 0.5
                                If actualtotal > 900 Then actualtotal = 900 + (actualtotal - 900) * 0.5
                                If actualtotal > 1300 Then actualtotal = 1300 + (actualtotal - 1300) * 0.45
                                If actualtotal > 1700 Then actualtotal = 1700 + (actualtotal - 1700) * 0.4

                                If FrontlineArea(xpos, ypos) = 2 Then
                                    enemydefscore = enemydefscore / 1.5
                                    actualtotal = actualtotal * 1
                                End If

                                ' An enemy stack heavier than 1.33 * RuleVar(30) divides the
                                ' attack by that excess. With RuleVar(30) = 100, a score of 266
                                ' halves it.
                                If enemydefscore > game.Data.RuleVar(30) * 1.33 Then
                                    actualtotal = actualtotal / (enemydefscore / (game.Data.RuleVar(30) * 1.33))
                                End If

                                ' More than 12 entries in TempUnitList scales the attack up in
                                ' proportion.
                                If Not IsNothing(game.EditObj.TempUnitList) Then
                                    If game.EditObj.TempUnitList.counter > 12 Then
                                        actualtotal = actualtotal * (game.EditObj.TempUnitList.counter / 12)
                                    End If
                                End If

                                ' The blocked share of the attack loses five times the blocker
                                ' defence (not below 0); the unblocked share counts in full. For
                                ' example, total 200, mypower 100, blockedpower 40 and enpower 10
                                ' give 80 - 50 = 30, plus 120, for 150. When mypower is 0 this
                                ' branch is skipped, which avoids dividing by zero.
                                If mypower > blockedpower Then
                                    AttackScore = CInt(actualtotal * (blockedpower / mypower)) - (enpower * 5)
                                    If 0 > AttackScore Then AttackScore = 0
                                    AttackScore = AttackScore + CInt(actualtotal * ((mypower - blockedpower) / mypower))
                                Else
                                    AttackScore = actualtotal - (enpower * 5)
                                End If
                                If 0 > AttackScore Then AttackScore = 0

                                DefScore = 0
                                LAVNP = 0
                                actualset = 0
                                ' Slot-2 targets use the hex's whole prognosed defence. Slot-1
                                ' targets add up the planned units on the hex, plus the units
                                ' already defending there.
                                If slot = 2 Then
                                    DefScore = GetPrognosedDefendingPowerPointsOn(xpos, ypos, True, True, -1, True)
                                    LAVNP = DefScore
                                Else
                                    For n = 0 To MoveMatrixCounter
                                        counter = MoveMatrixUnit(n)
                                        unitdefscore = 0
                                        enpower = 0
                                        ' Categories 2, 3 and 5 are scored with the fourth
                                        ' argument True, the others with False. LAVNP sums the
                                        ' scores made with the third argument False.
                                        If game.Data.UnitObj(counter).TempX = xpos And game.Data.UnitObj(counter).TempY = ypos Then
                                            If game.Data.UnitObj(counter).TempCategory = 2 Or game.Data.UnitObj(counter).TempCategory = 5 Or game.Data.UnitObj(counter).TempCategory = 3 Then
                                                unitdefscore = GetPrognosedDefendingPowerPointsOn(xpos, ypos, True, True, counter, True)
                                                enpower = GetPrognosedDefendingPowerPointsOn(xpos, ypos, False, True, counter, True)
                                            Else
                                                unitdefscore = GetPrognosedDefendingPowerPointsOn(xpos, ypos, True, False, counter, True)
                                                enpower = GetPrognosedDefendingPowerPointsOn(xpos, ypos, False, False, counter, True)
                                            End If
                                            mypower = GetPrognosedDefendingPowerPointsOn(xpos, ypos, False, True, counter, True)

                                            ' When the unit's own defence does not exceed enpower,
                                            ' its score is blended toward a fraction k of itself
                                            ' by r = mypower / enpower. For example, category 3
                                            ' with score 100 and r = 0.4 gives 60 + 2 = 62. An HQ
                                            ' in category 2, 4 or 5 is blended twice.
                                            If mypower <= enpower And enpower > 0 Then
                                                If game.Data.UnitObj(counter).IsHQ = True Then
                                                    unitdefscore = unitdefscore * (1 - (mypower / enpower)) + 0.2 * unitdefscore * (mypower / enpower)
                                                End If
                                                If game.Data.UnitObj(counter).TempCategory = 2 Then
                                                    unitdefscore = unitdefscore * (1 - (mypower / enpower)) + 0.1 * unitdefscore * (mypower / enpower)
                                                End If
                                                If game.Data.UnitObj(counter).TempCategory = 5 Then
                                                    unitdefscore = unitdefscore * (1 - (mypower / enpower)) + 0.1 * unitdefscore * (mypower / enpower)
                                                End If
                                                If game.Data.UnitObj(counter).TempCategory = 4 Then
                                                    unitdefscore = unitdefscore * (1 - (mypower / enpower)) + 0.2 * unitdefscore * (mypower / enpower)
                                                End If
                                                If game.Data.UnitObj(counter).TempCategory = 3 Then
                                                    unitdefscore = unitdefscore * (1 - (mypower / enpower)) + 0.05 * unitdefscore * (mypower / enpower)
                                                End If
                                            End If
                                        End If
                                        ' Only units on the target hex can have a positive score
                                        ' here, so actualset totals their TempUnitPower for the
                                        ' bonus shares below.
                                        If unitdefscore > 0 Then actualset = actualset + game.Data.UnitObj(counter).TempUnitPower

                                        DefScore = DefScore + unitdefscore
                                        LAVNP = LAVNP + enpower
                                    Next

                                    ' Units already on the hex whose AIDefend matches
                                    ' AreaMatrixNarrow, and that are not in OpGroup, add to the
                                    ' defence.
                                    For n = 0 To game.Data.MapObj(0).HexObj(xpos, ypos).UnitCounter
                                        x = game.Data.MapObj(0).HexObj(xpos, ypos).UnitList(n)
                                        If game.Data.UnitObj(x).AIDefend = AreaMatrixNarrow(xpos, ypos) And game.Data.UnitObj(x).AIGroup <> OpGroup Then
                                            unitdefscore = GetPrognosedDefendingPowerPointsOn(xpos, ypos, True, True, x, True)

                                            enpower = GetPrognosedDefendingPowerPointsOn(xpos, ypos, False, True, x, True)

                                            DefScore = DefScore + unitdefscore
                                            LAVNP = LAVNP + enpower
                                        End If
                                    Next
                                End If

                                ' avg is LAVNP / DefScore when that exceeds 1, with values above 3
                                ' compressed; for example, 6 becomes 2 + Sqrt(4) = 4. Setting
                                ' DefScore to at least 1 prevents division by zero.
                                avg = 1
                                If DefScore = 0 Then DefScore = 1
                                If LAVNP > DefScore Then avg = LAVNP / DefScore
                                If avg > 3 Then avg = 2 + Sqrt(avg - 2)

                                ' Base points, from 0 to 100; for example, attack 150 against
                                ' defence 100 gives 1.5 * 20 = 30.
                                tempcounter = Min(5, (AttackScore / DefScore)) * 20

                                ' Bottleneck and frontline hexes get lower thresholds, so they
                                ' qualify more easily.
                                If BottleNeckMatrix(xpos, ypos) > STRATEGY_MOVEDIVIDER Then
                                    THRESHOLD = ATTACK_MINIMUM_ACTUAL_ATTACK * 0.5
                                ElseIf BottleNeckMatrix(xpos, ypos) > 5 Then
                                    THRESHOLD = ATTACK_MINIMUM_ACTUAL_ATTACK * 0.55
                                ElseIf FrontlineArea(xpos, ypos) = 2 Then
                                    THRESHOLD = ATTACK_MINIMUM_ACTUAL_ATTACK * 0.6
                                Else
                                    THRESHOLD = ATTACK_MINIMUM_ACTUAL_ATTACK * 0.66
                                End If

                                If tempcounter >= THRESHOLD Then
                                    ' RuleVar(30) is briefly held in totpriority as the stack
                                    ' level above which enemydefscore is charged to each
                                    ' participating unit.
                                    totpriority = game.Data.RuleVar(30)
                                    For n = 0 To game.EditObj.TempUnitList.counter
                                        x = game.EditObj.TempUnitList.unr(n)
                                        If x > -1 Then
                                            counted(x) = counted(x) + 1
                                            If enemydefscore > totpriority Then
                                                actualdef(x) = actualdef(x) + (enemydefscore - totpriority)
                                            End If
                                        End If
                                    Next

                                    ' A clear margin over the threshold (1.25 to 1.7 times, by hex
                                    ' type) marks the hex as taken by the regime of temp, the last
                                    ' unit visited in the enemy loop.
                                    If BottleNeckMatrix(xpos, ypos) > STRATEGY_MOVEDIVIDER Then
                                        If tempcounter >= CInt(THRESHOLD * 1.25) Then
                                            TempCounterOwner(xpos, ypos) = game.Data.UnitObj(temp).Regime
                                        End If
                                    ElseIf BottleNeckMatrix(xpos, ypos) > 5 Then
                                        If tempcounter >= CInt(THRESHOLD * 1.4) Then
                                            TempCounterOwner(xpos, ypos) = game.Data.UnitObj(temp).Regime
                                        End If
                                    ElseIf FrontlineArea(xpos, ypos) = 2 Then
                                        If tempcounter >= CInt(THRESHOLD * 1.55) Then
                                            TempCounterOwner(xpos, ypos) = game.Data.UnitObj(temp).Regime
                                        End If
                                    Else
                                        If tempcounter >= CInt(THRESHOLD * 1.7) Then
                                            TempCounterOwner(xpos, ypos) = game.Data.UnitObj(temp).Regime
                                        End If
                                    End If

                                    ' Each planned unit on the hex raises the points by its share
                                    ' of actualset, times 8 for an HQ, 4 for category 2, 4 or 5,
                                    ' and 12 for category 3. The raises compound; for example, 60
                                    ' with an HQ holding half the power becomes 60 + 240 = 300.
                                    If actualset > 0 Then
                                        For n = 0 To MoveMatrixCounter
                                            counter = MoveMatrixUnit(n)
                                            If game.Data.UnitObj(counter).TempX = xpos And game.Data.UnitObj(counter).TempY = ypos Then
                                                If game.Data.UnitObj(counter).IsHQ = True Then
                                                    tempcounter = tempcounter + CInt(tempcounter * 8 * (game.Data.UnitObj(counter).TempUnitPower / actualset))
                                                End If
                                                If game.Data.UnitObj(counter).TempCategory = 2 Then
                                                    tempcounter = tempcounter + CInt(tempcounter * 4 * (game.Data.UnitObj(counter).TempUnitPower / actualset))
                                                End If
                                                If game.Data.UnitObj(counter).TempCategory = 5 Then
                                                    tempcounter = tempcounter + CInt(tempcounter * 4 * (game.Data.UnitObj(counter).TempUnitPower / actualset))
                                                End If
                                                If game.Data.UnitObj(counter).TempCategory = 4 Then
                                                    tempcounter = tempcounter + CInt(tempcounter * 4 * (game.Data.UnitObj(counter).TempUnitPower / actualset))
                                                End If
                                                If game.Data.UnitObj(counter).TempCategory = 3 Then
                                                    tempcounter = tempcounter + CInt(tempcounter * 12 * (game.Data.UnitObj(counter).TempUnitPower / actualset))
                                                End If
                                            End If
                                        Next
                                    End If
                                    If counter2 = 2 Then tempcounter = tempcounter / 2
                                    tempcounter = tempcounter * avg

                                    ' Targets with more raw defence than 80 (or RuleVar(384) when
                                    ' positive) scale the points by that ratio; for example, 160
                                    ' against 80 doubles them.
                                    x = GetPrognosedDefendingPowerPointsOnOnlyPower(xpos, ypos)
                                    totpriority = 80
                                    If game.Data.RuleVar(384) > 0 Then totpriority = game.Data.RuleVar(384)
                                    If x > totpriority Then
                                        tempcounter = tempcounter * (x / totpriority)
                                        If makelog Then AddLog("Large Target Bonus. " + Str(100 * (x / totpriority) - 100) + "% extra pts!")
                                    End If

                                    ' Points are scaled by Sqrt(Min(25, B / 5)). A bottleneck
                                    ' value of 45 triples them, the cap gives at most 5 times, and
                                    ' values under 5 shrink them.
                                    If BottleNeckMatrix(xpos, ypos) > 0 Then
                                        tempcounter = tempcounter * Sqrt(Min(25, (BottleNeckMatrix(xpos, ypos) / 5)))
                                        If makelog Then AddLog("Multiply pts by: " + Sqrt(Min(100, BottleNeckMatrix(xpos, ypos) / 3)).ToString + " to make these more profitable to avoid .... Bottleneck Matrix Score was = " + BottleNeckMatrix(xpos, ypos).ToString)
                                    End If

                                    If makelog Then AddLog("EASY ROUTE Counterattack on <" + Str(xpos) + "," + Str(ypos) + ">.  With att = " + Str(AttackScore) + " vs def = " + Str(DefScore) + ". Basicstack= " + enemydefscore.ToString + "... Is " + Str(tempcounter) + " points. ")
                                    ' DidAttack is cleared for the listed units only when logging
                                    ' is on.
                                    If makelog And game.EditObj.TempUnitList.counter > -1 Then
                                        For n = 0 To game.EditObj.TempUnitList.counter
                                            game.Data.UnitObj(game.EditObj.TempUnitList.unr(n)).DidAttack = False
                                            AddLog("-WITH " + game.Data.UnitObj(game.EditObj.TempUnitList.unr(n)).Name)
                                        Next
                                    End If
                                    ' CounterAttackPossible stores the points as a percentage of
                                    ' THRESHOLD; for example, 30 against 60 stores 50.
                                    GetCounterAttackScore = GetCounterAttackScore + tempcounter
                                    CounterAttackPossible(xpos, ypos) = 100 * (tempcounter / THRESHOLD)
                                    trackedcounter(xpos, ypos) = counter2
                                Else
                                    ' Below the threshold, the hex still records its ratio and is
                                    ' marked as scored for this pass, but it adds nothing to the
                                    ' total.
                                    If makelog Then AddLog("NO easy counterattack on <" + Str(xpos) + "," + Str(ypos) + ">.  With att = " + Str(AttackScore) + " vs def = " + Str(DefScore) + ". Basicstack= " + enemydefscore.ToString + ". Is " + Str(tempcounter) + " points. (tscore=" + Str(GetTscore(xpos, ypos, -1, False, False)) + ")")
                                    CounterAttackPossible(xpos, ypos) = 100 * (tempcounter / THRESHOLD)
                                    trackedcounter(xpos, ypos) = counter2
                                    If Not IsNothing(game.EditObj.TempUnitList) Then
                                        If makelog And game.EditObj.TempUnitList.counter > -1 Then
                                            For n = 0 To game.EditObj.TempUnitList.counter
                                                If game.EditObj.TempUnitList.unr(n) <= game.Data.UnitCounter Then
                                                    game.Data.UnitObj(game.EditObj.TempUnitList.unr(n)).DidAttack = False
                                                    AddLog("-WITH " + game.Data.UnitObj(game.EditObj.TempUnitList.unr(n)).Name)
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' trackedcounter keeps the value 1 for hexes scored in pass 1, so pass 2 scores them
            ' again.
            counter2 = counter2 + 1
        Loop Until counter2 > 2
        ' totalpower is the summed TempUnitPower of every enemy that joined at least one counted
        ' counterattack.
        For x = 0 To game.Data.UnitCounter
            If 0 < counted(x) Then
                totalpower = totalpower + game.Data.UnitObj(x).TempUnitPower
            End If
        Next
        If makelog Then AddLog("Counterattack score before reduction = " + Str(GetCounterAttackScore))
        ' Each enemy counted more than once removes its power share of the running total, divided
        ' by its count and by a defence factor. For example, a score of 1000, share 0.25, count 2
        ' and actualdef 100 give 1000 * 0.25 * 0.5 / 1.5, about 83. Later reductions use the
        ' already reduced total.
        For x = 0 To game.Data.UnitCounter
            If counted(x) > 1 Then
                old = game.Data.UnitObj(x).TempUnitPower / totalpower
                changed = 1 / counted(x)
                avg = (actualdef(x) / counted(x) + 100) / 100
                reduction = GetCounterAttackScore * old * changed / avg
                ' Each qualifying unit removes at least 1 point, and the total never goes below 0.
                If 0 = reduction Then reduction = 1
                If makelog Then AddLog("Reduction for " + game.Data.UnitObj(x).Name + " " + Str(reduction))
                GetCounterAttackScore = GetCounterAttackScore - reduction
                If 0 > GetCounterAttackScore Then GetCounterAttackScore = 0
            End If
        Next
        If makelog Then AddLog("Counterattack score FINAL = " + Str(GetCounterAttackScore))
    End Function

End Class
