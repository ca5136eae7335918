' Searches for the turn's best strategy, in which each corps gets a chain of five target areas and
' a stance, and leaves the result in BestStrategy. Areas fall into area groups that are merged
' round by round. In each round, every group runs a step loop that builds a candidate from random
' chains, HQ orders, the previous round's answer or a mutated stored candidate. The loop scores
' each candidate with GetStrategyScore and keeps a trimmed history. Each group's best joins the
' round's scorelist entry, which seeds the next round. A systematic pass then tunes the chains
' slot by slot and picks strategic corps.
Partial Public Class NewAIClass

    Sub FindBestStrategy(ByVal alllog As Boolean, ByVal OnlyOneRound As Boolean)
        Dim score As Integer
        Dim ROUNDSCOUNTER As Integer

        Dim stepcounter As Integer
        Dim maxstepcounter As Integer
        Dim sc As Integer
        Dim bestscore As Integer
        Dim targetarea As Integer
        Dim wararea As Integer
        Dim wararea2 As Integer
        Dim wararea3 As Integer
        Dim wararea4 As Integer
        Dim mp As Integer
        Dim referid As Integer
        Dim zz As Integer
        Dim eventtype As Integer
        Dim forcerandom As Integer
        Dim topref As Integer
        Dim topmove As Integer
        Dim string1 As Integer
        Dim string3 As Integer
        Dim randomhq As Integer
        Dim topcounter As Integer
        Dim historyarea As Integer
        Dim tempresult As Integer
        ' Indexed by AreaGroupRound. After each area group's search, its best strategy is appended
        ' to the current round's list, so one round's list ends up holding the moves of every
        ' group. Step 1 of the next round reads those moves back by corps id, and the final
        ' BestStrategy is copied from the last round's list. The array has 100 slots, so the round
        ' number must stay at 99 or below.
        Dim scorelist(99) As SimpleList
        ReDim Preserve AreaIsHistoricalArea(AreaCount)
        Dim reffensharrow As Integer
        Dim strategicinvasionlevel As Integer
        Dim strategicdefenselevel As Integer
        Dim zz2 As Integer
        Dim movesexamined As Integer
        Dim randomnumber As Integer
        Dim factor As Single
        Dim factor2 As Single
        ' Holds a route from GetAreaToAreaPath. The code treats Counter as the last index, with -1
        ' meaning no route, and reads the route's areas from Id(0) onward.
        Dim arrowpath As SimpleList
        Dim group111 As SimpleList
        Dim corpscounter As Integer
        Dim historycounter As Integer
        Dim listnr As Integer
        Dim scorepoints As Integer
        Dim maxarrows As Integer
        Dim movesize As Integer
        ' Holds the strategic marks that went with the best score found so far in the systematic
        ' pass. Trials may start from these marks, and CorpsStrategic is restored from them at the
        ' end.
        Dim old_arrowstrategic() As Boolean

        ' Seeds the VB Rnd generator from turn, round and map width, so the Rnd draws below repeat
        ' for the same game state. The Random objects created later are seeded separately from
        ' similar values. The doubled plus is a unary plus and adds nothing.
        Randomize(Game.Data.Turn + Game.Data.Round + +Game.Data.MapObj(0).MapWidth)

        Dim initialareagroup As Integer = 1
        ' Starting at 0 makes the outer loop run at least once, even when only one area group
        ' exists.
        AreaGroupRound = 0

        If alllog = True Then
            AddLog("")
            AddLog("FIND STRATEGY")
            AddLog("")
        End If

        ' The loop below reads AreaGroupCount and AreaGroup, so both setup calls have to run
        ' first.
        SetFindBestStrategyStuff(alllog)
        SetInitialAreaGroups(alllog)
        ' With zero groups the user is warned, but execution continues: the outer loop still runs
        ' one round, and its group loop runs zero times.
        If AreaGroupCount = 0 Then
            MsgBox("No areas definied. See rulevar 267. This will probably result in crash of DC1 AI", MsgBoxStyle.OkOnly, "Kims message")
        End If
        If FullLog = True Then WriteLog("10_FindBestStrategy_01_setup")
        LogCounter = -1

        ' Each pass is one area-group round. Rounds continue until merging leaves a single group,
        ' and the first pass always runs because AreaGroupRound starts at 0. With OnlyOneRound
        ' set, the loop stops after round 1 even if several groups remain.
        Do While AreaGroupCount > 1 Or AreaGroupRound = 0
            If AreaGroupRound = 1 And OnlyOneRound = True Then Exit Do
            AreaGroupRound += 1
            scorelist(AreaGroupRound) = New SimpleList
            ' From round 2 on, groups are merged before searching. A regime with a ProdBonus under
            ' 100 merges a second time in the same round when more than one group is still left,
            ' so it reaches a single group in fewer rounds. A bonus of 100 or more jumps to label2
            ' and skips the second merge.
            If AreaGroupRound > 1 Then
                MergeAreaGroups()
                If Game.Data.RegimeObj(Game.Data.Turn).ProdBonus >= 250 Then GoTo label2
                If Game.Data.RegimeObj(Game.Data.Turn).ProdBonus >= 100 Then GoTo label2
                If AreaGroupCount > 1 Then
                    MergeAreaGroups()
                End If
            End If
