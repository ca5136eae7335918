' Regroups the current regime's AI land groups for this turn. It first flood-fills friendly supply
' outward from supply-source areas. It then rebuilds each group's unit count and strength and
' merges groups that duplicate each other's source, target and start area. Finally it carves new
' alarm, detachment and reinforcement groups out of existing ones. All group data lives in
' parallel arrays indexed by group number from 0 to GroupCounter, and units point into them
' through AIGroup, TempGroup and the flank fields. Every step that adds or removes a group must
' therefore grow, shift or renumber those arrays and unit fields together. FriendlySupply and
' AreaOwner are filled before the splitting passes that read them.
Option Strict Off
Option Explicit On

Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO.Directory
Imports System.IO.Path


Partial Public Class NewAIClass


    ''' <summary>
    ''' When alllog is True, each phase and each moved or merged unit is written with AddLog; the
    ''' regrouping itself is the same either way.
    ''' </summary>
    Public Sub ReOrderGroups(ByVal alllog As Boolean)
        Dim att As Integer
        ' Local per-group unit count, sized from GroupCounter on entry and grown with ReDim
        ' Preserve wherever the group arrays grow, so it always has a slot for every group index.
        Dim analysedhis(GroupCounter) As Integer
        ' ReDim without Preserve sets every entry to zero, so group strength is rebuilt from unit
        ' power below rather than carried over from earlier calls.
        ReDim CorpsStrength(GroupCounter)
        ' Runs before any TempCategory test in this method.
        MakeTempCategories(False)


        Dim tempoutput As SimpleList
        Dim tempoutput2 As SimpleList
        Dim bestvalue As Single


        Dim b As Integer
        Dim temparea As Integer
        Dim supply As Integer
        Dim neighbours As Integer
        Dim counterrr As Integer
        Dim counterrr2 As Integer
        Dim hisunit As Integer
        Dim i As Integer
        Dim j As Integer
        Dim gloc As Coordinate
        Dim x As Integer
        Dim VictoryMapDist(AreaCount) As Integer
        Dim FrontMapDist(AreaCount) As Integer
        ' Friendly supply flag per area: 1 for sources and for areas reached by the flood fill, 0
        ' otherwise.
        ReDim FriendlySupply(AreaCount)
        ReDim EnemySupply(AreaCount)
        ' Flood-fill step number per area: 1 for sources, n+1 for an area first reached from a
        ' step-n area, and 0 for not yet reached.
        ReDim atemp2(AreaCount)
        If alllog = True Then
            AddLog("REORDER GROUPS")
            AddLog("")
        End If

        If alllog = True Then AddLog("")
        If alllog = True Then AddLog("Supply Providing Areas:")
        ' With RuleVar(335) above zero, supply sources come from the regime's slot table;
        ' otherwise every area is asked IsAreaSupplySource.
        If game.Data.RuleVar(335) > 0 Then
            supply = 0
            For i = 0 To 3
                ' Reads four entries from the slot table, four slots apart, starting at the base
                ' index in RuleVar(335). Offset 3 gates an entry, and offsets 0 and 1 give a hex x
                ' and y. Example with base 100 and i = 1: gate slot 107, x slot 104, y slot 105.
                If game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 3 + (i * 4)) > 0 Then
                    ' Results of 0 or less are skipped below.
                    temparea = AreaMatrixWide(game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 0 + (i * 4)), game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 1 + (i * 4)))
                    ' supply is cleared once before the loop, so after the loop it is 1 if any
                    ' gated entry is friendly.
                    If temparea > 0 Then
                        ' A listed area is a source only if the hex at its centre belongs to the
                        ' current regime.
                        If temparea > 0 And GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(temparea).x, AreaCenter(temparea).y).Regime) = GetGameDataTurn() Then
                            supply = 1
                            atemp2(temparea) = 1
                            FriendlySupply(temparea) = 1
                            If alllog = True Then AddLog(GetAreaName(temparea, True))
                        End If
                    End If

                    counterrr = 0
                End If
            Next
        Else
            ' supply stays at its declared 0 unless a source is found, and with no source the
            ' flood loop below never runs.
            For i = 0 To AreaCount
                If IsAreaSupplySource(i, game.Data.Turn) Then
                    supply = 1
                    atemp2(i) = 1
                    FriendlySupply(i) = 1
                    If alllog = True Then AddLog(GetAreaName(i, True))
                End If
            Next
        End If



        If alllog = True Then AddLog("")
        If alllog = True Then AddLog("Areas in supply:")

        ' counterrr is 0 here, so the first pass expands the step-1 sources. Each pass expands
        ' only areas marked with the current step, and the loop ends on the first pass that marks
        ' nothing new. Example: source A = 1, its friendly neighbour B = 2, B's friendly neighbour
        ' C = 3, then a pass finding nothing stops.
        While supply = 1
            supply = 0
            counterrr += 1
            For temparea = 1 To AreaCount
                If atemp2(temparea) = counterrr Then
                    For neighbours = 0 To AreaSupplyBorderCount(temparea)
                        b = AreaSupplyBorderEither(temparea, neighbours)
                        If atemp2(b) = 0 Then
                            ' Supply spreads only across a narrow border or a sea connection,
                            ' never to the area itself. The atemp2 test above keeps an area from
                            ' being marked twice.
                            If (AreaNarrowBorder(temparea, b) > 0 Or AreaSeaConnect(temparea, b) = True) And Not temparea = b Then
                                ' An area owned by anyone else blocks the spread, so supply cannot
                                ' pass through enemy or neutral areas.
                                If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(b).x, AreaCenter(b).y).Regime) = GetGameDataTurn() Then
                                    atemp2(b) = atemp2(temparea) + 1
                                    supply = 1
                                    FriendlySupply(b) = 1
                                    If alllog = True Then AddLog(GetAreaName(b, True))
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        End While

        If alllog = True Then AddLog("")
        If alllog = True Then AddLog("Re-ordering of groups:")

        ' Grows GroupCounter and every group array to the highest AIGroup held by a qualifying
        ' unit, so indexing by AIGroup in the counting loop stays in range.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 AndAlso GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() And game.Data.UnitObj(i).AIGroup > -1 And Not game.Data.UnitObj(i).IsHQ And game.Data.UnitObj(i).TempCategory = 1 Then
                If game.Data.UnitObj(i).AIGroup > GroupCounter Then
                    GroupCounter = game.Data.UnitObj(i).AIGroup

                    ReDim Preserve GroupName(GroupCounter)
                    ReDim Preserve GroupType(GroupCounter)
                    ReDim Preserve GroupHis(GroupCounter)
                    ReDim Preserve GroupAttack(GroupCounter)
                    ReDim Preserve CorpsTopGroup(GroupCounter)

                    ReDim Preserve GroupDefend(GroupCounter)
                    ReDim Preserve CorpsTopGroup(GroupCounter)

                    ReDim Preserve GroupFallBack(GroupCounter)
                    ReDim Preserve GroupFollowUp(GroupCounter)
                    ReDim Preserve CorpsSource(GroupCounter)
                    ReDim Preserve CorpsTarget(GroupCounter)
                    ReDim Preserve CorpsLandStrength(GroupCounter)

                    ReDim Preserve CorpsStrength(GroupCounter)
                    ReDim Preserve CorpsEngineer(GroupCounter)
                    ReDim Preserve CorpsStance(GroupCounter)
                    ReDim Preserve analysedhis(GroupCounter)
                    ReDim Preserve CorpsStartLoc(GroupCounter)
                End If
            End If
        Next


        ' Counts units and sums GetUnitPower per group. A unit with a TempGroup other than -1 is
        ' credited to that group instead of its AIGroup.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 AndAlso GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() And game.Data.UnitObj(i).AIGroup > -1 And Not game.Data.UnitObj(i).IsHQ And game.Data.UnitObj(i).TempCategory = 1 Then
                If game.Data.UnitObj(i).TempGroup = -1 Then
                    analysedhis(game.Data.UnitObj(i).AIGroup) += 1
                    CorpsStrength(game.Data.UnitObj(i).AIGroup) += GetUnitPower(i, False, -1, -1, -1, -1, False, 5.0F, False, False, False)
                Else
                    analysedhis(game.Data.UnitObj(i).TempGroup) += 1
                    CorpsStrength(game.Data.UnitObj(i).TempGroup) += GetUnitPower(i, False, -1, -1, -1, -1, False, 5.0F, False, False, False)
                End If
            End If
        Next

        ' AreaOwner keeps the raw regime of each area's centre hex; later tests pass it through
        ' GetRegime or the hostility checks.
        For temparea = 1 To AreaCount
            AreaOwner(temparea) = game.Data.MapObj(0).HexObj(AreaCenter(temparea).x, AreaCenter(temparea).y).Regime
        Next


        '***************************************SPLIT UP CORPS IF SAME SOURCE AND TARGET
        For i = GroupCounter To 0 Step -1
            ' Walking groups from the highest index down, only groups with type below 1 are merge
            ' candidates, plus types 1 and 5 when RuleVar(800) is 1. Partners must have type 5 or
            ' lower.
            If GroupType(i) < 1 Or ((GroupType(i) = 1 Or GroupType(i) = 5) And game.Data.RuleVar(800) = 1) Then
                For j = 0 To GroupCounter
                    If CorpsSource(i) = CorpsSource(j) And Not i = j And GroupType(j) <= 5 Then
                        ' The merge is refused if the combined unit count exceeds 40. Example: 25
                        ' + 15 = 40 merges, 25 + 16 = 41 does not.
                        If analysedhis(i) + analysedhis(j) <= 40 Then
                            If CorpsTarget(i) = CorpsTarget(j) Then
                                If CorpsStartLoc(i) = CorpsStartLoc(j) Then
                                    counterrr2 = 1

                                    If counterrr2 = 1 Then
                                        ' att is the group that disappears and x the one that
                                        ' absorbs it. When the partner j has type below 5, j is
                                        ' absorbed into i; otherwise i is absorbed into j.
                                        If GroupType(j) < 5 Then
                                            att = j
                                            x = i
                                        Else
                                            att = i
                                            x = j
                                        End If

                                        ' GetGroupHQ returns a unit index, or -1 when the group
                                        ' has none. The merge needs an HQ on the surviving group
                                        ' that is not flagged by HasThisHQNoSplit, because its
                                        ' orders are copied next.
                                        b = GetGroupHQ(x)
                                        If b > -1 Then
                                            If Not HasThisHQNoSplit(b) = True Then
                                                If alllog = True Then AddLog("REMOVING group " & GroupName(att) & " by adding it to " & GroupName(x))
                                                If alllog = True Then AddLog("we do this when a kampfgruppe (not a corps) is exactly mirroring a regular corps or other kampfgruppe group in defend and attack")


                                                ' The counts and strength of att move into x before
                                                ' att's slot is overwritten by the shift below.
                                                analysedhis(x) += analysedhis(att)
                                                For counterrr = 0 To game.Data.UnitCounter
                                                    ' And binds tighter than Or, so this selects units
                                                    ' in att plus units of x currently lent to att. Each
                                                    ' gets AIGroup x, has its TempGroup cleared and
                                                    ' copies every order field from x's HQ unit b.
                                                    If game.Data.UnitObj(counterrr).PreDef = -1 AndAlso (game.Data.UnitObj(counterrr).AIGroup = att Or game.Data.UnitObj(counterrr).AIGroup = x And game.Data.UnitObj(counterrr).TempGroup = att) AndAlso GetRegime(game.Data.UnitObj(counterrr).Regime) = GetGameDataTurn() And game.Data.UnitObj(counterrr).PreDef = -1 Then
                                                        game.Data.UnitObj(counterrr).AIGroup = x
                                                        game.Data.UnitObj(counterrr).TempGroup = -1

                                                        game.Data.UnitObj(counterrr).AIAttack = game.Data.UnitObj(b).AIAttack
                                                        game.Data.UnitObj(counterrr).AIDefend = game.Data.UnitObj(b).AIDefend
                                                        game.Data.UnitObj(counterrr).AIFollowup = game.Data.UnitObj(b).AIFollowup
                                                        game.Data.UnitObj(counterrr).AIFallback = game.Data.UnitObj(b).AIFallback
                                                        game.Data.UnitObj(counterrr).AIAttackStyle = game.Data.UnitObj(b).AIAttackStyle
                                                        game.Data.UnitObj(counterrr).AILeftFlank = game.Data.UnitObj(b).AILeftFlank
                                                        game.Data.UnitObj(counterrr).AIRightFlank = game.Data.UnitObj(b).AIRightFlank
                                                    End If
                                                Next counterrr

                                                ' Units outside x that still have att as TempGroup
                                                ' are released, since that group index is about to
                                                ' be reused by the next group.
                                                For counterrr = 0 To game.Data.UnitCounter
                                                    If game.Data.UnitObj(counterrr).PreDef = -1 AndAlso game.Data.UnitObj(counterrr).AIGroup <> x And game.Data.UnitObj(counterrr).TempGroup = att AndAlso GetRegime(game.Data.UnitObj(counterrr).Regime) = GetGameDataTurn() And game.Data.UnitObj(counterrr).PreDef = -1 Then
                                                        game.Data.UnitObj(counterrr).TempGroup = -1
                                                    End If
                                                Next counterrr
                                                CorpsStrength(x) += CorpsStrength(att)


                                                ' Deletes slot att by moving each later entry down
                                                ' one. Example: GroupCounter 4 and att 2 move
                                                ' entries 3 and 4 into 2 and 3, and GroupCounter
                                                ' becomes 3.
                                                For counterrr = att To GroupCounter - 1
                                                    GroupType(counterrr) = GroupType(counterrr + 1)
                                                    GroupName(counterrr) = GroupName(counterrr + 1)
                                                    GroupHis(counterrr) = GroupHis(counterrr + 1)
                                                    CorpsTarget(counterrr) = CorpsTarget(counterrr + 1)
                                                    CorpsSource(counterrr) = CorpsSource(counterrr + 1)
                                                    CorpsStrength(counterrr) = CorpsStrength(counterrr + 1)
                                                    CorpsEngineer(counterrr) = CorpsEngineer(counterrr + 1)
                                                    CorpsStance(counterrr) = CorpsStance(counterrr + 1)
                                                    CorpsStartLoc(counterrr) = CorpsStartLoc(counterrr + 1)
                                                    CorpsLandStrength(counterrr) = CorpsLandStrength(counterrr + 1)
                                                Next counterrr

                                                GroupCounter = GroupCounter - 1

                                                ' Renumbers unit references to match the shift: any
                                                ' AIGroup or flank index at or above att drops by
                                                ' one. Flank values of -1 never change because att
                                                ' is at least 0. Units just merged into x follow x
                                                ' when x is above att.
                                                For counterrr = 0 To game.Data.UnitCounter
                                                    If game.Data.UnitObj(counterrr).PreDef = -1 Then
                                                        If game.Data.UnitObj(counterrr).AIGroup >= att And GetRegime(game.Data.UnitObj(counterrr).Regime) = GetGameDataTurn() Then
                                                            game.Data.UnitObj(counterrr).AIGroup = game.Data.UnitObj(counterrr).AIGroup - 1
                                                        End If

                                                        If game.Data.UnitObj(counterrr).AILeftFlank >= att And GetRegime(game.Data.UnitObj(counterrr).Regime) = GetGameDataTurn() Then
                                                            game.Data.UnitObj(counterrr).AILeftFlank = game.Data.UnitObj(counterrr).AILeftFlank - 1
                                                        End If

                                                        If game.Data.UnitObj(counterrr).AIRightFlank >= att And GetRegime(game.Data.UnitObj(counterrr).Regime) = GetGameDataTurn() Then
                                                            game.Data.UnitObj(counterrr).AIRightFlank = game.Data.UnitObj(counterrr).AIRightFlank - 1
                                                        End If
                                                    End If
                                                Next

                                                ' The For bound on j was fixed when the loop
                                                ' started, so leaving here stops j from running past
                                                ' the reduced GroupCounter after the shift.
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next j
            End If

        Next
        '*****************************************************************************************GROUP INITIALIZATION
        For counterrr = 0 To GroupCounter
            ' The per-group counts are recomputed from scratch because the merge shift moved the
            ' other group arrays but not analysedhis.
            analysedhis(counterrr) = 0
        Next

        For counterrr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(counterrr).PreDef = -1 AndAlso GetRegime(game.Data.UnitObj(counterrr).Regime) = GetGameDataTurn() And game.Data.UnitObj(counterrr).AIGroup > -1 And Not game.Data.UnitObj(counterrr).IsHQ And game.Data.UnitObj(counterrr).TempCategory = 1 Then
                If game.Data.UnitObj(counterrr).TempGroup = -1 Then
                    analysedhis(game.Data.UnitObj(counterrr).AIGroup) += 1
                Else
                    analysedhis(game.Data.UnitObj(counterrr).TempGroup) += 1
                End If
            End If
        Next


        i = i
        ' Alarm groups are created when RuleVar(827) is 0, or when it is 2 and this side is the
        ' Attacker.
        If game.Data.RuleVar(827) = 0 Or (game.Data.RuleVar(827) = 2 And Attacker = True) Then
            For i = 1 To AreaCount
                If GetRegime(AreaOwner(i)) = GetGameDataTurn() Then
                    For j = 1 To AreaCount
                        ' Looks for an own area i next to an area j that has AreaStartEnemy above
                        ' 0, an owner and the same FriendlySupply flag as i. Both must be in
                        ' supply or both out of it.
                        If AreaStartEnemy(j) > 0 And AreaOwner(j) > -1 And FriendlySupply(j) = FriendlySupply(i) Then
                            If AreaNarrowBorder(i, j) > 0 And game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, AreaOwner(j)) = True Then
                                counterrr = 0
                                For counterrr2 = 0 To GroupCounter
                                    ' Area i counts as covered if any group uses it as source,
                                    ' target or start area. The alarm group created below has
                                    ' source i, so later j for the same i find it covered, unless
                                    ' that group is removed again for lack of units.
                                    If CorpsSource(counterrr2) = i Or CorpsTarget(counterrr2) = i Or CorpsStartLoc(counterrr2) = i Then
                                        counterrr = 1
                                    End If
                                Next counterrr2
                                If counterrr = 0 Then
                                    tempoutput = New SimpleList
                                    For att = 0 To GroupCounter
                                        ' A donor group needs a source, positive strength and more
                                        ' than 3 units. It also needs an HQ not flagged by
                                        ' HasThisHQNoSplit and GetAbsoluteTempUnits below 1.
                                        If CorpsSource(att) > -1 And CorpsStrength(att) > 0 And analysedhis(att) > 3 AndAlso Not HasThisHQNoSplit(GetGroupHQ(att)) AndAlso GetAbsoluteTempUnits(att) < 1 Then
                                            temparea = AreaSteps(CorpsSource(att), i)
                                            ' temparea is reused for the area step count from the
                                            ' donor's source to i. Zero steps is excluded; the
                                            ' limit is 1 step for the Attacker and 2 otherwise.
                                            If temparea > 0 And ((temparea <= 1 And Attacker = True) Or (temparea <= 2 And Not Attacker = True)) Then
                                                b = CorpsStrength(att)
                                                ' The donor score is strength times steps. Example:
                                                ' strength 120 at 1 step scores 120, strength 50 at
                                                ' 2 steps scores 100.
                                                tempoutput.Add(att, b * temparea, 0, 0, 0, 0, 0, True, False)
                                            End If
                                        End If
                                    Next att

                                    If tempoutput.Counter > -1 Then

                                        ' After sorting, the donor is the first entry,
                                        ' tempoutput.Id(0).
                                        tempoutput.Sort()
                                        'sort array


                                        x = tempoutput.Id(0)


                                        ' The new group takes index GroupCounter + 1. ReDim
                                        ' Preserve keeps all existing entries and adds one zeroed
                                        ' slot to each array.
                                        GroupCounter = GroupCounter + 1
                                        ReDim Preserve GroupName(GroupCounter)
                                        ReDim Preserve GroupType(GroupCounter)
                                        ReDim Preserve GroupHis(GroupCounter)
                                        ReDim Preserve GroupAttack(GroupCounter)

                                        ReDim Preserve CorpsTopGroup(GroupCounter)
                                        ReDim Preserve GroupDefend(GroupCounter)

                                        ReDim Preserve GroupFallBack(GroupCounter)
                                        ReDim Preserve GroupFollowUp(GroupCounter)
                                        ReDim Preserve CorpsSource(GroupCounter)
                                        ReDim Preserve CorpsTarget(GroupCounter)
                                        ReDim Preserve CorpsStrength(GroupCounter)
                                        ReDim Preserve CorpsLandStrength(GroupCounter)

                                        ReDim Preserve CorpsEngineer(GroupCounter)
                                        ReDim Preserve CorpsStance(GroupCounter)

                                        ReDim Preserve analysedhis(GroupCounter)
                                        ReDim Preserve CorpsStartLoc(GroupCounter)
                                        ' The alarm group defends area i: type 1, no target,
                                        ' stance 1.
                                        GroupName(GroupCounter) = "ALARMGROUP " & GetAreaName(i, False)
                                        GroupType(GroupCounter) = 1
                                        GroupHis(GroupCounter) = -1
                                        CorpsSource(GroupCounter) = i
                                        CorpsTopGroup(GroupCounter) = -1
                                        CorpsTarget(GroupCounter) = -1
                                        CorpsStrength(GroupCounter) = 0
                                        CorpsStance(GroupCounter) = 1
                                        CorpsEngineer(GroupCounter) = False

                                        att = GroupCounter
                                        If alllog = True Then AddLog("SPLITTING group " & GroupName(x) & " and creating " & GroupName(att))
                                        If alllog = True Then AddLog("we do this when there is a threatened area with no group defending this.")

                                        tempoutput2 = New SimpleList
                                        For counterrr = 0 To game.Data.UnitCounter
                                            ' Candidate units are the donor's non-HQ members in
                                            ' this regime, excluding TempCategory 3.
                                            If game.Data.UnitObj(counterrr).PreDef = -1 AndAlso GetRegime(game.Data.UnitObj(counterrr).Regime) = GetGameDataTurn() And game.Data.UnitObj(counterrr).AIGroup = x And Not game.Data.UnitObj(counterrr).IsHQ AndAlso game.Data.UnitObj(counterrr).TempCategory <> 3 Then
                                                ' The sort key is 100 times the distance to the
                                                ' centre of i, divided by 10 for TempCategory 1 so
                                                ' those units rank as much closer. Example: distance
                                                ' 4 gives 400, or 40 for a category 1 unit.
                                                temparea = 100 * game.HandyFunctionsObj.Distance(game.Data.UnitObj(counterrr).X, game.Data.UnitObj(counterrr).Y, 0, AreaCenter(i).x, AreaCenter(i).y, 0, 9999)
                                                If game.Data.UnitObj(counterrr).TempCategory = 1 Then
                                                    temparea = temparea / 10
                                                End If
                                                tempoutput2.Add(counterrr, temparea, 0, 0, 0, 0, 0, True, False)
                                            End If
                                        Next counterrr

                                        temparea = 0
                                        b = 0
                                        counterrr = 0
                                        counterrr2 = 0
                                        supply = 0
                                        bestvalue = GetRatioOnArea(i)


                                        tempoutput2.Sort() 'sort array

                                        ' With an empty candidate list nothing moves and b stays
                                        ' 0, so the new group is removed below.
                                        If tempoutput2.Counter > -1 Then
                                            For counterrr = 0 To tempoutput2.Counter
                                                ' Data1 set to 1 marks a unit already moved, so it
                                                ' is skipped when its turn in the outer loop comes.
                                                If tempoutput2.Data1(counterrr) <> 1 Then
                                                    counterrr2 += 1
                                                    ' temparea now totals the power moved so far. Taking
                                                    ' continues while that total is at most a third of
                                                    ' the donor's strength and twice the total is at
                                                    ' most the enemy on i. The test runs before adding,
                                                    ' so the last unit may overshoot. Example: donor 90,
                                                    ' 20 moved, a 15-power unit still goes and makes 35.
                                                    If temparea <= CorpsStrength(x) / 3 And temparea * 2 <= GetEnemyOnArea(i) Then
                                                        If game.Data.UnitObj(tempoutput2.Id(counterrr)).Historical > -1 Then
                                                            ' A unit with Historical above -1 brings every
                                                            ' untaken unit with the same Historical value,
                                                            ' including itself. Each one is re-tested against
                                                            ' the limits before it moves.
                                                            For hisunit = 0 To tempoutput2.Counter
                                                                If tempoutput2.Data1(hisunit) <> 1 AndAlso game.Data.UnitObj(tempoutput2.Id(counterrr)).Historical = game.Data.UnitObj(tempoutput2.Id(hisunit)).Historical Then
                                                                    If temparea <= CorpsStrength(x) / 3 And temparea * 2 < GetEnemyOnArea(i) Then
                                                                        b += 1
                                                                        temparea = temparea + GetUnitPower(tempoutput2.Id(hisunit), False, -1, -1, -1, -1, False, 5.0F, False, False, False)
                                                                        supply = supply + GetUnitPower(tempoutput2.Id(hisunit), False, -1, -1, -1, -1, False, 5.0F, False, False, False)


                                                                        If alllog = True Then AddLog("SPLITTING HIS.UNIT " & game.Data.UnitObj(tempoutput2.Id(hisunit)).Name)
                                                                        ' Moved units join the new group with orders to
                                                                        ' defend i, no attack, follow-up, fallback or
                                                                        ' flanks, and attack style 1.
                                                                        game.Data.UnitObj(tempoutput2.Id(hisunit)).AIGroup = att
                                                                        game.Data.UnitObj(tempoutput2.Id(hisunit)).AIAttack = -1
                                                                        game.Data.UnitObj(tempoutput2.Id(hisunit)).AIDefend = i
                                                                        game.Data.UnitObj(tempoutput2.Id(hisunit)).AIFollowup = -1
                                                                        game.Data.UnitObj(tempoutput2.Id(hisunit)).AIFallback = -1
                                                                        game.Data.UnitObj(tempoutput2.Id(hisunit)).AILeftFlank = -1
                                                                        game.Data.UnitObj(tempoutput2.Id(hisunit)).AIRightFlank = -1
                                                                        game.Data.UnitObj(tempoutput2.Id(hisunit)).AIAttackStyle = 1
                                                                        tempoutput2.Data1(hisunit) = 1
                                                                    End If
                                                                End If
                                                            Next hisunit
                                                        Else

                                                            ' Power is a Single and is converted to Integer
                                                            ' here; Option Strict Off permits this.
                                                            temparea = temparea + GetUnitPower(tempoutput2.Id(counterrr), False, -1, -1, -1, -1, False, 5.0F, False, False, False)
                                                            supply = supply + GetUnitPower(tempoutput2.Id(counterrr), False, -1, -1, -1, -1, False, 5.0F, False, False, False)
                                                            b += 1
                                                            If alllog = True Then AddLog("SPLITTING UNIT " & game.Data.UnitObj(tempoutput2.Id(counterrr)).Name)
                                                            game.Data.UnitObj(tempoutput2.Id(counterrr)).AIGroup = att
                                                            game.Data.UnitObj(tempoutput2.Id(counterrr)).AIAttack = -1
                                                            game.Data.UnitObj(tempoutput2.Id(counterrr)).AIDefend = i
                                                            game.Data.UnitObj(tempoutput2.Id(counterrr)).AIFollowup = -1
                                                            game.Data.UnitObj(tempoutput2.Id(counterrr)).AIFallback = -1
                                                            game.Data.UnitObj(tempoutput2.Id(counterrr)).AILeftFlank = -1
                                                            game.Data.UnitObj(tempoutput2.Id(counterrr)).AIRightFlank = -1
                                                            game.Data.UnitObj(tempoutput2.Id(counterrr)).AIAttackStyle = 1
                                                            tempoutput2.Data1(counterrr) = 1
                                                        End If
                                                    End If
                                                End If
                                            Next counterrr
                                        End If
                                        ' If no unit moved, lowering GroupCounter discards the new
                                        ' slot. The arrays keep their size and the slot is
                                        ' overwritten by the next group created.
                                        If b = 0 Then
                                            If alllog = True Then AddLog("IMMEDIATLY REMOVING AGAIN BCAUESE WE COULD FIND NO UNITS")
                                            GroupCounter = GroupCounter - 1
                                        End If

                                        ' The donor's count and strength drop by what moved,
                                        ' clamped at 0. Later areas in this pass then see the
                                        ' reduced figures, and a donor left with 3 or fewer units
                                        ' or zero strength stops qualifying.
                                        analysedhis(x) = analysedhis(x) - b
                                        CorpsStrength(x) = CorpsStrength(x) - supply
                                        If CorpsStrength(x) < 0 Then CorpsStrength(x) = 0
                                    End If
                                End If
                            End If
                        End If
                    Next j
                End If

            Next
        End If

        ' Detachments for attack are created only when RuleVar(827) is 0 and this side is the
        ' Attacker.
        If game.Data.RuleVar(827) = 0 AndAlso Attacker = True Then
            For i = 1 To AreaCount
                If GetRegime(AreaOwner(i)) <> GetGameDataTurn() Then
                    For j = 1 To AreaCount
                        ' Pairs a hostile area i with an own area j that shares a narrow border
                        ' with it.
                        If GetRegime(AreaOwner(j)) = GetGameDataTurn() AndAlso game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, AreaOwner(i)) = True And AreaNarrowBorder(i, j) > 0 Then
                            counterrr = 0
                            For counterrr2 = 0 To GroupCounter
                                ' The pair counts as covered if a group of type 5 or lower already
                                ' runs from j to i, or holds j with no target or with j as target.
                                ' A detachment created below has source j and target i, so the
                                ' same pair is not served twice.
                                If GroupType(counterrr2) <= 5 And (CorpsSource(counterrr2) = j And CorpsTarget(counterrr2) = i) Then
                                    counterrr = 1
                                End If
                                If GroupType(counterrr2) <= 5 And (CorpsSource(counterrr2) = j And (CorpsTarget(counterrr2) = -1 Or CorpsTarget(counterrr2) = j)) Then
                                    counterrr = 1
                                End If
                            Next counterrr2
                            ' A detachment is made only when GetRatioOnArea(i) is below 2.5.
                            If counterrr = 0 And GetRatioOnArea(i) < 2.5 Then
                                tempoutput = New SimpleList
                                For att = 0 To GroupCounter
                                    If CorpsSource(att) > -1 And CorpsStrength(att) > 0 And analysedhis(att) > 3 AndAlso Not HasThisHQNoSplit(GetGroupHQ(att)) AndAlso GetAbsoluteTempUnits(att) < 1 Then
                                        temparea = AreaSteps(CorpsSource(att), i)
                                        ' Only donors exactly 1 step from i qualify, so the score
                                        ' below equals the donor's strength.
                                        If temparea > 0 And temparea <= 1 Then
                                            b = CorpsStrength(att)
                                            tempoutput.Add(att, b / temparea, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                Next att

                                If tempoutput.Counter > -1 Then

                                    ' Unlike the alarm case, the donor here is the last entry
                                    ' after sorting, tempoutput.Id(tempoutput.Counter).
                                    tempoutput.Sort()
                                    'sort array
                                    x = tempoutput.Id(tempoutput.Counter)


                                    GroupCounter = GroupCounter + 1
                                    ReDim Preserve GroupName(GroupCounter)
                                    ReDim Preserve GroupType(GroupCounter)
                                    ReDim Preserve GroupHis(GroupCounter)
                                    ReDim Preserve GroupAttack(GroupCounter)

                                    ReDim Preserve CorpsTopGroup(GroupCounter)
                                    ReDim Preserve GroupDefend(GroupCounter)

                                    ReDim Preserve GroupFallBack(GroupCounter)
                                    ReDim Preserve GroupFollowUp(GroupCounter)
                                    ReDim Preserve CorpsSource(GroupCounter)
                                    ReDim Preserve CorpsTarget(GroupCounter)
                                    ReDim Preserve CorpsStrength(GroupCounter)
                                    ReDim Preserve CorpsLandStrength(GroupCounter)

                                    ReDim Preserve CorpsEngineer(GroupCounter)
                                    ReDim Preserve CorpsStance(GroupCounter)

                                    ReDim Preserve analysedhis(GroupCounter)
                                    ReDim Preserve CorpsStartLoc(GroupCounter)
                                    GroupName(GroupCounter) = "DETACHMENT" & GetAreaName(i, False)
                                    GroupType(GroupCounter) = 1
                                    CorpsTopGroup(GroupCounter) = -1
                                    GroupHis(GroupCounter) = -1
                                    CorpsSource(GroupCounter) = j
                                    CorpsTarget(GroupCounter) = i
                                    CorpsStrength(GroupCounter) = 0
                                    ' Stance 3 here matches the attack style 3 given to the moved
                                    ' units, against stance and style 1 for alarm groups.
                                    CorpsStance(GroupCounter) = 3
                                    CorpsEngineer(GroupCounter) = False

                                    att = GroupCounter
                                    If alllog = True Then AddLog("SPLITTING group " & GroupName(x) & " and creating " & GroupName(att) & ", Corps source = " & GetAreaName(j, True) & ", Corps target = " & GetAreaName(i, True))


                                    ' Units are ranked by the same scaled distance to the centre
                                    ' of i as in the alarm case.
                                    tempoutput2 = New SimpleList
                                    For counterrr = 0 To game.Data.UnitCounter
                                        If game.Data.UnitObj(counterrr).PreDef = -1 AndAlso GetRegime(game.Data.UnitObj(counterrr).Regime) = GetGameDataTurn() And game.Data.UnitObj(counterrr).AIGroup = x And Not game.Data.UnitObj(counterrr).IsHQ AndAlso game.Data.UnitObj(counterrr).TempCategory <> 3 Then
                                            temparea = 100 * game.HandyFunctionsObj.Distance(game.Data.UnitObj(counterrr).X, game.Data.UnitObj(counterrr).Y, 0, AreaCenter(i).x, AreaCenter(i).y, 0, 9999)
                                            If game.Data.UnitObj(counterrr).TempCategory = 1 Then
                                                temparea = temparea / 10
                                            End If
                                            tempoutput2.Add(counterrr, temparea, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    Next counterrr

                                    temparea = 0
                                    b = 0
                                    counterrr = 0
                                    counterrr2 = 0
                                    supply = 0
                                    bestvalue = GetRatioOnArea(i)

                                    tempoutput2.Sort() 'sort array

                                    If tempoutput2.Counter > -1 Then
                                        For counterrr = 0 To tempoutput2.Counter


                                            If tempoutput2.Data1(counterrr) <> 1 Then
                                                counterrr2 += 1
                                                ' The limits match the alarm case, except that twice
                                                ' the moved power must stay strictly below the enemy
                                                ' on i.
                                                If temparea <= CorpsStrength(x) / 3 And temparea * 2 < GetEnemyOnArea(i) Then
                                                    If game.Data.UnitObj(tempoutput2.Id(counterrr)).Historical > -1 Then
                                                        For hisunit = 0 To tempoutput2.Counter
                                                            ' Here the limits are not re-tested inside this
                                                            ' loop, so a whole historical formation moves once
                                                            ' its first unit passes the test above.
                                                            If tempoutput2.Data1(hisunit) <> 1 AndAlso game.Data.UnitObj(tempoutput2.Id(counterrr)).Historical = game.Data.UnitObj(tempoutput2.Id(hisunit)).Historical Then
                                                                b += 1
                                                                temparea = temparea + GetUnitPower(tempoutput2.Id(hisunit), False, -1, -1, -1, -1, False, 5.0F, False, False, False)
                                                                supply = supply + GetUnitPower(tempoutput2.Id(hisunit), False, -1, -1, -1, -1, False, 5.0F, False, False, False)


                                                                If alllog = True Then AddLog("SPLITTING HIS.UNIT " & game.Data.UnitObj(tempoutput2.Id(hisunit)).Name)
                                                                game.Data.UnitObj(tempoutput2.Id(hisunit)).AIGroup = att
                                                                ' Moved units are ordered to attack i and defend j,
                                                                ' with attack style 3.
                                                                game.Data.UnitObj(tempoutput2.Id(hisunit)).AIAttack = i
                                                                game.Data.UnitObj(tempoutput2.Id(hisunit)).AIDefend = j
                                                                game.Data.UnitObj(tempoutput2.Id(hisunit)).AIFollowup = -1
                                                                game.Data.UnitObj(tempoutput2.Id(hisunit)).AIFallback = -1
                                                                game.Data.UnitObj(tempoutput2.Id(hisunit)).AILeftFlank = -1
                                                                game.Data.UnitObj(tempoutput2.Id(hisunit)).AIRightFlank = -1
                                                                game.Data.UnitObj(tempoutput2.Id(hisunit)).AIAttackStyle = 3
                                                                tempoutput2.Data1(hisunit) = 1
                                                            End If
                                                        Next hisunit
                                                    Else

                                                        temparea = temparea + GetUnitPower(tempoutput2.Id(counterrr), False, -1, -1, -1, -1, False, 5.0F, False, False, False)
                                                        supply = supply + GetUnitPower(tempoutput2.Id(counterrr), False, -1, -1, -1, -1, False, 5.0F, False, False, False)
                                                        b += 1
                                                        If alllog = True Then AddLog("SPLITTING UNIT " & game.Data.UnitObj(tempoutput2.Id(counterrr)).Name)
                                                        game.Data.UnitObj(tempoutput2.Id(counterrr)).AIGroup = att
                                                        game.Data.UnitObj(tempoutput2.Id(counterrr)).AIAttack = i
                                                        game.Data.UnitObj(tempoutput2.Id(counterrr)).AIDefend = j
                                                        game.Data.UnitObj(tempoutput2.Id(counterrr)).AIFollowup = -1
                                                        game.Data.UnitObj(tempoutput2.Id(counterrr)).AIFallback = -1
                                                        game.Data.UnitObj(tempoutput2.Id(counterrr)).AILeftFlank = -1
                                                        game.Data.UnitObj(tempoutput2.Id(counterrr)).AIRightFlank = -1
                                                        game.Data.UnitObj(tempoutput2.Id(counterrr)).AIAttackStyle = 3
                                                        tempoutput2.Data1(counterrr) = 1
                                                    End If
                                                End If
                                            End If
                                        Next counterrr
                                    End If
                                    ' As with alarm groups, an empty detachment is dropped by
                                    ' lowering GroupCounter.
                                    If b = 0 Then
                                        If alllog = True Then AddLog("IMMEDIATLY REMOVING AGAIN BCAUESE WE COULD FIND NO UNITS")
                                        GroupCounter = GroupCounter - 1
                                    End If

                                    ' The donor's count and strength are reduced and clamped at 0,
                                    ' so later pairs in this pass see the smaller donor.
                                    analysedhis(x) = analysedhis(x) - b
                                    CorpsStrength(x) = CorpsStrength(x) - supply
                                    If CorpsStrength(x) < 0 Then CorpsStrength(x) = 0
                                End If
                            End If
                        End If
                    Next j
                End If

            Next
        End If


        ' The For bound is fixed at entry, so groups appended inside this loop are not themselves
        ' visited.
        For j = 0 To GroupCounter
            If GroupType(j) > 5 Then
                ' Only groups with type above 5 and more than one unit are split here.
                If analysedhis(j) > 1 Then
                    Dim SQHQ = GetGroupHQ(j)

                    ' The split is refused when the group's HQ is flagged by HasThisHQNoSplit or
                    ' the group has any absolute temp units.
                    If Not HasThisHQNoSplit(SQHQ) = True AndAlso GetAbsoluteTempUnits(j) < 1 Then
                        x = j

                        ' The new group holds the source area of group j: type 1, no target,
                        ' stance 1.
                        GroupCounter = GroupCounter + 1
                        ReDim Preserve GroupName(GroupCounter)
                        ReDim Preserve GroupType(GroupCounter)
                        ReDim Preserve GroupHis(GroupCounter)
                        ReDim Preserve GroupAttack(GroupCounter)

                        ReDim Preserve CorpsTopGroup(GroupCounter)
                        ReDim Preserve GroupDefend(GroupCounter)

                        ReDim Preserve GroupFallBack(GroupCounter)
                        ReDim Preserve GroupFollowUp(GroupCounter)
                        ReDim Preserve CorpsSource(GroupCounter)
                        ReDim Preserve CorpsTarget(GroupCounter)
                        ReDim Preserve CorpsStrength(GroupCounter)
                        ReDim Preserve CorpsLandStrength(GroupCounter)

                        ReDim Preserve CorpsEngineer(GroupCounter)
                        ReDim Preserve CorpsStance(GroupCounter)

                        ReDim Preserve analysedhis(GroupCounter)
                        ReDim Preserve CorpsStartLoc(GroupCounter)
                        ' GetAreaName is called with True here and for detachment logging, but
                        ' with False for alarm and detachment names.
                        GroupName(GroupCounter) = "REINFORCEMENTS " & GetAreaName(CorpsSource(j), True)
                        GroupType(GroupCounter) = 1
                        GroupHis(GroupCounter) = -1
                        CorpsTopGroup(GroupCounter) = -1
                        CorpsSource(GroupCounter) = CorpsSource(j)
                        CorpsTarget(GroupCounter) = -1
                        CorpsStrength(GroupCounter) = 0
                        CorpsStance(GroupCounter) = 1
                        CorpsEngineer(GroupCounter) = False

                        b = GroupCounter
                        If alllog = True Then AddLog("SPLITTING group " & GroupName(x) & " and creating " & GroupName(b))

                        tempoutput2 = New SimpleList
                        For counterrr = 0 To game.Data.UnitCounter
                            ' There is no TempCategory filter and no strength cap, so every non-HQ
                            ' unit of the group moves and only its HQ stays behind.
                            If game.Data.UnitObj(counterrr).PreDef = -1 AndAlso GetRegime(game.Data.UnitObj(counterrr).Regime) = GetGameDataTurn() And game.Data.UnitObj(counterrr).AIGroup = x And Not game.Data.UnitObj(counterrr).IsHQ Then
                                ' The distance here is unscaled. Since every listed unit moves,
                                ' the sort order only affects the order of log lines.
                                temparea = game.HandyFunctionsObj.Distance(game.Data.UnitObj(counterrr).X, game.Data.UnitObj(counterrr).Y, 0, AreaCenter(CorpsSource(j)).x, AreaCenter(CorpsSource(j)).y, 0, 9999)
                                tempoutput2.Add(counterrr, temparea, 0, 0, 0, 0, 0, True, False)
                            End If
                        Next counterrr

                        temparea = 0
                        att = 0
                        supply = 0
                        neighbours = 0
                        tempoutput2.Sort() 'sort array
                        If tempoutput2.Counter > -1 Then
                            ' Moved units defend the source area of group j, with no attack,
                            ' follow-up, fallback or flanks, and attack style 1.
                            For att = 0 To tempoutput2.Counter
                                supply = supply + GetUnitPower(tempoutput2.Id(att), False, -1, -1, -1, -1, False, 5.0F, False, False, False)
                                neighbours += 1
                                If alllog = True Then AddLog("SPLITTING UNIT " & game.Data.UnitObj(tempoutput2.Id(att)).Name)
                                game.Data.UnitObj(tempoutput2.Id(att)).AIGroup = b
                                game.Data.UnitObj(tempoutput2.Id(att)).AIAttack = -1
                                game.Data.UnitObj(tempoutput2.Id(att)).AIDefend = CorpsSource(j)
                                game.Data.UnitObj(tempoutput2.Id(att)).AIFollowup = -1
                                game.Data.UnitObj(tempoutput2.Id(att)).AIFallback = -1
                                game.Data.UnitObj(tempoutput2.Id(att)).AILeftFlank = -1
                                game.Data.UnitObj(tempoutput2.Id(att)).AIRightFlank = -1
                                game.Data.UnitObj(tempoutput2.Id(att)).AIAttackStyle = 1
                            Next att
                        End If

                        ' neighbours is reused as the moved-unit count. Subtracting it and the
                        ' moved power leaves the group's figures covering only what remains,
                        ' clamped at 0 strength.
                        analysedhis(x) = analysedhis(x) - neighbours
                        CorpsStrength(x) = CorpsStrength(x) - supply
                        If CorpsStrength(x) < 0 Then CorpsStrength(x) = 0
                    End If
                End If
            End If
        Next j




        ' Logging only: lists each group's units on the map for the current regime.
        For j = 0 To GroupCounter
            If alllog = True Then AddLog("")
            If alllog = True Then AddLog(GroupName(j) & " (" & Str(GroupType(j)) & ")")
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).PreDef = -1 AndAlso game.Data.UnitObj(i).X > -1 And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                    If game.Data.UnitObj(i).AIGroup = j Then
                        ' Members that have a TempGroup set are shown with a "(-)" prefix.
                        If game.Data.UnitObj(i).TempGroup <> -1 Or game.Data.UnitObj(i).TempGroup = j Then

                            If alllog = True Then AddLog("(-)" & game.Data.UnitObj(i).Name)
                        Else
                            If alllog = True Then AddLog("-" & game.Data.UnitObj(i).Name)

                        End If

                    Else
                        ' Units lent to group j from another group are shown in parentheses under
                        ' j.
                        If game.Data.UnitObj(i).TempGroup = j Then

                            If alllog = True Then AddLog("( " & game.Data.UnitObj(i).Name & " )")

                        End If
                    End If
                End If
            Next i
        Next j

        If alllog = True Then AddLog("")


    End Sub

End Class
