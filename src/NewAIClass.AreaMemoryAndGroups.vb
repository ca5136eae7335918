' Maintains the AI's area memory and builds unit groups for the regime whose turn it is. Unit
' targets pointing at extra areas (indices above RealAreaCount) are remapped onto the current
' extra areas by how much they overlap the regime's OldAINarrow(0) map. Each owned area gets the
' distance to its nearest strong enemy. MakeGroups rebuilds the group arrays and each own unit's
' AIGroup: it imports groups stored on the regime and drops those without an HQ, or on round 0 or
' 1 starts empty. It then adds groups and members in a fixed sequence of passes. GroupCounter, the
' Group* arrays and CorpsTopGroup are shared class state that MakeGroups leaves sized to
' GroupCounter.
Partial Public Class NewAIClass

    ''' <summary>
    ''' Highest valid group index, -1 when there are no groups. Every Group* array and CorpsTopGroup
    ''' is indexed 0 to this value. MakeGroups first reads it to size CorpsSource and CorpsTopGroup,
    ''' then rewrites it.
    ''' </summary>
    Public GroupCounter As Integer

  ''' <summary>
  ''' Works through each of the four per-unit target slots. An own on-map unit whose target is an
  ''' extra area gets the current extra area that covers the most hexes which carried that target in
  ''' OldAINarrow(0). When no current extra area overlaps, the slot is set to -1.
  ''' </summary>
  Public Sub ResetExtraAreaMemory(ByVal tlog As Boolean)

        Dim areatarget() As Integer
        Dim besttarget As Integer
        Dim bestscore As Integer

        ' One counter per area index. It is re-created for each unit below, so counts from one
        ' unit never carry into the next.
        ReDim areatarget(AreaCount)

        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("RESET EXTRA AREA MEMORY:")
        ' agg selects the slot: 0 attack, 1 follow-up, 2 defend, 3 fallback. The same selector
        ' decides both which slot is read and which is written back.
        For agg As Integer = 0 To 3
            Dim testtarget As Integer

            ' Only on-map, non-predefined units of the regime whose turn it is are considered.
            For I As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(I).X > -1 And game.Data.UnitObj(I).PreDef = -1 AndAlso GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() Then

                    If agg = 0 Then testtarget = game.Data.UnitObj(I).AIAttack
                    If agg = 1 Then testtarget = game.Data.UnitObj(I).AIFollowup
                    If agg = 2 Then testtarget = game.Data.UnitObj(I).AIDefend
                    If agg = 3 Then testtarget = game.Data.UnitObj(I).AIFallback

                    ' Only indices above RealAreaCount are extra areas; ordinary area targets are
                    ' left untouched.
                    If testtarget > RealAreaCount Then

                        If agg = 0 Then
                            If tlog = True Then
                                AddLog("")
                                AddLog(Trim(Str(I)) & ", " & game.Data.UnitObj(I).Name & " memory AIAttack is set to attack an extra area")
                            End If

                        ElseIf agg = 1 Then
                            If tlog = True Then
                                AddLog("")
                                AddLog(Trim(Str(I)) & ", " & game.Data.UnitObj(I).Name & " memory AIFollowUp is set to attack an extra area")
                            End If

                        ElseIf agg = 2 Then
                            If tlog = True Then
                                AddLog("")
                                AddLog(Trim(Str(I)) & ", " & game.Data.UnitObj(I).Name & " memory AIDefend is set to attack an extra area")
                            End If

                        ElseIf agg = 3 Then
                            If tlog = True Then
                                AddLog("")
                                AddLog(Trim(Str(I)) & ", " & game.Data.UnitObj(I).Name & " memory AIFallBack is set to attack an extra area")
                            End If
                        End If

                        ReDim areatarget(AreaCount)

                        ' Counts, per current extra area, the hexes that now belong to it and
                        ' match the unit's old target. Example: with RealAreaCount 10 and old
                        ' target 14, if 5 such hexes now lie in area 12 and 3 in area 13, then
                        ' areatarget(12)=5 and areatarget(13)=3.
                        For X As Integer = 0 To game.Data.MapObj(0).MapWidth
                            For Y As Integer = 0 To game.Data.MapObj(0).MapHeight
                                If AreaMatrixNarrow(X, Y) > RealAreaCount Then
                                    ' The match is tested against the regime's OldAINarrow(0)
                                    ' value at the hex. AreaMatrixNarrow only decides which
                                    ' current extra area gets the credit.
                                    If game.Data.RegimeObj(GetGameDataTurn()).OldAINarrow(0).Value(X, Y) = testtarget Then
                                        areatarget(AreaMatrixNarrow(X, Y)) = areatarget(AreaMatrixNarrow(X, Y)) + 1
                                    End If
                                End If
                            Next
                        Next

                        besttarget = 0
                        bestscore = 0

                        ' Picks the highest count. The strict comparison keeps the lowest index on
                        ' ties, so area 12 wins in the example. A zero count is never picked,
                        ' which leaves besttarget at 0.
                        For R As Integer = 0 To AreaCount
                            If areatarget(R) > bestscore Then
                                bestscore = areatarget(R)
                                besttarget = R
                            End If
                        Next

                        ' besttarget is still 0 only when no hex matched, and that is the case
                        ' that clears the slot to -1.
                        If besttarget > 0 Then

                            If agg = 0 Then
                                game.Data.UnitObj(I).AIAttack = besttarget
                            ElseIf agg = 1 Then
                                game.Data.UnitObj(I).AIFollowup = besttarget
                            ElseIf agg = 2 Then
                                game.Data.UnitObj(I).AIDefend = besttarget
                            ElseIf agg = 3 Then
                                game.Data.UnitObj(I).AIFallback = besttarget
                            End If
                            AddLog(Trim(Str(I)) & ", " & game.Data.UnitObj(I).Name & " has been given area " & GetAreaName(besttarget, True))
                        Else

                            If agg = 0 Then
                                game.Data.UnitObj(I).AIAttack = -1
                            ElseIf agg = 1 Then
                                game.Data.UnitObj(I).AIFollowup = -1
                            ElseIf agg = 2 Then
                                game.Data.UnitObj(I).AIDefend = -1
                            ElseIf agg = 3 Then
                                game.Data.UnitObj(I).AIFallback = -1
                            End If

                            AddLog(Trim(Str(I)) & ", " & game.Data.UnitObj(I).Name & " is set to attack -1")

                        End If


                    End If

                End If

            Next

        Next

    End Sub

    ''' <summary>
    ''' Fills AreaClosestEnemy for each area with the smallest distance from the area center to a
    ''' hex not owned by the turn's regime that holds a strong enough unit. Only a square box of 8
    ''' hexes around the center is searched. Areas whose center is not owned get 0, and owned areas
    ''' with no such hex in the box get 99.
    ''' </summary>
    Public Sub MakeDistanceEnemyToArea(ByVal tlog As Boolean)

        Dim anyenemy As Integer
        Dim powerlimit As Integer
        Dim tri As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim tempint As Integer
        Dim zoneradius As Integer

        ' Strength threshold: with an average of 500 power points, a hex counts only if one of its
        ' units exceeds 50. Stacks of weak units therefore do not register as enemies.
        powerlimit = GetAverageEnemyUnitPowerPointsAbsolute()
        zoneradius = 8
        ' Index 0 is never visited by the loop below and stays 0.
        ReDim AreaClosestEnemy(AreaCount)

        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("MAKE DISTANCE ENEMY TO AREA:")
        For R As Integer = 1 To AreaCount

            tx = AreaCenter(R).x
            ty = AreaCenter(R).y
            ' 99 is what remains when the box holds no qualifying hex.
            tempint = 99

            If GetRegime(game.Data.MapObj(0).HexObj(tx, ty).Regime) <> GetGameDataTurn() Then
                AreaClosestEnemy(R) = 0
            Else

                ' Box coordinates that fall outside the map are skipped by the bounds test below.
                ' The distance itself comes from HandyFunctionsObj.Distance, not from the box
                ' size.
                For X As Integer = tx - zoneradius To tx + zoneradius
                    For Y As Integer = ty - zoneradius To ty + zoneradius
                        If X > -1 And Y > -1 And X <= game.Data.MapObj(0).MapWidth And Y <= game.Data.MapObj(0).MapHeight Then
                            If GetRegime(game.Data.MapObj(0).HexObj(X, Y).Regime) <> GetGameDataTurn() Then
                                If game.Data.MapObj(0).HexObj(X, Y).UnitCounter > -1 Then
                                    anyenemy = 0
                                    For E As Integer = 0 To game.Data.MapObj(0).HexObj(X, Y).UnitCounter
                                        ' One sufficiently strong unit is enough; the loop stops
                                        ' at the first one.
                                        If GetUnitPower(game.Data.MapObj(0).HexObj(X, Y).UnitList(E), False, -1, -1, -1, -1, False, 5, False, False, False) > powerlimit / 10 Then
                                            anyenemy = 1
                                            Exit For
                                        End If
                                    Next
                                    If anyenemy = 1 Then
                                        tri = game.HandyFunctionsObj.Distance(tx, ty, 0, X, Y, 0, 9999)
                                        If tri < tempint Then tempint = tri
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next

                AreaClosestEnemy(R) = tempint
                If tlog = True Then AddLog(GetAreaName(R, True) & " => " & Trim(Str(tempint)))

            End If

        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the turn regime's groups and writes each own unit's AIGroup. Passes run in order,
    ''' and each later pass only takes units whose AIGroup is still -1, so earlier passes and lower
    ''' group indices win. Order: historical HQs found groups; their subordinates and free units
    ''' join them; units near HQs of type 5 or lower join those; leftovers form one type-1 group per
    ''' area. Optionally, type-5 groups are then split into subcorps.
    ''' </summary>
    Public Sub MakeGroups(ByVal tlog As Boolean)

        Dim a As Integer
        Dim FriendlyCorpsHQ As Integer
        Dim HistoricalCorps As Integer
        Dim ThisArea As Integer
        Dim ThisAreaX As Integer
        Dim ThisAreaY As Integer
        Dim PlacedGroupOnArea() As Integer
        Dim PlacedHistoricalGroupOnArea() As Integer

        Dim CellArea() As Integer

        Dim thisunitsx As Integer
        Dim thisunitsy As Integer

        Dim counter As Integer
        Dim tfound As Integer
        Dim thisgroupx As Integer
        Dim thisgroupy As Integer

        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("MAKE GROUPS:")

        ' Per-area bookkeeping. PlacedGroupOnArea marks areas that already hold a type-1 group,
        ' and CellArea names that group. PlacedHistoricalGroupOnArea names the historical group
        ' placed on the area, with -1 meaning none.
        ReDim PlacedGroupOnArea(AreaCount)
        ReDim PlacedHistoricalGroupOnArea(AreaCount)
        ReDim CellArea(AreaCount)

        ' Sized from the GroupCounter left by the previous call, before it is reloaded below.
        ReDim CorpsSource(GroupCounter)
        ReDim CorpsTopGroup(GroupCounter)

        For areaindex As Integer = 1 To AreaCount
            PlacedHistoricalGroupOnArea(areaindex) = -1
        Next

        ' With groups stored on the regime, they are imported and pruned. Otherwise fresh groups
        ' start only on round 0 or 1. In later rounds with nothing stored, the current arrays and
        ' GroupCounter are left as they are.
        If game.Data.RegimeObj(game.Data.Turn).AIGroupCounter > 0 Then

            GroupCounter = game.Data.RegimeObj(game.Data.Turn).AIGroupCounter

            ReDim GroupType(GroupCounter)
            ReDim GroupHis(GroupCounter)
            ReDim GroupName(GroupCounter)
            ReDim GroupAttack(GroupCounter)
            ReDim GroupDefend(GroupCounter)
            ReDim GroupFallBack(GroupCounter)
            ReDim GroupFollowUp(GroupCounter)
            ReDim TempGroupTarget(GroupCounter)
            ReDim CorpsLoc(GroupCounter)
            ReDim CorpsTopGroup(GroupCounter)

            If tlog = True Then AddLog("")
            If tlog = True Then AddLog("IMPORT GROUPS FROM REGIME MEMORY")

            For g As Integer = 0 To GroupCounter

                GroupType(g) = game.Data.RegimeObj(game.Data.Turn).AIGroupType(g)
                GroupName(g) = game.Data.RegimeObj(game.Data.Turn).AIGroupName(g)
                GroupHis(g) = game.Data.RegimeObj(game.Data.Turn).AIGroupHis(g)
                GroupAttack(g) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastAttack(g)
                GroupDefend(g) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastDefend(g)
                GroupFollowUp(g) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastFollowUp(g)
                GroupFallBack(g) = game.Data.RegimeObj(game.Data.Turn).AIGroupLastFallBack(g)
                CorpsTopGroup(g) = game.Data.RegimeObj(game.Data.Turn).AICorpsTopGroup(g)

                If tlog = True Then AddLog(Trim(Str(g)) & ", " & GroupName(g) & ", Type=" & Trim(Str(GroupType(g))))

            Next

            If tlog = True Then AddLog("")
            If tlog = True Then AddLog("RESET UNITS THAT ARE SET TO NON-EXISTING GROUP")

            ' Own units pointing past the imported range are unassigned. HQ links to units now
            ' held by another regime are cut, so later passes never attach a unit through a lost
            ' HQ.
            For I As Integer = 0 To game.Data.UnitCounter
                If GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn AndAlso game.Data.UnitObj(I).PreDef = -1 Then
                    If game.Data.UnitObj(I).AIGroup > GroupCounter Then
                        game.Data.UnitObj(I).AIGroup = -1
                        If tlog = True Then AddLog(game.Data.UnitObj(I).Name & " has been reset to group -1")
                    End If
                    FriendlyCorpsHQ = game.Data.UnitObj(I).HQ
                    If FriendlyCorpsHQ > -1 AndAlso GetRegime(game.Data.UnitObj(FriendlyCorpsHQ).Regime) <> GetGameDataTurn() Then
                        game.Data.UnitObj(I).HQ = -1
                    End If
                End If
            Next

            If tlog = True Then AddLog("")
            If tlog = True Then AddLog("REMOVE GROUPS DUE TO NO UNITS LEFT ASSIGNED TO IT")

            ' Walks backwards so removing group g shifts only entries above it, and those have
            ' already been checked. Example: with groups 0..3 and group 1 without an HQ, entries 2
            ' and 3 move down to 1 and 2, and GroupCounter becomes 2. Every own unit with AIGroup
            ' 1 or higher is then decremented by one.
            For g As Integer = GroupCounter To 0 Step -1

                FriendlyCorpsHQ = GetGroupHQ(g)

                If FriendlyCorpsHQ = -1 Then
                    If tlog = True Then AddLog(Trim(Str(g)) & ", " & GroupName(g) & " is being removed.")
                    For I As Integer = g To GroupCounter - 1
                        GroupType(I) = GroupType(I + 1)
                        GroupName(I) = GroupName(I + 1)
                        GroupAttack(I) = GroupAttack(I + 1)
                        GroupDefend(I) = GroupDefend(I + 1)
                        GroupFallBack(I) = GroupFallBack(I + 1)
                        GroupFollowUp(I) = GroupFollowUp(I + 1)
                        GroupHis(I) = GroupHis(I + 1)
                    Next
                    GroupCounter = GroupCounter - 1
                    For I As Integer = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(I).PreDef = -1 AndAlso game.Data.UnitObj(I).AIGroup >= g And GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() Then
                            game.Data.UnitObj(I).AIGroup = game.Data.UnitObj(I).AIGroup - 1
                        End If
                    Next
                End If
            Next

        ElseIf game.Data.Round <= 1 Then

            ' No groups exist yet, so the arrays are sized by the unit count up front and trimmed
            ' to GroupCounter at the end.
            ReDim GroupType(game.Data.UnitCounter)
            ReDim GroupHis(game.Data.UnitCounter)
            ReDim GroupName(game.Data.UnitCounter)
            ReDim GroupAttack(game.Data.UnitCounter)
            ReDim GroupDefend(game.Data.UnitCounter)
            ReDim GroupFallBack(game.Data.UnitCounter)
            ReDim GroupFollowUp(game.Data.UnitCounter)
            ReDim TempGroupTarget(GroupCounter)
            ReDim CorpsLoc(GroupCounter)
            ReDim CorpsTopGroup(GroupCounter)

            For areaindex As Integer = 0 To AreaCount
                CellArea(areaindex) = -1
            Next

            GroupCounter = -1
            For thisunit As Integer = 0 To game.Data.UnitCounter
                ' Clears every own unit, so all of them are candidates for the passes below.
                If GetRegime(game.Data.UnitObj(thisunit).Regime) = GetGameDataTurn() Then game.Data.UnitObj(thisunit).AIGroup = -1
            Next

        End If

        If tlog = True Then
            AddLog("")
            AddLog("START MAKING GROUPS AND ASSIGNING UNITS")
        End If

        ' The historical pass writes CorpsTopGroup without growing it, so fixed capacity is
        ' reserved here. The trim at the end cuts it back to GroupCounter.
        ReDim Preserve CorpsTopGroup(990)

        'START TO DEAL WITH HISTORICAL/POREDCREATED CORPS HEADQUATERS
        For Q As Integer = 0 To game.Data.UnitCounter
            ' Pass A: each unassigned own on-map HQ with a historical record and no navy founds
            ' its own group, typed from its historical unit.
            If game.Data.UnitObj(Q).PreDef = -1 AndAlso GetRegime(game.Data.UnitObj(Q).Regime) = GetGameDataTurn() And game.Data.UnitObj(Q).AIGroup = -1 Then
                If (game.Data.UnitObj(Q).X > -1 And game.Data.UnitObj(Q).PreDef = -1 And GetRegime(game.Data.UnitObj(Q).Regime) = GetGameDataTurn()) AndAlso (game.Data.UnitObj(Q).Historical > -1 AndAlso game.HandyFunctionsObj.HasUnitNavySF(Q) = False AndAlso game.Data.UnitObj(Q).IsHQ = True) Then

                    HistoricalCorps = game.Data.UnitObj(Q).Historical
                    GroupCounter = GroupCounter + 1
                    If GroupCounter > UBound(GroupType) Then ReDim Preserve GroupType(GroupCounter)
                    If GroupCounter > UBound(GroupHis) Then ReDim Preserve GroupHis(GroupCounter)
                    If GroupCounter > UBound(GroupName) Then ReDim Preserve GroupName(GroupCounter)
                    GroupType(GroupCounter) = game.Data.HistoricalUnitObj(HistoricalCorps).Type
                    GroupHis(GroupCounter) = HistoricalCorps
                    CorpsTopGroup(GroupCounter) = -1
                    GroupName(GroupCounter) = game.Data.UnitObj(Q).Name
                    game.Data.UnitObj(Q).AIGroup = GroupCounter

                    ThisAreaX = game.Data.UnitObj(Q).X
                    ThisAreaY = game.Data.UnitObj(Q).Y
                    ThisArea = AreaMatrixWide(ThisAreaX, ThisAreaY)
                    ' Only groups of type 5 or lower are registered on the HQ's wide area, so free
                    ' units can join them in the next pass. A later HQ in the same area overwrites
                    ' an earlier one.
                    If ThisArea > 0 And GroupType(GroupCounter) <= 5 Then
                        PlacedHistoricalGroupOnArea(ThisArea) = GroupCounter
                    End If

                    If tlog = True Then AddLog("(A) Created Historical Group on " & game.Data.UnitObj(Q).Name & ", type=" & Trim(Str(GroupType(GroupCounter))))

                End If
            End If
        Next

        'ADD ALL HQ UNITS/CORPS WITHIN RANGE 5 NO-MATTER WHERE THEY ARE LOCATED
        For Q As Integer = 0 To game.Data.UnitCounter
            ' Pass A2: unassigned own non-navy units are attached through their HQ. Units with no
            ' HQ are attached through the historical group on their area instead.
            If game.Data.UnitObj(Q).PreDef = -1 AndAlso game.Data.UnitObj(Q).X > -1 And game.Data.UnitObj(Q).PreDef = -1 And GetRegime(game.Data.UnitObj(Q).Regime) = GetGameDataTurn() AndAlso game.Data.UnitObj(Q).AIGroup = -1 AndAlso game.HandyFunctionsObj.HasUnitNavySF(Q) = False Then
                FriendlyCorpsHQ = game.Data.UnitObj(Q).HQ
                ' An HQ is never attached through its own HQ link. With the value forced to -1, an
                ' HQ also fails the free-roaming test because IsHQ is true, so unassigned HQs wait
                ' for later passes.
                If game.Data.UnitObj(Q).IsHQ = True Then FriendlyCorpsHQ = -1
                If FriendlyCorpsHQ > -1 Then
                    If game.Data.UnitObj(FriendlyCorpsHQ).AIGroup > -1 AndAlso (GroupType(game.Data.UnitObj(FriendlyCorpsHQ).AIGroup) <= 5 Or game.HandyFunctionsObj.HasUnitAirSF(Q, False, False, False) = True) Then
                        HistoricalCorps = game.Data.UnitObj(FriendlyCorpsHQ).Historical
                        If HistoricalCorps > -1 Then
                            ' The group is found through the HQ's historical record, not through
                            ' the HQ's own AIGroup. A result of -1 leaves the unit unassigned.
                            a = GetGroup(HistoricalCorps)
                            If a > -1 Then
                                thisunitsx = game.Data.UnitObj(Q).X
                                thisunitsy = game.Data.UnitObj(Q).Y
                                thisgroupx = game.Data.UnitObj(FriendlyCorpsHQ).X
                                thisgroupy = game.Data.UnitObj(FriendlyCorpsHQ).Y

                                tfound = 0
                                ' The unit joins when it shares an area with the HQ under any of
                                ' three wide/narrow pairings, or is at most 5 hexes away. A unit
                                ' with air capability joins regardless of location.
                                If AreaMatrixWide(thisunitsx, thisunitsy) = AreaMatrixWide(thisgroupx, thisgroupy) Then tfound = 1
                                If AreaMatrixNarrow(thisunitsx, thisunitsy) = AreaMatrixWide(thisgroupx, thisgroupy) Then tfound = 1
                                If AreaMatrixWide(thisunitsx, thisunitsy) = AreaMatrixNarrow(thisgroupx, thisgroupy) Then tfound = 1
                                If game.HandyFunctionsObj.Distance(thisunitsx, thisunitsy, 0, thisgroupx, thisgroupy, 0, 9999) <= 5 Then tfound = 1
                                If game.HandyFunctionsObj.HasUnitAirSF(Q, False, False, False) = True Then tfound = 1

                                If tfound = 1 Then
                                    If tlog = True Then AddLog("(A2) " & game.Data.UnitObj(Q).Name & " has been added to group " & Trim(Str(a)) & " of HQ: " & game.Data.UnitObj(FriendlyCorpsHQ).Name)
                                    game.Data.UnitObj(Q).AIGroup = a
                                End If

                            End If
                        End If
                    End If
                ElseIf game.Data.UnitObj(Q).HQ = -1 And game.Data.UnitObj(Q).IsHQ = False Then
                    'WE NOW REACH THE UNITS THAT ARE FREELY ROAMING
                    'ATTACH THEM TO ANY HISTORICALLY BASED GROUP THEY MAY HAVE COLLIDE WITH ON THEIR WAY
                    ThisArea = AreaMatrixWide(game.Data.UnitObj(Q).X, game.Data.UnitObj(Q).Y)
                    ' The wide area is used first, and the narrow area only when the wide value is
                    ' below 1.
                    If ThisArea < 1 Then ThisArea = AreaMatrixNarrow(game.Data.UnitObj(Q).X, game.Data.UnitObj(Q).Y)
                    If ThisArea > 0 Then
                        If PlacedHistoricalGroupOnArea(ThisArea) > -1 Then
                            game.Data.UnitObj(Q).AIGroup = PlacedHistoricalGroupOnArea(ThisArea)
                        End If
                    End If
                End If
            End If
        Next

        'NOTE THAT OUR NEW SET UNITS ASSIGNED TO AN EXISTING GROUP WILL NOT BE MOVED FROM THAT GROUPS AREA!

        'CHECK COMMAND RADIUS ON ALL UP-STACKED HQS AND ADD ALL UNITS AFTER THIS
        For a = 0 To GroupCounter
            ' Pass B visits groups by index, so a unit that matches several HQs joins the
            ' lowest-indexed one.
            If GroupType(a) <= 5 Then
                FriendlyCorpsHQ = GetGroupHQ(a)
                If FriendlyCorpsHQ > -1 Then
                    For Q As Integer = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(Q).PreDef = -1 AndAlso game.Data.UnitObj(Q).X > -1 And GetRegime(game.Data.UnitObj(Q).Regime) = GetGameDataTurn() And game.Data.UnitObj(Q).PreDef = -1 AndAlso game.Data.UnitObj(Q).AIGroup = -1 And game.Data.UnitObj(Q).IsHQ = False AndAlso game.HandyFunctionsObj.HasUnitNavySF(Q) = False Then
                            thisunitsx = game.Data.UnitObj(Q).X
                            thisunitsy = game.Data.UnitObj(Q).Y
                            thisgroupx = game.Data.UnitObj(FriendlyCorpsHQ).X
                            thisgroupy = game.Data.UnitObj(FriendlyCorpsHQ).Y

                            tfound = 0
                            If AreaMatrixWide(thisunitsx, thisunitsy) = AreaMatrixWide(thisgroupx, thisgroupy) Then tfound = 1
                            If AreaMatrixNarrow(thisunitsx, thisunitsy) = AreaMatrixWide(thisgroupx, thisgroupy) Then tfound = 1
                            If AreaMatrixWide(thisunitsx, thisunitsy) = AreaMatrixNarrow(thisgroupx, thisgroupy) Then tfound = 1
                            ' The 5-hex rule applies to type-1 groups only. Rule 888 set to 1 lets
                            ' a type-5 group take its directly subordinate units wherever they
                            ' are.
                            If GroupType(a) = 1 And game.HandyFunctionsObj.Distance(thisunitsx, thisunitsy, 0, thisgroupx, thisgroupy, 0, 9999) <= 5 Then tfound = 1
                            If game.Data.RuleVar(888) = 1 And GroupType(a) = 5 And game.Data.UnitObj(Q).HQ = FriendlyCorpsHQ Then tfound = 1

                            If game.HandyFunctionsObj.HasUnitAirSF(Q, False, False, False) = True Then tfound = 1
                            If tfound = 1 Then
                                game.Data.UnitObj(Q).AIGroup = a
                                If tlog = True Then AddLog("(B) " & game.Data.UnitObj(Q).Name & " has been added to group: " & Trim(Str(a)) & ", " & GroupName(a))
                            End If
                        End If
                    Next
                End If
            End If
        Next

        'CREATE NEW KAMPGRUPPE FROM UNCOMMANDED UNITS
        'CREAGTE A "KAMPFGRUPPE" FOR EACH DOWNSTACKED HQ
        For a = 0 To GroupCounter
            ' Pass C first marks the narrow area of each type-1 group's HQ as holding that group.
            ' Uncommanded units there then join it instead of founding a new group.
            If GroupType(a) = 1 Then
                FriendlyCorpsHQ = GetGroupHQ(a)
                If FriendlyCorpsHQ > -1 Then
                    ThisArea = AreaMatrixNarrow(game.Data.UnitObj(FriendlyCorpsHQ).X, game.Data.UnitObj(FriendlyCorpsHQ).Y)
                    If ThisArea > -1 Then
                        CellArea(ThisArea) = a
                        PlacedGroupOnArea(ThisArea) = 1
                    End If
                End If
            End If
        Next

        ' Remaining unassigned own non-navy units, HQs included, use their narrow area, or the
        ' wide area as fallback. The first unit on an unmarked area founds a type-1 KAMPFGRUPPE
        ' with no historical record, and later units on that area join it.
        For Q As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(Q).PreDef = -1 AndAlso game.Data.UnitObj(Q).X > -1 And game.Data.UnitObj(Q).PreDef = -1 And GetRegime(game.Data.UnitObj(Q).Regime) = GetGameDataTurn() AndAlso game.HandyFunctionsObj.HasUnitNavySF(Q) = False AndAlso game.Data.UnitObj(Q).AIGroup = -1 Then
                ThisAreaX = game.Data.UnitObj(Q).X
                ThisAreaY = game.Data.UnitObj(Q).Y
                ThisArea = AreaMatrixNarrow(ThisAreaX, ThisAreaY)
                If ThisArea < 1 Then ThisArea = AreaMatrixWide(ThisAreaX, ThisAreaY)
                If ThisArea > 0 Then
                    If PlacedGroupOnArea(ThisArea) = 0 Then
                        GroupCounter = GroupCounter + 1
                        ReDim Preserve GroupType(GroupCounter)
                        ReDim Preserve GroupHis(GroupCounter)
                        ReDim Preserve GroupName(GroupCounter)
                        ReDim Preserve GroupAttack(GroupCounter)
                        ReDim Preserve CorpsTopGroup(GroupCounter)
                        ReDim Preserve GroupDefend(GroupCounter)
                        ReDim Preserve GroupFallBack(GroupCounter)
                        ReDim Preserve GroupFollowUp(GroupCounter)
                        CorpsTopGroup(GroupCounter) = -1
                        GroupType(GroupCounter) = 1
                        GroupHis(GroupCounter) = -1
                        GroupName(GroupCounter) = "KAMPFGRUPPE " & GetAreaName(ThisArea, False)
                        game.Data.UnitObj(Q).AIGroup = GroupCounter
                        PlacedGroupOnArea(ThisArea) = 1
                        CellArea(ThisArea) = GroupCounter
                        If tlog = True Then AddLog("(C) " & game.Data.UnitObj(Q).Name & " has been used to base a kampfgruppe on: " & Trim(Str(GroupCounter)) & " , " & GroupName(GroupCounter))
                    Else
                        ' Units on a marked area join the group recorded in CellArea; a value of
                        ' -1 leaves them unassigned.
                        If CellArea(ThisArea) > -1 Then
                            game.Data.UnitObj(Q).AIGroup = CellArea(ThisArea)
                            If tlog = True Then AddLog("(C) " & game.Data.UnitObj(Q).Name & " is added to existing kampfgruppe: " & Trim(Str(CellArea(ThisArea))) & " , " & GroupName(CellArea(ThisArea)))
                        End If
                    End If
                End If
            End If
        Next

        'NOTE THAT ONLY UNASSIGNED UNITS/CORPS WITHIN RADIUS5 OF A MOVED HQ CAN MOVE FROM THEIR PRIOR AREA
        'AND ALL "KAMPFGRUPPE" INCLUDING THOSE BASED ON STACKED HQ´S WILL REMAIN IN THEIR OWN AREA
        'THIS IS PER DESIGN AND IS AN ADVANTAGE

        Dim CheckList(1) As Integer
        ' Pass D runs only when rule 889 is above 0. Inside each type-5 group, a type-2 historical
        ' record shared by more than one member becomes a subcorps group of type 2, whose
        ' CorpsTopGroup is the parent group.
        If game.Data.RuleVar(889) > 0 Then
            ' The For bound is read once, so subcorps created inside this loop are not themselves
            ' revisited.
            For a = 0 To GroupCounter
                If GroupType(a) = 5 Then
                    ReDim CheckList(game.Data.UnitCounter)
                    ThisArea = 0
                    Dim ts As New SimpleList
                    For Q As Integer = 0 To game.Data.UnitCounter
                        If (game.Data.UnitObj(Q).X > -1 And game.Data.UnitObj(Q).PreDef = -1 And GetRegime(game.Data.UnitObj(Q).Regime) = GetGameDataTurn()) AndAlso game.Data.UnitObj(Q).AIGroup = a Then
                            HistoricalCorps = game.Data.UnitObj(Q).Historical
                            If HistoricalCorps > -1 AndAlso game.Data.HistoricalUnitObj(HistoricalCorps).Type = 2 Then
                                CheckList(Q) = 1
                                ' counter is the number of group members sharing this historical
                                ' record, the unit itself included. Example: three members of one
                                ' record give weight 3, enough for a subcorps, while a lone member
                                ' gives 1 and stays in the parent.
                                counter = 0
                                For I As Integer = 0 To game.Data.UnitCounter
                                    If (game.Data.UnitObj(I).PreDef = -1 And game.Data.UnitObj(I).X > -1 And game.Data.UnitObj(I).PreDef = -1 And GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn()) AndAlso game.Data.UnitObj(I).AIGroup = a AndAlso HistoricalCorps = game.Data.UnitObj(I).Historical Then
                                        CheckList(I) = 1
                                        counter = counter + 1
                                    End If
                                Next
                                ts.Add(HistoricalCorps, counter, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                    If ts.Counter > 0 Then
                        For I As Integer = 0 To ts.Counter
                            HistoricalCorps = ts.Id(I)
                            If ts.Weight(I) > 1 Then
                                GroupCounter = GroupCounter + 1
                                ReDim Preserve GroupType(GroupCounter)
                                ReDim Preserve GroupHis(GroupCounter)
                                ReDim Preserve GroupName(GroupCounter)
                                ReDim Preserve GroupAttack(GroupCounter)
                                ReDim Preserve CorpsTopGroup(GroupCounter)
                                ReDim Preserve GroupDefend(GroupCounter)
                                ReDim Preserve GroupFallBack(GroupCounter)
                                ReDim Preserve GroupFollowUp(GroupCounter)
                                GroupType(GroupCounter) = 2
                                GroupHis(GroupCounter) = HistoricalCorps
                                CorpsTopGroup(GroupCounter) = a
                                GroupName(GroupCounter) = "Subcorps " & game.Data.HistoricalUnitObj(HistoricalCorps).Name
                                ' Reassignment goes by historical record alone, moving every unit
                                ' with that record into the subcorps.
                                For I2 As Integer = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(I2).Historical = HistoricalCorps Then
                                        game.Data.UnitObj(I2).AIGroup = GroupCounter
                                    End If
                                Next
                                If tlog = True Then AddLog("(D) Created Subcorps Group on " & GroupName(GroupCounter) & ", type=" & Trim(Str(GroupType(GroupCounter))))
                            End If
                        Next
                    End If
                End If
            Next
        End If

        ' Trims the shared arrays to exactly GroupCounter+1 entries, dropping any spare capacity
        ' reserved earlier.
        If GroupCounter > -1 Then
            ReDim Preserve GroupType(GroupCounter)
            ReDim Preserve GroupHis(GroupCounter)
            ReDim Preserve GroupName(GroupCounter)
            ReDim Preserve GroupAttack(GroupCounter)
            ReDim Preserve CorpsTopGroup(GroupCounter)
            ReDim Preserve GroupDefend(GroupCounter)
            ReDim Preserve GroupFallBack(GroupCounter)
            ReDim Preserve GroupFollowUp(GroupCounter)
            ReDim Preserve CorpsTopGroup(GroupCounter)
        End If

        ' The strength arrays are re-created empty, one entry per group.
        ReDim CorpsStrength(GroupCounter)
        ReDim CorpsAirStrength(GroupCounter)
        ReDim CorpsTempAirStrength(GroupCounter)

    End Sub

End Class