label2:
            ' Sets how many systematic passes run after the search: 4 for a ProdBonus of 250 or
            ' more, 3 for 100 to 249, otherwise 2. For example, a bonus of 120 fails the first
            ' test, passes the second and gives 3. The value is recomputed every round, but only
            ' the last one is used.
            If Game.Data.RegimeObj(Game.Data.Turn).ProdBonus >= 250 Then strategicinvasionlevel = 4 Else If Game.Data.RegimeObj(Game.Data.Turn).ProdBonus >= 100 Then strategicinvasionlevel = 3 Else strategicinvasionlevel = 2

            ' CurrentAreaGroup is a class field rather than a local, so its value stays visible
            ' outside this loop. The For loop leaves it at AreaGroupCount + 1, which is why it is
            ' set back to 1 later.
            For CurrentAreaGroup = 1 To AreaGroupCount
                SetAreaExtraVP(alllog)
                ' Per-group state is reset here: the target array, the best strategy and the
                ' history of scored candidates. HistoryMove gets 9000 slots and each step uses the
                ' next one, so a group's step budget has to fit within that size.
                ReDim TempGroupTarget(GroupCounter)
                ReDim Preserve CorpsLoc(GroupCounter)
                stepcounter = 0
                BestStrategy = Nothing
                ReDim HistoryMove(8999)
                HistoryMoveCounter = 0
                HistoryScoreList = New SimpleList

                ' Each group gets its own generator, seeded from the group number, turn, round and
                ' map size, so rerunning the same game state draws the same sequence. The mutation
                ' branch replaces r with a new seed, and the replacement stays in use for the rest
                ' of this group.
                Dim r As New Random(CurrentAreaGroup * STRATEGY_MOVEDIVIDER + Game.Data.Round * 1000 + Game.Data.Turn + Game.Data.MapObj(0).MapWidth + Game.Data.MapObj(0).MapHeight)

                ' bestscore starts far below any expected score, so the first scored candidate
                ' becomes the best. zz and zz2 start at 99999 as sentinels: zz2 drives the single
                ' stay-put step, and zz records the step of the last event-driven corps.
                bestscore = -999999
                OpGroup = -1
                zz = 99999
                zz2 = 99999
                ' The move budget is split evenly between groups and halved for a defender. CInt
                ' rounds halves to even, so 1000 moves over 3 groups gives 333, and a defender
                ' then gets CInt(166.5) = 166.
                maxstepcounter = CInt(DIFFICULTY_LEVEL_STRATEGY_MOVES / AreaGroupCount)

                If Attacker = False Then maxstepcounter = CInt(maxstepcounter / 2)

                ' Counts the corps starting in this group. The mutation branch uses this count to
                ' make copying a whole stored move more likely when the group has many corps.
                movesexamined = 0
                For corpscounter = 0 To GroupCounter
                    If AreaGroup(CorpsStartLoc(corpscounter)) = CurrentAreaGroup Then movesexamined = movesexamined + 1
                Next corpscounter
                If alllog = True Then AddLog("AREAGROUP ROUND " + AreaGroupRound.ToString + ", AREAGROUP " + Str(CurrentAreaGroup))
                ' Counts group searches across all rounds and is never reset; it only labels the
                ' progress text.
                ROUNDSCOUNTER = ROUNDSCOUNTER + 1
                ' stepcounter is raised before any candidate is built, so the branch tests below
                ' see steps 1 to maxstepcounter.
                Do While stepcounter < maxstepcounter
                    If alllog = True Then AddLog("")
                    If alllog = True Then AddLog("Step: " + stepcounter.ToString + " of " + maxstepcounter.ToString)
                    ' This check runs before the increment, so a collection also happens at the
                    ' start of each group's search, when stepcounter is 0.
                    If stepcounter Mod 80 = 0 Then GC.Collect()
                    ' Progress is updated only every 10 steps.
                    If stepcounter Mod 10 = 0 Then
                        Game.EditObj.AIProgressMax = maxstepcounter
                        Game.EditObj.AIProgressNow = stepcounter
                        If AreaGroupCount > 1 Then Game.EditObj.TempAIString = "Prelimenary initializations. Round " + Trim(Str(ROUNDSCOUNTER)) Else Game.EditObj.TempAIString = "Final initialization"
                    End If
                    stepcounter = stepcounter + 1
                    ' A fresh list is needed every step because BestStrategy and HistoryMove keep
                    ' references to it; reusing one list would alter candidates already stored.
                    group111 = New SimpleList

                    ' Area ownership is re-read every step from the hex at each area's centre. The
                    ' stance rules and the HQ-order branch below both test it.
                    ReDim AreaOwner(AreaCount)
                    For listnr = 1 To AreaCount
                        AreaOwner(listnr) = Game.Data.MapObj(0).HexObj(AreaCenter(listnr).x, AreaCenter(listnr).y).Regime
                    Next listnr


                    'get start friendlysupply
                    ReDim FriendlySupply(AreaCount)
                    ' Fills FriendlySupply, which was just resized; the values are then copied
                    ' into StartFriendlySupply as this step's baseline.
                    GetStrategyScore_FriendlySupply(False, 0)
                    ReDim StartFriendlySupply(AreaCount)
                    For targetarea = 1 To AreaCount
                        StartFriendlySupply(targetarea) = FriendlySupply(targetarea)
                    Next targetarea

                    ' Only corps whose start area lies in the group being searched get a move. The
                    ' TempGroupHQ test admits -1 (no HQ) and real HQ indexes, and leaves out any
                    ' corps whose value is below -1.
                    For corpscounter = 0 To GroupCounter
                        If AreaGroup(CorpsStartLoc(corpscounter)) = CurrentAreaGroup And TempGroupHQ(corpscounter) >= -1 Then
                            targetarea = 0
                            wararea = 0
                            wararea2 = 0
                            wararea3 = 0
                            wararea4 = 0
                            mp = 0
                            eventtype = 0
                            referid = corpscounter
                            forcerandom = 0
                            ' forcerandom becomes 1 when the historical unit behind this corps's
                            ' HQ, or behind its top group's HQ, has a TempAttack or TempDefend
                            ' order. Such corps follow those orders instead of the search.
                            If TempGroupHQ(corpscounter) > -1 Then    '-1 indicates no HQ
                                historyarea = Game.Data.UnitObj(TempGroupHQ(corpscounter)).Historical
                                If historyarea > -1 AndAlso (Game.Data.HistoricalUnitObj(historyarea).TempAttack > -1 Or Game.Data.HistoricalUnitObj(historyarea).TempDefend > -1) Then forcerandom = 1
                                If CorpsTopGroup(corpscounter) > -1 AndAlso TempGroupHQ(CorpsTopGroup(corpscounter)) > -1 Then
                                    historyarea = Game.Data.UnitObj(TempGroupHQ(CorpsTopGroup(corpscounter))).Historical
                                    If historyarea > -1 AndAlso (Game.Data.HistoricalUnitObj(historyarea).TempAttack > -1 Or Game.Data.HistoricalUnitObj(historyarea).TempDefend > -1) Then forcerandom = 1
                                End If
                            End If
                            ' Event-driven corps: a random five-area chain is built first as a
                            ' fallback and a random stance is drawn. The chain is then replaced by
                            ' a route toward the TempDefend and TempAttack areas, as far as the
                            ' historical unit's orders allow.
                            If forcerandom = 1 Then
                                If alllog = True Then AddLog("event override: " + GroupName(corpscounter))
                                historyarea = Game.Data.UnitObj(GetGroupHQ(corpscounter)).Historical
                                If historyarea > -1 Then
                                    targetarea = CorpsStartLoc(corpscounter)
                                    If targetarea > 0 Then
                                        ' Each call starts from the last area of the chain and is
                                        ' handed the areas already chosen. A result of 0 or less
                                        ' stops the chain, and slots left at 0 are filled later
                                        ' from the previous slot.
                                        wararea =
                                             GetRandomAreaNeighbour(targetarea, -1, -1, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                        If wararea > 0 Then
                                            wararea2 =
                                                 GetRandomAreaNeighbour(wararea, targetarea, -1, -1, -1, -1, -1, True, CurrentAreaGroup)
                                            If wararea2 > 0 Then
                                                wararea3 =
                                                    GetRandomAreaNeighbour(wararea2, targetarea, wararea, -1, -1, -1, -1, True, CurrentAreaGroup)
                                                If wararea3 > 0 Then
                                                    wararea4 =
                                                    GetRandomAreaNeighbour(wararea3, targetarea, wararea, wararea2, -1, -1, -1, False, CurrentAreaGroup)
                                                    If wararea4 > 0 Then
                                                        mp =
                                                        GetRandomAreaNeighbour(wararea4, targetarea, wararea, wararea2, wararea3, -1, -1, False, CurrentAreaGroup)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Each test passes 49 of 100 draws (51 to 99). That
                                    ' gives stance 1 about 24
                                    ' percent of the time, stance 2 about 25 percent and
                                    ' stance 3 51 percent.
                                    If r.Next(0, 100) > 50 Then
                                        If r.Next(0, 100) > 50 Then eventtype = 1 Else eventtype = 2
                                    Else
                                        eventtype = 3
                                    End If
                                    ' Records the step in which an event-driven corps was last
                                    ' handled. The random branch below also fires for any corps
                                    ' while zz equals 1.
                                    zz = stepcounter
                                    If historyarea > -1 Then


                                        ' Defend-only order: the route from the start to the
                                        ' defend area fills the slots in order, and the last route
                                        ' area repeats. For example, a route with Counter 1
                                        ' holding areas A and B gives A, B, B, B, B. With no
                                        ' route, every slot is the defend area.
                                        If Game.Data.HistoricalUnitObj(historyarea).TempAttack = -1 Then
                                            If Game.Data.HistoricalUnitObj(historyarea).TempDefend > -1 Then
                                                arrowpath = GetAreaToAreaPath(targetarea, GetHisAreaAsAIArea(Game.Data.HistoricalUnitObj(historyarea).TempDefend))
                                                If arrowpath.Counter > -1 Then
                                                    If arrowpath.Counter = 0 Then
                                                        wararea = arrowpath.Id(0)
                                                        wararea2 = wararea
                                                        wararea3 = wararea
                                                        wararea4 = wararea
                                                        mp = wararea
                                                    End If
                                                    If arrowpath.Counter = 1 Then
                                                        wararea = arrowpath.Id(0)
                                                        wararea2 = arrowpath.Id(1)
                                                        wararea3 = wararea2
                                                        wararea4 = wararea3
                                                        mp = wararea4
                                                    End If
                                                    If arrowpath.Counter = 2 Then
                                                        wararea = arrowpath.Id(0)
                                                        wararea2 = arrowpath.Id(1)
                                                        wararea3 = arrowpath.Id(2)
                                                        wararea4 = wararea3
                                                        mp = wararea4
                                                    End If
                                                    If arrowpath.Counter = 3 Then
                                                        wararea = arrowpath.Id(0)
                                                        wararea2 = arrowpath.Id(1)
                                                        wararea3 = arrowpath.Id(2)
                                                        wararea4 = arrowpath.Id(3)
                                                        mp = wararea4
                                                    End If
                                                    If arrowpath.Counter > 3 Then
                                                        wararea = arrowpath.Id(0)
                                                        wararea2 = arrowpath.Id(1)
                                                        wararea3 = arrowpath.Id(2)
                                                        wararea4 = arrowpath.Id(3)
                                                        mp = arrowpath.Id(4)
                                                    End If
                                                Else
                                                    wararea = GetHisAreaAsAIArea(Game.Data.HistoricalUnitObj(historyarea).TempDefend)
                                                    wararea2 = GetHisAreaAsAIArea(Game.Data.HistoricalUnitObj(historyarea).TempDefend)
                                                    wararea3 = wararea2
                                                    wararea4 = wararea2
                                                    mp = wararea2
                                                End If
                                            End If
                                        Else
                                            ' Attack order with a defend area elsewhere: the route
                                            ' to the defend area fills the first slots and the
                                            ' attack area X fills the rest. A route with Counter 1
                                            ' (A, B) gives A, B, X, X, X, while a route of five or
                                            ' more areas leaves no slot for X. With no route, the
                                            ' first slot is the defend area and the rest are the
                                            ' attack area, falling back to the defend area when
                                            ' the attack area maps to -1.
                                            If targetarea <> GetHisAreaAsAIArea(Game.Data.HistoricalUnitObj(historyarea).TempDefend) And Game.Data.HistoricalUnitObj(historyarea).TempDefend > -1 Then
                                                arrowpath = GetAreaToAreaPath(targetarea, GetHisAreaAsAIArea(Game.Data.HistoricalUnitObj(historyarea).TempDefend))
                                                If arrowpath.Counter > -1 Then
                                                    If arrowpath.Counter = 0 Then
                                                        wararea = arrowpath.Id(0)
                                                        wararea2 = GetHisAreaAsAIArea(Game.Data.HistoricalUnitObj(historyarea).TempAttack)
                                                        wararea3 = wararea2
                                                        wararea4 = wararea2
                                                        mp = wararea2
                                                    End If
                                                    If arrowpath.Counter = 1 Then
                                                        wararea = arrowpath.Id(0)
                                                        wararea2 = arrowpath.Id(1)
                                                        wararea3 = GetHisAreaAsAIArea(Game.Data.HistoricalUnitObj(historyarea).TempAttack)
                                                        wararea4 = wararea3
                                                        mp = wararea4
                                                    End If
                                                    If arrowpath.Counter = 2 Then
                                                        wararea = arrowpath.Id(0)
                                                        wararea2 = arrowpath.Id(1)
                                                        wararea3 = arrowpath.Id(2)
                                                        wararea4 = GetHisAreaAsAIArea(Game.Data.HistoricalUnitObj(historyarea).TempAttack)
                                                        mp = wararea4
                                                    End If
                                                    If arrowpath.Counter = 3 Then
                                                        wararea = arrowpath.Id(0)
                                                        wararea2 = arrowpath.Id(1)
                                                        wararea3 = arrowpath.Id(2)
                                                        wararea4 = arrowpath.Id(3)
                                                        mp = GetHisAreaAsAIArea(Game.Data.HistoricalUnitObj(historyarea).TempAttack)
                                                    End If
                                                    If arrowpath.Counter > 3 Then
                                                        wararea = arrowpath.Id(0)
                                                        wararea2 = arrowpath.Id(1)
                                                        wararea3 = arrowpath.Id(2)
                                                        wararea4 = arrowpath.Id(3)
                                                        mp = arrowpath.Id(4)
                                                    End If
                                                Else
                                                    wararea = GetHisAreaAsAIArea(Game.Data.HistoricalUnitObj(historyarea).TempDefend)
                                                    wararea2 = GetHisAreaAsAIArea(Game.Data.HistoricalUnitObj(historyarea).TempAttack)
                                                    If wararea2 = -1 Then wararea2 = wararea
                                                    wararea3 = wararea2
                                                    wararea4 = wararea2
                                                    mp = wararea2
                                                End If
                                            Else
                                                ' The corps already starts in its defend area, so
                                                ' every slot is the attack area.
                                                If targetarea = GetHisAreaAsAIArea(Game.Data.HistoricalUnitObj(historyarea).TempDefend) And Game.Data.HistoricalUnitObj(historyarea).TempDefend > -1 Then
                                                    wararea = GetHisAreaAsAIArea(Game.Data.HistoricalUnitObj(historyarea).TempAttack)
                                                    wararea2 = wararea
                                                    wararea3 = wararea2
                                                    wararea4 = wararea2
                                                    mp = wararea2
                                                Else
                                                    ' Attack order without a defend area: this uses the
                                                    ' same route filling as the defend-only case, aimed
                                                    ' at the attack area. Every slot is set to the
                                                    ' attack area when no route is found.
                                                    arrowpath = GetAreaToAreaPath(targetarea, GetHisAreaAsAIArea(Game.Data.HistoricalUnitObj(historyarea).TempAttack))
                                                    If arrowpath.Counter > -1 Then
                                                        If arrowpath.Counter = 0 Then
                                                            wararea = arrowpath.Id(0)
                                                            wararea2 = wararea
                                                            wararea3 = wararea
                                                            wararea4 = wararea
                                                            mp = wararea
                                                        End If
                                                        If arrowpath.Counter = 1 Then
                                                            wararea = arrowpath.Id(0)
                                                            wararea2 = arrowpath.Id(1)
                                                            wararea3 = wararea2
                                                            wararea4 = wararea3
                                                            mp = wararea4
                                                        End If
                                                        If arrowpath.Counter = 2 Then
                                                            wararea = arrowpath.Id(0)
                                                            wararea2 = arrowpath.Id(1)
                                                            wararea3 = arrowpath.Id(2)
                                                            wararea4 = wararea3
                                                            mp = wararea4
                                                        End If
                                                        If arrowpath.Counter = 3 Then
                                                            wararea = arrowpath.Id(0)
                                                            wararea2 = arrowpath.Id(1)
                                                            wararea3 = arrowpath.Id(2)
                                                            wararea4 = arrowpath.Id(3)
                                                            mp = wararea4
                                                        End If
                                                        If arrowpath.Counter > 3 Then
                                                            wararea = arrowpath.Id(0)
                                                            wararea2 = arrowpath.Id(1)
                                                            wararea3 = arrowpath.Id(2)
                                                            wararea4 = arrowpath.Id(3)
                                                            mp = arrowpath.Id(4)
                                                        End If
                                                    Else
                                                        wararea = GetHisAreaAsAIArea(Game.Data.HistoricalUnitObj(historyarea).TempAttack)
                                                        wararea2 = wararea
                                                        wararea3 = wararea2
                                                        wararea4 = wararea2
                                                        mp = wararea2
                                                    End If
                                                End If
                                            End If
                                        End If


                                        ' A stance stored on the historical unit overrides the
                                        ' random stance drawn above.
                                        If Game.Data.HistoricalUnitObj(historyarea).TempStance > -1 Then eventtype = Game.Data.HistoricalUnitObj(historyarea).TempStance
                                    End If

                                End If
                            ElseIf forcerandom = 0 And zz2 >= stepcounter And stepcounter > 1 Then
                                If alllog = True Then AddLog("stayput: " + GroupName(corpscounter))
                                zz2 = stepcounter
                                targetarea = CorpsStartLoc(corpscounter)
                                wararea = targetarea
                                wararea2 = targetarea
                                wararea3 = targetarea
                                wararea4 = targetarea
                                eventtype = 1
                            ElseIf stepcounter < Math.Min(100, maxstepcounter / 4) And AreaGroupRound = 1 Or zz = 1 Then

                                If alllog = True Then AddLog("random movement: " + GroupName(corpscounter))
                                targetarea = CorpsStartLoc(corpscounter)
                                If targetarea > 0 Then


                                    ' Builds a fully random chain of up to five areas from the
                                    ' start area. This branch passes the corps index to
                                    ' GetRandomAreaNeighbour for every link, whereas the event
                                    ' branch passes it only for the first.
                                    wararea = GetRandomAreaNeighbour(targetarea, -1, -1, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                    If wararea > 0 Then
                                        wararea2 =
                                            GetRandomAreaNeighbour(wararea, targetarea, -1, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                        If wararea2 > 0 Then
                                            wararea3 =
                                                GetRandomAreaNeighbour(wararea2, targetarea, wararea, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                            If wararea3 > 0 Then
                                                wararea4 =
                                                    GetRandomAreaNeighbour(wararea3, targetarea, wararea, wararea2, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                If wararea4 > 0 Then
                                                    mp =
                                                        GetRandomAreaNeighbour(wararea4, targetarea, wararea, wararea2, wararea3, -1, corpscounter, True, CurrentAreaGroup)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                ' Uses the same stance split as the event branch.
                                If r.Next(0, 100) > 50 Then
                                    If r.Next(0, 100) > 50 Then eventtype = 1 Else eventtype = 2
                                Else
                                    eventtype = 3
                                End If
                                ' An attacker always gets stance 3 at this point. A defender then
                                ' redraws to stance 1 or 2 on 59 of 100 draws (41 to 99). On 9 of
                                ' 100 draws (91 to 99), a defender stays in its start area with
                                ' stance 1.
                                If Attacker = True Then eventtype = 3
                                If Attacker = False And r.Next(0, 100) > 40 Then
                                    If r.Next(0, 100) > 50 Then eventtype = 1 Else eventtype = 2
                                End If
                                If Attacker = False And r.Next(0, 100) > 90 Then
                                    wararea = targetarea
                                    eventtype = 1
                                End If
                                ' A chain whose first area is the start area always carries stance
                                ' 1.
                                If targetarea = wararea Then eventtype = 1
                            Else

                                'STANDARD TAKE PREVIOUS MOVE AND MUTATE

                                If alllog = True Then AddLog("take move from previous strategy: " + GroupName(corpscounter))
                                ' Mutation branch: picks one stored candidate from the history,
                                ' then copies, partly copies or re-randomizes this corps's move
                                ' from it.
                                targetarea = CorpsStartLoc(corpscounter)
                                factor = 1
                                ' r is reseeded from step, round and turn only, so every corps
                                ' reaching this branch in the same step restarts from the same
                                ' seed and draws the same factor and mode. The new r is also used
                                ' by the trimming draw at the end of the step and by later steps.
                                r = New Random(stepcounter + Game.Data.Round * 6540 * (Game.Data.Turn * 500))
                                ' factor is the fourth root of a uniform draw in [0, 1), which
                                ' pushes it toward 1: a draw of 0.0625 gives 0.5, and 0.41 gives
                                ' about 0.8. It sets how far down the score range the chosen
                                ' candidate may lie.
                                factor = Math.Sqrt(Math.Sqrt(r.Next(0, 100000) / 100000))
                                topcounter = 0
                                ' Mode choice: a draw below STRATEGY_MOVEDIVIDER keeps this factor
                                ' but sets it to 1 half the time. Otherwise, a second draw above
                                ' STRATEGY_MOVEDIVIDER uses factor 1, which picks the top
                                ' candidate; the remaining cases draw a coarser factor from 100
                                ' steps.
                                If r.Next(0, 100) < STRATEGY_MOVEDIVIDER Then
                                    If Rnd() > 0.5 Then factor = 1
                                    If alllog = True Then AddLog("MODE: Mix old record with top record")
                                Else
                                    If r.Next(0, 100) > STRATEGY_MOVEDIVIDER Then
                                        factor = 1
                                        If alllog = True Then AddLog("MODE: Mutate top record")
                                    Else
                                        factor = Math.Sqrt(Math.Sqrt(r.Next(0, 100) / 100))
                                        If alllog = True Then AddLog("MODE: Mix old record with other old record")
                                    End If

                                End If


                                ' Walks the history from the highest score down and takes the
                                ' first candidate whose score, scaled from 0 to 1 between the
                                ' lowest and highest stored scores, is at most factor. With scores
                                ' 10, 30, 50 and factor 0.8, index 2 scales to 1.0 and is passed
                                ' over, while index 1 scales to 0.5 and is taken. When all scores
                                ' are equal, topref is 0, every record scales to 0 and the top one
                                ' is taken. An empty history leaves the move at zero, which later
                                ' becomes staying put.
                                For historycounter = HistoryScoreList.Counter To 0 Step -1
                                    topref = HistoryScoreList.Weight(HistoryScoreList.Counter) - HistoryScoreList.Weight(0)
                                    If topref > 0 Then factor2 = (HistoryScoreList.Weight(historycounter) - HistoryScoreList.Weight(0)) / topref Else factor2 = 0
                                    If factor2 <= factor Then
                                        If alllog = True Then AddLog("historic record number " + Str(historycounter) + " with score = " + Str(HistoryScoreList.Weight(historycounter)))
                                        topmove = HistoryScoreList.Id(historycounter)
                                        If topmove > -1 Then
                                            ' Candidates store three entries per corps: the corps
                                            ' index for the five areas, corps + 99000 for the
                                            ' stance in Data1, and corps + 199000 for the value
                                            ' from GetHighestFuzzyVPGroup. FindNr returns the
                                            ' entry's index, or -1 when the id is absent.
                                            string1 = HistoryMove(topmove).FindNr(corpscounter + 99000, -1, -1, -1, -1, -1)
                                            string3 = HistoryMove(topmove).FindNr(corpscounter + 199000, -1, -1, -1, -1, -1)
                                            ' When present, the stored stance is reused on 80 of
                                            ' 100 draws. Otherwise a fresh stance is drawn with
                                            ' the same rough split as the other branches.
                                            If string1 > -1 And r.Next(0, 100) < 80 Then
                                                eventtype = HistoryMove(topmove).Data1(string1)
                                            Else
                                                If Rnd() > 0.5 Then
                                                    If Rnd() > 0.5 Then eventtype = 1 Else eventtype = 2
                                                Else
                                                    eventtype = 3
                                                End If
                                            End If


                                            ' Afterwards, an attacker switches to stance 3 on 19
                                            ' of 100 draws, and a defender switches to stance 1 on
                                            ' 9 of 100.
                                            If Attacker = True And r.Next(0, 100) > 80 Then eventtype = 3
                                            If Attacker = False And r.Next(0, 100) > 90 Then eventtype = 1

                                            string1 = HistoryMove(topmove).FindNr(corpscounter, -1, -1, -1, -1, -1)
                                            If string1 > -1 Then
                                                If AreaGroupCount = 1 Then string1 = string1
                                                ' The chance of copying the whole stored chain is
                                                ' 100 minus min(50, 200 / movesexamined) percent.
                                                ' With 8 corps that is 200/8 = 25, giving about 75
                                                ' percent; 2 corps are capped at 50 percent; 40
                                                ' corps give about 95 percent. If the corps has no
                                                ' stored entry, the move stays zero and becomes
                                                ' staying put.
                                                If Rnd() * 100 > Math.Min(50, 200 * (1 / movesexamined)) Then
                                                    If alllog = True Then AddLog("copies full move")
                                                    wararea = HistoryMove(topmove).Data1(string1)
                                                    wararea2 = HistoryMove(topmove).Data2(string1)
                                                    wararea3 = HistoryMove(topmove).Data3(string1)
                                                    wararea4 = HistoryMove(topmove).Data4(string1)
                                                    mp = HistoryMove(topmove).Data5(string1)
                                                Else
                                                    ' Otherwise, the chain is rebuilt from scratch with
                                                    ' a chance of 50 / AreaGroupRound percent: 50 in
                                                    ' round 1 and 25 in round 2, so later rounds keep
                                                    ' more of the stored move.
                                                    If Rnd() * 100 < 50 / AreaGroupRound Or topcounter = 1 Then

                                                        If alllog = True Then AddLog("random/scripted")
                                                        wararea = GetRandomAreaNeighbour(targetarea, -1, -1, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                        If targetarea = wararea Then eventtype = 1
                                                        If wararea > 0 Then
                                                            wararea2 =
                                                                 GetRandomAreaNeighbour(wararea, targetarea, -1, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                            If wararea2 > 0 Then
                                                                wararea3 =
                                                                    GetRandomAreaNeighbour(wararea2, targetarea, wararea, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                                If wararea3 > 0 Then
                                                                    wararea4 =
                                                                        GetRandomAreaNeighbour(wararea3, targetarea, wararea, wararea2, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                                    If wararea4 > 0 Then
                                                                        mp =
                                                                        GetRandomAreaNeighbour(wararea4, targetarea, wararea, wararea2, wararea3, -1, corpscounter, True, CurrentAreaGroup)
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Else
                                                        ' The next rung keeps the first stored area and
                                                        ' re-rolls the rest, with a chance of 50 / max(1,
                                                        ' round / 2) percent: 50 in rounds 1 and 2, and 25
                                                        ' in round 4.
                                                        If Rnd() * 100 < 50 / Math.Max(1, AreaGroupRound / 2) Then
                                                            If alllog = True Then AddLog("copies 1 moves from previous")
                                                            wararea = HistoryMove(topmove).Data1(string1)
                                                            If wararea > 0 Then

                                                                wararea2 =
                                                                    GetRandomAreaNeighbour(wararea, targetarea, -1, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                                If wararea2 > 0 Then
                                                                    wararea3 =
                                                                        GetRandomAreaNeighbour(wararea2, targetarea, wararea, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                                    If wararea3 > 0 Then
                                                                        wararea4 =
                                                                            GetRandomAreaNeighbour(wararea3, targetarea, wararea, wararea2, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                                        If wararea4 > 0 Then
                                                                            mp =
                                                                             GetRandomAreaNeighbour(wararea4, targetarea, wararea, wararea2, wararea3, -1, corpscounter, True, CurrentAreaGroup)
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Else
                                                            ' This rung keeps two stored areas, with a chance of
                                                            ' 50 / max(1, round / 3) percent: 50 in rounds 1 to
                                                            ' 3, and 25 in round 6.
                                                            If Rnd() * 100 < 50 / Math.Max(1, AreaGroupRound / 3) Then
                                                                If alllog = True Then AddLog("copies 2 moves from previous")
                                                                wararea = HistoryMove(topmove).Data1(string1)
                                                                wararea2 = HistoryMove(topmove).Data2(string1)
                                                                If wararea2 > 0 Then
                                                                    wararea3 =
                                                                        GetRandomAreaNeighbour(wararea2, targetarea, wararea, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                                    If wararea3 > 0 Then
                                                                        wararea4 =
                                                                            GetRandomAreaNeighbour(wararea3, targetarea, wararea, wararea2, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                                        If wararea4 > 0 Then
                                                                            mp =
                                                                              GetRandomAreaNeighbour(wararea4, targetarea, wararea, wararea2, wararea3, -1, corpscounter, True, CurrentAreaGroup)
                                                                        End If
                                                                    End If
                                                                End If
                                                            Else
                                                                ' The last split keeps three steps with chance
                                                                ' 50 percent and four steps
                                                                ' otherwise.
                                                                If r.Next(0, 100) < 50 Then
                                                                    If alllog = True Then AddLog("copies 3 moves from previous")
                                                                    wararea = HistoryMove(topmove).Data1(string1)
                                                                    wararea2 = HistoryMove(topmove).Data2(string1)
                                                                    wararea3 = HistoryMove(topmove).Data3(string1)
                                                                    If wararea3 > 0 Then
                                                                        wararea4 =
                                                                            GetRandomAreaNeighbour(wararea3, targetarea, wararea, wararea2, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                                        If wararea4 > 0 Then
                                                                            mp =
                                                                             GetRandomAreaNeighbour(wararea4, targetarea, wararea, wararea2, wararea3, -1, corpscounter, True, CurrentAreaGroup)
                                                                        End If
                                                                    End If
                                                                Else
                                                                    If alllog = True Then AddLog("copies 4 moves from previous")
                                                                    wararea = HistoryMove(topmove).Data1(string1)
                                                                    wararea2 = HistoryMove(topmove).Data2(string1)
                                                                    wararea3 = HistoryMove(topmove).Data3(string1)
                                                                    wararea4 = HistoryMove(topmove).Data4(string1)
                                                                    If wararea4 > 0 Then
                                                                        mp =
                                                                             GetRandomAreaNeighbour(wararea4, targetarea, wararea, wararea2, wararea3, -1, corpscounter, True, CurrentAreaGroup)

                                                                    End If
                                                                End If
                                                            End If
                                                        End If

                                                    End If
                                                End If
                                                ' Even after copying, a defender is sent back to its
                                                ' start with stance 1 on 9 of 100 draws. Only the
                                                ' first slot is reset; the other slots keep their
                                                ' copied or rolled values.
                                                If Attacker = False And r.Next(0, 100) > 90 Then
                                                    wararea = targetarea
                                                    eventtype = 1
                                                End If
                                            End If
                                        End If
                                        Exit For
                                    End If
                                Next historycounter
                            End If

                            randomhq = -1
                            ' HQ-order branch, which overrides whatever the branch above chose for
                            ' this corps. It runs at step 1 of round 1 and at step 2 of later
                            ' rounds, for corps not driven by events, and rebuilds the move from
                            ' the AIAttack, AIDefend and AIFollowup areas stored on the corps's HQ
                            ' unit.
                            If forcerandom = 0 And (stepcounter = 1 And AreaGroupRound = 1 Or stepcounter = 2 And AreaGroupRound > 1) Then

                                If alllog = True Then AddLog("give previous round moves: " + GroupName(corpscounter))
                                randomhq = GetGroupHQ(corpscounter)
                                If randomhq > -1 Then
                                    ' All three stored areas must fit within AreaCount, since they
                                    ' index AreaIsExtra and AreaOwner. A corps with no HQ
                                    ' (randomhq -1), or with an area out of range, keeps the move
                                    ' chosen above.
                                    If Game.Data.UnitObj(randomhq).AIAttack <= AreaCount AndAlso Game.Data.UnitObj(randomhq).AIDefend <= AreaCount And Game.Data.UnitObj(randomhq).AIFollowup <= AreaCount Then
                                        If Game.Data.UnitObj(randomhq).AIAttack > -1 Then
                                            ' An attack area flagged by AreaIsExtra is not used as
                                            ' a target. Follow-up and defend areas get the same
                                            ' test below and fall back to a random neighbour.
                                            If AreaIsExtra(Game.Data.UnitObj(randomhq).AIAttack) = False Then
                                                ' If this regime already owns the attack area, a
                                                ' corps sitting in it moves on to the follow-up
                                                ' area, while a corps elsewhere heads to the attack
                                                ' area first and then to the follow-up. Otherwise,
                                                ' the attack area is targeted directly.
                                                If GetRegime(AreaOwner(Game.Data.UnitObj(randomhq).AIAttack)) = GetGameDataTurn() Then
                                                    If CorpsStartLoc(corpscounter) = Game.Data.UnitObj(randomhq).AIAttack Then
                                                        wararea = Game.Data.UnitObj(randomhq).AIFollowup
                                                        If wararea > -1 AndAlso AreaIsExtra(wararea) = True Then wararea = -1
                                                        If wararea = -1 Then wararea = GetRandomAreaNeighbour(targetarea, -1, -1, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                        wararea2 =
                                                            GetRandomAreaNeighbour(wararea, -1, -1, -1, -1, -1, -1, True, CurrentAreaGroup)
                                                    Else
                                                        wararea = Game.Data.UnitObj(randomhq).AIAttack
                                                        wararea2 = Game.Data.UnitObj(randomhq).AIFollowup
                                                        If wararea2 > -1 AndAlso AreaIsExtra(wararea2) = True Then wararea2 = -1
                                                        If wararea2 = -1 Then wararea2 = GetRandomAreaNeighbour(wararea, -1, -1, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                    End If
                                                Else
                                                    wararea = Game.Data.UnitObj(randomhq).AIAttack
                                                    wararea2 = Game.Data.UnitObj(randomhq).AIFollowup
                                                    If wararea2 > -1 AndAlso AreaIsExtra(wararea2) = True Then wararea2 = -1
                                                    If wararea2 = -1 Then wararea2 = GetRandomAreaNeighbour(wararea, -1, -1, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                End If

                                            End If
                                        Else
                                            ' Without an attack area, an owned defend area is held
                                            ' in both of the first two slots. An unowned defend
                                            ' area is targeted with the attack area as the second
                                            ' slot only under attack style 3; otherwise two random
                                            ' neighbours are used.
                                            If Game.Data.UnitObj(randomhq).AIDefend > -1 AndAlso AreaIsExtra(Game.Data.UnitObj(randomhq).AIDefend) = False Then
                                                If GetRegime(AreaOwner(Game.Data.UnitObj(randomhq).AIDefend)) = GetGameDataTurn() Then
                                                    wararea = Game.Data.UnitObj(randomhq).AIDefend
                                                    wararea2 = Game.Data.UnitObj(randomhq).AIDefend
                                                Else
                                                    If 3 = Game.Data.UnitObj(randomhq).AIAttackStyle Then
                                                        wararea = Game.Data.UnitObj(randomhq).AIDefend
                                                        wararea2 = Game.Data.UnitObj(randomhq).AIAttack
                                                        If wararea2 > -1 AndAlso AreaIsExtra(wararea2) = True Then wararea2 = -1
                                                        If wararea2 = -1 Then wararea2 = GetRandomAreaNeighbour(wararea, -1, -1, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                    Else
                                                        wararea = GetRandomAreaNeighbour(targetarea, -1, -1, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                        wararea2 = GetRandomAreaNeighbour(wararea, -1, -1, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                    End If
                                                End If
                                            End If
                                        End If


                                        ' The chain is extended randomly from the second slot.
                                        ' Unlike the other branches, these calls pass no earlier
                                        ' areas.
                                        If wararea2 > 0 Then
                                            wararea3 =
                                                GetRandomAreaNeighbour(wararea2, -1, -1, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                            If wararea3 > 0 Then
                                                wararea4 =
                                                    GetRandomAreaNeighbour(wararea3, -1, -1, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                If wararea4 > 0 Then
                                                    mp =
                                                        GetRandomAreaNeighbour(wararea4, -1, -1, -1, -1, -1, corpscounter, True, CurrentAreaGroup)
                                                End If
                                            End If
                                        End If

                                        ' The stance is the HQ's stored attack style, raised to 1
                                        ' when below 1, so a unit without a style ends up with
                                        ' stance 1.
                                        eventtype = Game.Data.UnitObj(randomhq).AIAttackStyle
                                        If eventtype < 1 Then eventtype = 1
                                    End If
                                End If

                            ElseIf forcerandom = 0 And (stepcounter = 1 And AreaGroupRound > 1) Then
                                If alllog = True Then AddLog("from last areagroupround: " + GroupName(corpscounter))
                                topmove = scorelist(AreaGroupRound - 1).FindNr(corpscounter, -1, -1, -1, -1, -1)
                                If topmove > -1 Then
                                    wararea = scorelist(AreaGroupRound - 1).Data1(topmove)
                                    wararea2 = scorelist(AreaGroupRound - 1).Data2(topmove)
                                    wararea3 = scorelist(AreaGroupRound - 1).Data3(topmove)
                                    wararea4 = scorelist(AreaGroupRound - 1).Data4(topmove)
                                    mp = scorelist(AreaGroupRound - 1).Data5(topmove)
                                End If

                                topmove = scorelist(AreaGroupRound - 1).FindNr(corpscounter + 99000, -1, -1, -1, -1, -1)
                                If topmove > -1 Then eventtype = scorelist(AreaGroupRound - 1).Data1(topmove)

                                topmove = scorelist(AreaGroupRound - 1).FindNr(corpscounter + 199000, -1, -1, -1, -1, -1)
                                If topmove > -1 Then referid = scorelist(AreaGroupRound - 1).Data1(topmove)

                            End If

                            ' Corps whose GroupType is above 5 always get stance 1; the systematic
                            ' pass also leaves such corps out of the strategic marks.
                            If GroupType(corpscounter) > 5 Then eventtype = 1


                            ' Stance is raised to 3 when the chain leaves the start area into
                            ' unowned ground (AreaOwner of -1). This happens when the first area
                            ' is unowned; when the first is owned, differs from the second, and
                            ' the second is unowned; or when the first two are owned and the third
                            ' is unowned.
                            If wararea > -1 And targetarea <> wararea Then
                                If AreaOwner(wararea) = -1 Then eventtype = 3
                                If wararea > -1 AndAlso AreaOwner(wararea) = Game.Data.Turn And wararea <> wararea2 Then

                                    If AreaOwner(wararea2) = -1 Then eventtype = 3
                                    If AreaOwner(wararea2) = Game.Data.Turn Then
                                        If wararea3 > -1 AndAlso AreaOwner(wararea3) = -1 Then eventtype = 3
                                    End If
                                End If
                            End If

                            ' Slots left at 0 take the previous slot's value, so 12 followed by
                            ' zeros becomes 12, 12, 12, 12, 12, and an all-zero move becomes the
                            ' start area five times. Negative values are not filled.
                            If wararea = 0 Then wararea = targetarea
                            If wararea2 = 0 Then wararea2 = wararea
                            If wararea3 = 0 Then wararea3 = wararea2
                            If wararea4 = 0 Then wararea4 = wararea3
                            If mp = 0 Then mp = wararea4

                            TempGroupTarget(corpscounter) = wararea
                            targetarea = CorpsStartLoc(corpscounter)


                            ' A first area that differs from the start but has an AreaSteps value
                            ' of 0, or above 99, is treated as having no usable route, and the
                            ' whole move collapses to staying at the start.
                            If (AreaSteps(targetarea, wararea) = 0 Or AreaSteps(targetarea, wararea) > 99) And targetarea <> wararea Then

                                If alllog = True Then AddLog("error override. stay put: " + GroupName(corpscounter))
                                wararea = targetarea
                                wararea2 = targetarea
                                wararea3 = targetarea
                                wararea4 = targetarea
                                mp = targetarea
                                TempGroupTarget(corpscounter) = targetarea

                            End If
                            If targetarea = wararea Then eventtype = 1

                            ' Each corps adds two entries with weight 1: its id with the five
                            ' areas in Data1 to Data5, and id + 99000 with the stance in Data1.
                            ' The offsets keep the entry kinds apart in one list as long as corps
                            ' indexes stay below 99000.
                            group111.Add(corpscounter, 1, wararea, wararea2, wararea3, wararea4, mp, False, False)


                            group111.Add(corpscounter + 99000, 1, eventtype, 0, 0, 0, 0, False, False)
                        End If
                    Next corpscounter


                    ' A separate loop adds the id + 199000 entry, holding GetHighestFuzzyVPGroup's
                    ' result, for every corps starting in the group, including those the
                    ' TempGroupHQ test skipped above.
                    For corpscounter = 0 To GroupCounter
                        If AreaGroup(CorpsStartLoc(corpscounter)) = CurrentAreaGroup Then
                            referid = GetHighestFuzzyVPGroup(corpscounter)
                            group111.Add(corpscounter + 199000, 1, referid, 0, 0, 0, 0, False, False)
                        End If
                    Next corpscounter

                    ' The candidate is scored with the step fraction as the third argument, which
                    ' runs from near 0 up to 1 over the search; with a budget of 200, step 50
                    ' passes 0.25.
                    score = GetStrategyScore(group111, False, stepcounter / maxstepcounter)
                    If alllog = True Then AddLog("SCORE ====> " + Str(score))


                    ' Candidates scoring exactly the current best are not stored, but the slot
                    ' counter still advances, so HistoryMove can contain empty slots. The score
                    ' list only refers to stored slots.
                    If score <> bestscore Then
                        HistoryMove(HistoryMoveCounter) = group111
                        HistoryScoreList.Add(HistoryMoveCounter, score, 0, 0, 0, 0, 0, False, False)
                    End If
                    HistoryMoveCounter = HistoryMoveCounter + 1


                    ' After this sort, the pick above and the trimming below both treat index 0 as
                    ' the lowest score and Counter as the highest.
                    HistoryScoreList.Sort()
                    ' Trimming draws an index in the lower half of the list. With Counter 460 and
                    ' a draw of 37, 0.37 × 0.5 × 460 = 85.1, which rounds to 85. Once Counter
                    ' passes 450, that record is removed each step, holding the list near that
                    ' size; HistoryMove keeps its slot.
                    wararea = CInt(r.Next(0, 100) / 100 * 0.5 * HistoryScoreList.Counter)    'limit to bottom 50% of group
                    targetarea = HistoryScoreList.Id(wararea)
                    If HistoryScoreList.Counter > 450 Then  'MEMORY LIMIT
                        If alllog = True Then AddLog("REMOVING NR " + Str(targetarea) + " with score " + Str(HistoryScoreList.Weight(wararea)))

                        HistoryScoreList.Remove(targetarea)
                    End If

                    ' Only a strictly higher score replaces the best, so on ties the earlier
                    ' candidate is kept.
                    If score > bestscore Then
                        If alllog = True Then AddLog("NEW BEST SCORE = " + Str(score))
                        BestStrategy = group111
                        bestscore = score
                    Else
                        If alllog = True Then AddLog("OLD BEST SCORE = " + Str(bestscore))
                    End If

                    ' This progress line is written every STRATEGY_MOVEDIVIDER steps, whether or
                    ' not alllog is set.
                    If stepcounter Mod STRATEGY_MOVEDIVIDER = 0 Then AddLog(Str(stepcounter) + ") Bestscore=" + Str(bestscore) + ", CurrentScore = " + Str(score))


                Loop    'find best strategy
                ' The group's best is appended to this round's list, so after all groups are
                ' searched the list holds each searched corps's move, stance and referid entries.
                ' If no candidate beat the starting sentinel, nothing is added.
                If IsNothing(BestStrategy) = False Then

                    For listnr = 0 To BestStrategy.Counter
                        scorelist(AreaGroupRound).Add(BestStrategy.Id(listnr), BestStrategy.Weight(listnr), BestStrategy.Data1(listnr), BestStrategy.Data2(listnr), BestStrategy.Data3(listnr), BestStrategy.Data4(listnr), BestStrategy.Data5(listnr), False, False)
                    Next listnr

                End If

                If FullLog = True Then WriteLog("10_FindBestStrategy_02_arearound" + AreaGroupRound.ToString + "_" + CurrentAreaGroup.ToString)
                LogCounter = -1

            Next

        Loop    're-merge areagroups 


        ' Systematic pass: walks the corps one by one and tries each neighbouring area for one
        ' slot of the chain at a time, keeping any trial that beats bestscore; it also tries
        ' random sets of strategic corps. strategicinvasionlevel is at least 2 once the search
        ' loop has run, so this block runs.
        If strategicinvasionlevel > 0 Then
            AddLog("START SYSTEMATICAL CORTEX")
            ReDim CorpsStrategic(GroupCounter)


            ' maxarrows is the AirCap of the unit returned by GetBestCapHQ, and stays 0 when that
            ' returns -1. A fiftieth of it becomes the strength budget for strategic marks.
            targetarea = GetBestCapHQ(Game.Data.Turn)
            If targetarea > -1 Then maxarrows = Game.Data.UnitObj(targetarea).AirCap


            ReDim old_arrowstrategic(GroupCounter)
            Dim pass As Integer = 0
            ' Pass n varies slot n of each corps's chain (pass 1 varies the first area), keeping
            ' earlier slots and copying the new area into all later ones. Since the level is at
            ' most 4, at most four slots are varied.
            For pass = 1 To strategicinvasionlevel
                corpscounter = -1
                reffensharrow = -1
                scorepoints = 9999
                strategicdefenselevel = 0
                tempresult = 1
                ' Each iteration makes one trial for one corps and option. tempresult becomes 1
                ' only after a trial is scored, so an iteration that scores nothing ends the
                ' current pass. This happens when the corps has no entry, is event-driven or meets
                ' a skip rule, or when the last corps is done.
                Do While tempresult = 1
                    tempresult = 0
                    group111 = New SimpleList
                    ' Every trial starts from a fresh copy of the current best, so a rejected
                    ' trial leaves BestStrategy untouched and an accepted one becomes the base for
                    ' the next.
                    For listnr = 0 To BestStrategy.Counter
                        group111.Add(BestStrategy.Id(listnr), BestStrategy.Weight(listnr), BestStrategy.Data1(listnr), BestStrategy.Data2(listnr), BestStrategy.Data3(listnr), BestStrategy.Data4(listnr), BestStrategy.Data5(listnr), False, False)
                    Next listnr

                    If corpscounter = -1 Then
                        corpscounter = corpscounter + 1
                    End If

                    mp = group111.FindNr(corpscounter, -1, -1, -1, -1, -1)
                    If mp > -1 Then
                        ' The options for the varied slot are the supply-border areas of the
                        ' previous slot's area, plus staying there; strategicdefenselevel is that
                        ' border count plus 1. reffensharrow counts the trials: 0 to level - 1 go
                        ' through AreaSupplyBorder, and level itself is the stay trial. With 3
                        ' borders the level is 4, so trials 0 to 3 use borders and trial 4 stays.
                        If pass = 1 Then strategicdefenselevel = 1 + AreaSupplyBorderCount(CorpsStartLoc(corpscounter))
                        If pass = 2 Then strategicdefenselevel = 1 + AreaSupplyBorderCount(group111.Data1(mp))
                        If pass = 3 Then strategicdefenselevel = 1 + AreaSupplyBorderCount(group111.Data2(mp))
                        If pass = 4 Then strategicdefenselevel = 1 + AreaSupplyBorderCount(group111.Data3(mp))
                        If pass = 5 Then strategicdefenselevel = 1 + AreaSupplyBorderCount(group111.Data4(mp))
                        ' Once every option has been tried, the next corps is taken, its level is
                        ' recomputed and reffensharrow restarts at -1, so the increment below
                        ' makes its first trial 0.
                        If reffensharrow >= strategicdefenselevel Then
                            corpscounter = corpscounter + 1
                            If corpscounter <= GroupCounter Then
                                If pass = 1 Then strategicdefenselevel = 1 + AreaSupplyBorderCount(CorpsStartLoc(corpscounter))
                                If pass = 2 Then strategicdefenselevel = 1 + AreaSupplyBorderCount(group111.Data1(mp))
                                If pass = 3 Then strategicdefenselevel = 1 + AreaSupplyBorderCount(group111.Data2(mp))
                                If pass = 4 Then strategicdefenselevel = 1 + AreaSupplyBorderCount(group111.Data3(mp))
                                If pass = 5 Then strategicdefenselevel = 1 + AreaSupplyBorderCount(group111.Data4(mp))
                            End If
                            reffensharrow = -1
                        End If

                        If corpscounter <= GroupCounter AndAlso mp > -1 Then
                            forcerandom = 0
                            historyarea = -1
                            If TempGroupHQ(corpscounter) > -1 Then    '-1 indicates no HQ
                                historyarea = Game.Data.UnitObj(TempGroupHQ(corpscounter)).Historical
                                If historyarea > -1 AndAlso (Game.Data.HistoricalUnitObj(historyarea).TempAttack > -1 Or Game.Data.HistoricalUnitObj(historyarea).TempDefend > -1) Then forcerandom = 1
                            End If
                            ' Trials are skipped for event-driven corps, and in later passes for
                            ' chains that have already stopped. Pass 2 and up skip a corps whose
                            ' first area is its start; pass 3 and up skip one whose second area
                            ' equals its first; pass 4 skips one whose third area equals its
                            ' second.
                            If forcerandom = 0 And Not (pass > 1 And CorpsStartLoc(corpscounter) = group111.Data1(mp)) Then
                                If Not (pass > 2 And group111.Data2(mp) = group111.Data1(mp)) Then
                                    If Not (pass > 3 And group111.Data2(mp) = group111.Data3(mp)) Then
                                        If Not (pass > 4 And group111.Data3(mp) = group111.Data4(mp)) Then
                                            reffensharrow = reffensharrow + 1
                                            ' The last trial puts the previous slot's area back,
                                            ' with stance 1 in pass 1. The other trials take
                                            ' border number reffensharrow of that area, and in
                                            ' pass 1 set stance 3 because the corps leaves its
                                            ' start.
                                            If reffensharrow > strategicdefenselevel - 1 And mp > -1 Then

                                                If pass = 1 Then targetarea = CorpsStartLoc(corpscounter)
                                                If pass = 2 Then wararea = group111.Data1(mp)
                                                If pass = 3 Then wararea2 = group111.Data2(mp)
                                                If pass = 4 Then wararea3 = group111.Data3(mp)
                                                If pass = 5 Then wararea4 = group111.Data4(mp)
                                                If pass = 1 Then eventtype = 1
                                            Else
                                                If pass = 1 Then targetarea = AreaSupplyBorder(CorpsStartLoc(corpscounter), reffensharrow)
                                                If pass >= 2 Then mp = group111.FindNr(corpscounter, -1, -1, -1, -1, -1)
                                                If mp > -1 Then
                                                    If pass = 2 Then wararea = AreaSupplyBorder(group111.Data1(mp), reffensharrow)
                                                    If pass = 3 Then wararea2 = AreaSupplyBorder(group111.Data2(mp), reffensharrow)
                                                    If pass = 4 Then wararea3 = AreaSupplyBorder(group111.Data3(mp), reffensharrow)
                                                    If pass = 5 Then wararea4 = AreaSupplyBorder(group111.Data4(mp), reffensharrow)
                                                End If
                                                If pass = 1 Then eventtype = 3
                                            End If

                                            ' Pass 1 writes the candidate into all five slots,
                                            ' while pass n writes slots n to 5 and leaves earlier
                                            ' slots as found. In pass 1 the stance entry (id +
                                            ' 99000) is also updated.
                                            If mp > -1 Then
                                                If pass = 1 Then
                                                    group111.Data1(mp) = targetarea
                                                    group111.Data2(mp) = targetarea
                                                    group111.Data3(mp) = targetarea
                                                    group111.Data4(mp) = targetarea
                                                    group111.Data5(mp) = targetarea
                                                ElseIf pass = 2 Then
                                                    group111.Data2(mp) = wararea
                                                    group111.Data3(mp) = wararea
                                                    group111.Data4(mp) = wararea
                                                    group111.Data5(mp) = wararea
                                                ElseIf pass = 3 Then
                                                    group111.Data3(mp) = wararea2
                                                    group111.Data4(mp) = wararea2
                                                    group111.Data5(mp) = wararea2
                                                ElseIf pass = 4 Then
                                                    group111.Data4(mp) = wararea3
                                                    group111.Data5(mp) = wararea3
                                                ElseIf pass = 5 Then
                                                    group111.Data5(mp) = wararea4
                                                End If
                                                If pass = 1 Then
                                                    mp = group111.FindNr(corpscounter + 99000, -1, -1, -1, -1, -1)
                                                    If mp > -1 Then group111.Data1(mp) = eventtype
                                                End If

                                                ' The area-group For loop left CurrentAreaGroup at
                                                ' AreaGroupCount + 1, so it is set back to 1 before
                                                ' scoring.
                                                CurrentAreaGroup = 1
                                                ReDim CorpsStrategic(GroupCounter)
                                                ' Strategic marks: half the trials start from the
                                                ' best marks found so far with a budget of -1, so no
                                                ' corps is added; the rest start empty with a budget
                                                ' of maxarrows / 50. With maxarrows 1000 the budget
                                                ' is 20: a corps of start strength 12 is marked and
                                                ' leaves 8, after which a corps of strength 9 is
                                                ' refused.
                                                sc = maxarrows / 50
                                                If Rnd() < 0.5 Then
                                                    For historycounter = 0 To GroupCounter
                                                        CorpsStrategic(historycounter) = old_arrowstrategic(historycounter)
                                                    Next historycounter
                                                    sc = -1
                                                End If
                                                historycounter = 0
                                                ' On half the trials, up to movesize (0 to 99)
                                                ' random corps are drawn, possibly repeating. Each
                                                ' is marked when its start strength is below the
                                                ' remaining budget and its GroupType is 5 or less.
                                                movesize = CInt(Rnd() * 99)
                                                If Rnd() < 0.5 Then
                                                    Do While historycounter < movesize
                                                        historycounter = historycounter + 1
                                                        randomnumber = CInt(Int(Rnd() * (GroupCounter + 1)))
                                                        If corpsstartStrength(randomnumber) < sc And GroupType(randomnumber) <= 5 Then
                                                            CorpsStrategic(randomnumber) = True
                                                            sc = sc - corpsstartStrength(randomnumber)
                                                        End If
                                                    Loop
                                                End If
                                                ' The third argument reuses the step fraction left
                                                ' by the search, where stepcounter ended equal to
                                                ' maxstepcounter, normally giving 1.
                                                score = GetStrategyScore(group111, False, stepcounter / maxstepcounter)

                                                ' A better trial becomes the new best, and its
                                                ' strategic marks are saved to old_arrowstrategic so
                                                ' later trials and the final restore use them.
                                                If score > bestscore Then
                                                    AddLog("GROUP " + GroupName(corpscounter) + " MOVE = " + Str(reffensharrow) + "/" + Str(strategicdefenselevel))

                                                    AddLog(Str(stepcounter) + ") New Bestscore=" + Str(bestscore) + ", CurrentScore = " + Str(score))
                                                    BestStrategy = group111
                                                    bestscore = score
                                                    For listnr = 0 To GroupCounter
                                                        If CorpsStrategic(listnr) = True Then AddLog("GROUP " + GroupName(listnr) + " is STRATEGIC")
                                                        old_arrowstrategic(listnr) = CorpsStrategic(listnr)
                                                    Next listnr
                                                End If

                                                ' Progress is shown on the first trial of every
                                                ' fifth corps.
                                                If reffensharrow = 0 And corpscounter Mod 5 = 0 Then
                                                    Game.EditObj.AIProgressMax = GroupCounter
                                                    Game.EditObj.AIProgressNow = corpscounter
                                                    If AreaGroupCount > 1 Then Game.EditObj.TempAIString = "Systematical finetuning. Round " + Str(pass) Else Game.EditObj.TempAIString = "Systematical finetuning. Round " + Str(pass)
                                                End If
                                                tempresult = 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If


                    End If
                Loop  'systemativalstrategic

            Next pass
            ' CorpsStrategic ends up holding the marks of the best trial, not those of the last
            ' trial scored.
            For listnr = 0 To GroupCounter
                CorpsStrategic(listnr) = old_arrowstrategic(listnr)
            Next listnr

            ' This round's list is replaced with the tuned best, so the final copy below picks up
            ' the systematic changes.
            scorelist(AreaGroupRound) = New SimpleList
            For listnr = 0 To BestStrategy.Counter
                scorelist(AreaGroupRound).Add(BestStrategy.Id(listnr), BestStrategy.Weight(listnr), BestStrategy.Data1(listnr), BestStrategy.Data2(listnr), BestStrategy.Data3(listnr), BestStrategy.Data4(listnr), BestStrategy.Data5(listnr), False, False)
            Next listnr
            If FullLog = True Then WriteLog("10_FindBestStrategy_03_systematical_cortex")
            LogCounter = -1
        End If 'Systematical Cortex
        ' BestStrategy ends as a separate new list copied from the last round's list, not as a
        ' shared reference to it.
        BestStrategy = New SimpleList
        If IsNothing(scorelist(AreaGroupRound)) = False Then

            For listnr = 0 To scorelist(AreaGroupRound).Counter
                BestStrategy.Add(scorelist(AreaGroupRound).Id(listnr), scorelist(AreaGroupRound).Weight(listnr), scorelist(AreaGroupRound).Data1(listnr), scorelist(AreaGroupRound).Data2(listnr), scorelist(AreaGroupRound).Data3(listnr), scorelist(AreaGroupRound).Data4(listnr), scorelist(AreaGroupRound).Data5(listnr), False, False)
            Next listnr

        End If
        ' CurrentAreaGroup is left at 1 instead of the value the group loop left behind.
        CurrentAreaGroup = 1
    End Sub 'Find Strategy

End Class
