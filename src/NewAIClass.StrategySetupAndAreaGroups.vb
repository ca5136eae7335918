' Prepares per-turn AI state that strategy scoring reads over map areas. SetFindBestStrategyStuff
' sets the Attacker and Meeting flags, per-area owners, per-corps arrays and a list of
' TempPowerAbove values with at most one entry per area; it must run before SetInitialAreaGroups,
' which reads AreaOwner. SetInitialAreaGroups splits areas into numbered groups, either from a
' predefined area code layer or by seeding a group where an owned area touches a hostile one and
' growing it outward. MergeAreaGroups then fuses each group with the neighbour it borders most
' strongly and renumbers the rest. SetAreaExtraVP reads AreaGroup, CurrentAreaGroup, Attacker and
' AreaGroupRound to credit areas of the current group with VP from hostile areas reachable through
' land of matching hostility, and keeps a running maximum in OldExtraVP.
Imports System.Math

Partial Public Class NewAIClass




    '**********find best strategy stuff*****************
    Public Sub SetFindBestStrategyStuff(tlog As Boolean)

        Dim e, i, t As Integer

        ' One flag per area index, so only the first hex found in each area feeds TempPowerAbove;
        ' sizing by AreaCount makes indices 0 to AreaCount valid.
        Dim TempCheck(AreaCount) As Integer

        If tlog = True Then

            AddLog("")
            AddLog("SET FIND BEST STRATEGY STUFF")

        End If

        ' Attacker starts from whether the regime derived from the largest army is the one moving.
        ' AIStance 1 and 3 then force attacking and 2 forces defending, and only stance 3 sets
        ' Meeting, so any other stance value keeps the army-based choice.
        Meeting = False
        If GetRegime(GetLargestArmy()) = GetGameDataTurn() Then
            Attacker = True
        Else
            Attacker = False
        End If

        If game.Data.RegimeObj(GetGameDataTurn()).AIStance = 1 Then
            Attacker = True
        End If

        If game.Data.RegimeObj(GetGameDataTurn()).AIStance = 2 Then
            Attacker = False
        End If

        If game.Data.RegimeObj(GetGameDataTurn()).AIStance = 3 Then
            Attacker = True
            Meeting = True
        End If

        If tlog = True Then
            AddLog("Attacker = " & Attacker.ToString & ", Meeting = " & Meeting.ToString)
        End If

        'set current area owners
        ReDim AreaOwner(AreaCount)
        ' An area's owner is the regime of the hex at its centre.
        For i = 1 To AreaCount
            AreaOwner(i) = game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime
        Next

        'see if corps is strategic ; used when checklandroutecorps
        ReDim CorpsStrategic(GroupCounter)
        ReDim CorpsPowerLeft(GroupCounter)

        'we use this value in checking strategic routes with the concept of power drain prevention fort.
        GetStrategyScore_Prepare_TroopsPlace()

        'now reset areagroup stuff
        ReDim AreaGroup(AreaCount)
        ' Index 0 is included; every area sits in group 1 until SetInitialAreaGroups rebuilds the
        ' array.
        For i = 0 To AreaCount
            AreaGroup(i) = 1
        Next


        'initial powerabove stuff
        TempTotVP = GetTotalVPonMap(False)
        TempCurVP = GetStartVPonMap(False)
        If tlog = True Then
            AddLog("TempTotalVP = " & TempTotVP.ToString & " , TempStartVP= " & TempCurVP.ToString)
        End If

        'used to calculate tempgain in GetStrategyScore
        TempPowerAbove = New SimpleList
        ' Scans columns (x outer, y inner), so in each area the hex with the lowest x, then the
        ' lowest y, with TempPowerAbove above zero supplies the entry: Id is the area, Weight is
        ' 1, followed by the hex's TempPowerAbove and TempPowerMulti. Hexes whose AreaMatrixNarrow
        ' is 0 are skipped.
        For e = 0 To game.Data.MapObj(0).MapWidth
            For t = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(e, t).TempPowerAbove > 0 Then
                    i = AreaMatrixNarrow(e, t)
                    If i > 0 Then
                        If TempCheck(i) = 0 Then
                            TempCheck(i) = 1
                            TempPowerAbove.Add(i, 1, game.Data.MapObj(0).HexObj(e, t).TempPowerAbove, game.Data.MapObj(0).HexObj(e, t).TempPowerMulti, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            Next
        Next

    End Sub

    Public Sub SetInitialAreaGroups(tlog As Boolean)

        Dim a, g, e, f, w, i, p, t, c, h, l, j As Integer
        Dim tl As SimpleList

        ' A fresh array, so every area starts at group 0, meaning unassigned.
        ReDim AreaGroup(AreaCount)

        '1) Setting

        Dim LogCheck(AreaCount) As Integer
        AreaGroupRound = 0
        CurrentAreaGroup = 0

        AreaGroupCount = 0 'can be reset at endturn recalculateregimewars(false)

        If tlog = True Then
            AddLog("")
            AddLog("INITIAL AREAGROUPS SETTING : ")
        End If

        ' Predefined mode: each area takes the AreaCode of its centre hex in the layer chosen by
        ' RuleVar(267). AreaGroupCount becomes the highest code found, and areas with code 0 or
        ' below stay in group 0.
        If game.Data.RuleVar(267) > 0 Then

            If tlog = True Then
                AddLog("Predefined areagroups are used (rulevar 267)")
            End If

            For e = 1 To AreaCount
                If game.Data.MapObj(0).HexObj(AreaCenter(e).x, AreaCenter(e).y).AreaCode(CInt(game.Data.RuleVar(267))) > 0 Then
                    If game.Data.MapObj(0).HexObj(AreaCenter(e).x, AreaCenter(e).y).AreaCode(CInt(game.Data.RuleVar(267))) > AreaGroupCount Then
                        AreaGroupCount = game.Data.MapObj(0).HexObj(AreaCenter(e).x, AreaCenter(e).y).AreaCode(CInt(game.Data.RuleVar(267)))
                    End If
                    AreaGroup(e) = game.Data.MapObj(0).HexObj(AreaCenter(e).x, AreaCenter(e).y).AreaCode(CInt(game.Data.RuleVar(267)))
                Else
                    AreaGroup(e) = 0
                End If
            Next

        End If

        If game.Data.RuleVar(267) < 1 Then

            If tlog = True Then
                AddLog("Dynamic areagroups are used. Created on the fly.")
            End If

            ' i flags that a group was seeded this pass, t caps growth at 4 narrow border steps,
            ' and c numbers groups from 1.
            i = 1
            t = 4
            c = 0

            ' Each pass seeds at most one group, then rescans; the loop ends on the first pass
            ' where no owned, unassigned area has an adjacent, unassigned hostile area.
            Do While i = 1

                i = 0
                tl = New SimpleList

                For e = 1 To AreaCount
                    If GetRegime(AreaOwner(e)) = GetGameDataTurn() And AreaGroup(e) = 0 Then
                        For f = 1 To AreaCount
                            ' A seed pair is an owned area plus the first hostile, still
                            ' unassigned area one narrow border step away; both get the new group
                            ' number and go into tl.
                            If GetAreaNarrowBorderSteps(e, f, 1) = 1 AndAlso game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, AreaOwner(f)) And AreaGroup(f) = 0 Then
                                tl.Add(e, 0, 0, 0, 0, 0, 0, True, False)
                                tl.Add(f, 0, 0, 0, 0, 0, 0, True, False)
                                i = 1
                                c = c + 1
                                AreaGroupCount = c
                                AreaGroup(e) = c
                                AreaGroup(f) = c
                                Exit For
                            End If
                        Next

                        If i = 1 Then

                            j = 1
                            g = 1

                            ' Grows the group ring by ring as g runs 2, 3, 4. An unassigned area
                            ' joins when it lies within g steps of the seed and within g steps of
                            ' every area already in tl, including areas added earlier in the same
                            ' ring, which keeps groups compact. A ring that adds nothing ends
                            ' growth early, and once g passes 4 nothing more is added.
                            Do While j = 1
                                j = 0
                                g = g + 1
                                If g <= t Then

                                    For h = 1 To AreaCount
                                        If AreaGroup(h) = 0 And tl.FindNr(h, -1, -1, -1, -1, -1) = -1 Then
                                            If GetAreaNarrowBorderSteps(e, h, g) <= g Then

                                                l = 1
                                                For w = 0 To tl.Counter
                                                    If GetAreaNarrowBorderSteps(h, tl.Id(w), g) > g Then
                                                        l = 0
                                                    End If
                                                Next
                                                If l = 1 Then
                                                    j = 1
                                                    tl.Add(h, 0, 0, 0, 0, 0, 0, True, False) 'we add all (1 to AreaCount) but we are going to use only areas of the same group
                                                    AreaGroup(h) = c
                                                End If

                                            End If
                                        End If
                                    Next
                                End If
                            Loop
                            ' Only one seed is taken per pass, so group numbers follow the area
                            ' index order of the seeds.
                            Exit For
                        End If
                    End If
                Next
            Loop

            ' With no owned area bordering a hostile one anywhere, all areas form group 1.
            If AreaGroupCount = 0 Then
                For e = 1 To AreaCount
                    AreaGroup(e) = 1
                    AreaGroupCount = 1
                Next
            End If

            ReDim LogCheck(AreaCount)

            ' Non-owned areas still unassigned join the group of an assigned area within 3 narrow
            ' border steps, namely the one the sort puts first by step count. LogCheck marks areas
            ' assigned in this loop so they cannot anchor another area, which keeps the reach at 3
            ' steps from the grown groups.
            For e = 1 To AreaCount
                If GetRegime(AreaOwner(e)) <> GetGameDataTurn() And AreaGroup(e) = 0 Then

                    tl = New SimpleList
                    For f = 1 To AreaCount
                        If AreaGroup(f) > 0 And LogCheck(f) = 0 Then
                            If GetAreaNarrowBorderSteps(e, f, 3) <= 3 Then
                                tl.Add(f, GetAreaNarrowBorderSteps(e, f, 3), 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Next
                    tl.Sort()

                    If tl.Counter > -1 Then
                        AreaGroup(e) = AreaGroup(tl.Id(0))
                        LogCheck(e) = 1
                    End If
                End If
            Next

            ReDim LogCheck(AreaCount)

            ' Final sweep: any area still in group 0, owned or not, takes the group of an area
            ' assigned before this sweep, ranked by AreaSteps. Again, areas filled in this sweep
            ' are not used as anchors.
            For a = 1 To AreaCount
                If AreaGroup(a) = 0 Then
                    tl = New SimpleList
                    For e = 1 To AreaCount
                        If AreaGroup(e) > 0 And LogCheck(e) = 0 Then
                            tl.Add(e, AreaSteps(a, e), 0, 0, 0, 0, 0, True, False)
                        End If
                    Next
                    tl.Sort()
                    If tl.Counter > -1 Then
                        AreaGroup(a) = AreaGroup(tl.Id(0))
                        LogCheck(a) = 1
                    End If
                End If
            Next

        End If

        ' Group 0 is logged too, listing any area left unassigned.
        If tlog = True Then
            For e = 0 To AreaGroupCount
                AddLog("")
                AddLog("AREAGROUP " & Str(e))
                For a = 1 To AreaCount
                    If AreaGroup(a) = e Then
                        AddLog("-" & GetAreaName(a, True))
                    End If
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Walks group numbers a upward from 1 while a is below AreaGroupCount. For each a it scores
    ''' every other group by the area pairs they share across narrow and broad borders, absorbs the
    ''' best-scoring group into a and shifts higher numbers down, so each merge lowers
    ''' AreaGroupCount by one.
    ''' </summary>
    Public Sub MergeAreaGroups()
        Dim e, a, g, t, i, w, p As Integer
        Dim tl As SimpleList
        Dim tldoe As Integer
        Dim u, v, x, y As Integer

        a = 0
        Do While a < AreaGroupCount

            a = a + 1
            tl = New SimpleList

            For g = 1 To AreaGroupCount
                If a <> g Then
                    For i = 1 To AreaCount
                        If AreaGroup(i) = a Then
                            For w = 1 To AreaCount
                                If AreaGroup(w) = g Then

                                    If AreaNarrowBorder(i, w) > 0 Then
                                        t = tl.FindNr(g, -1, -1, -1, -1, -1)
                                        ' Shared narrow border pairs score 100 toward a
                                        ' higher-numbered group but only 10 toward a
                                        ' lower-numbered one, so a group merges into a later group
                                        ' whenever one borders it.
                                        tldoe = 100
                                        If g < a Then
                                            tldoe = 10
                                        End If
                                        If t = -1 Then
                                            tl.Add(g, tldoe, 0, 0, 0, 0, 0, True, False)
                                        Else
                                            tl.Weight(t) = tl.Weight(t) + tldoe
                                        End If
                                    End If

                                    ' Broad border pairs add STRATEGY_MOVEDIVIDER toward later
                                    ' groups and 2 toward earlier ones; narrow and broad scores
                                    ' add up across all pairs.
                                    If AreaBroadBorder(i, w) > 0 Then
                                        t = tl.FindNr(g, -1, -1, -1, -1, -1)
                                        tldoe = STRATEGY_MOVEDIVIDER
                                        If g < a Then
                                            tldoe = 2
                                        End If
                                        If t = -1 Then
                                            tl.Add(g, tldoe, 0, 0, 0, 0, 0, True, False)
                                        Else
                                            tl.Weight(t) = tl.Weight(t) + tldoe
                                        End If
                                    End If

                                End If
                            Next
                        End If
                    Next
                End If
            Next

            If tl.Counter > -1 Then

                ' The last entry after sorting is taken as the partner. Example with no broad
                ' borders: group 2 sharing two narrow pairs with group 3 (200) and three with
                ' group 1 (30) absorbs group 3.
                tl.Sort()
                g = tl.Id(tl.Counter)
                w = a
                If w > AreaGroupCount - 1 Then
                    w = AreaGroupCount - 1
                End If
                ' Renumbering happens in one pass: areas of g first become a, then anything above
                ' g drops by one. When g is below a, the merged group therefore ends up numbered a
                ' - 1; when g is above a, it stays a.
                For i = 1 To AreaCount
                    If AreaGroup(i) = g Then
                        AreaGroup(i) = a
                    End If
                    If AreaGroup(i) > g Then
                        AreaGroup(i) = AreaGroup(i) - 1
                    End If
                Next
                AreaGroupCount = AreaGroupCount - 1

                ' Once a single group remains, every area is set to 1.
                If AreaGroupCount <= 1 Then
                    For i = 1 To AreaCount
                        AreaGroup(i) = 1
                    Next
                End If

            Else
                ' A group that borders no other group collapses the whole map into group 1, which
                ' also ends the loop.
                AreaGroupCount = 1
                For i = 1 To AreaCount
                    AreaGroup(i) = 1
                Next
            End If

        Loop

        'now log the final situation...

        AddLog("AFTER MERGE - AREAGROUPS INFO : ")
        ' This is logged regardless of any flag, and WriteLog is called afterward.
        For e = 0 To AreaGroupCount
            AddLog("AREAGROUP " & Str(e))
            For a = 1 To AreaCount
                If AreaGroup(a) = e Then
                    AddLog("-" & GetAreaName(a, True))
                End If
            Next
        Next

        WriteLog()


    End Sub


    Public Sub SetAreaExtraVP(tlog As Boolean)

        Dim a, e, i, f, t, g, h, l As Integer
        Dim NatTabs() As SimpleList
        Dim tempvp As Integer
        Dim TempCalc() As Integer
        Dim vn As Integer
        Dim tempdone() As Boolean
        Dim temps() As Boolean
        Dim tempbr As Integer
        Dim tAreaExtraVP() As Integer


        ' AreaExtraVP and the work arrays are cleared on each call, while ReDim Preserve keeps
        ' OldExtraVP from earlier calls so it can hold the highest ExtraVP each area has reached.
        ReDim AreaExtraVP(AreaCount)
        ReDim NatTabs(AreaCount)
        ReDim TempCalc(AreaCount)
        ReDim tempdone(AreaCount)
        ReDim temps(AreaCount)
        ReDim tAreaExtraVP(AreaCount)
        ReDim Preserve OldExtraVP(AreaCount)

        If tlog = True Then
            AddLog("")
            AddLog("SET AREA EXTRA VP")
            AddLog("")
        End If

        'set extra VP as the vp available at the neutral/hostile area adjecent/near the areagroup
        'or: area below the minimum for conquor

        If Attacker = False Then

            ' Defenders get no extra VP, and OldExtraVP is left unchanged.
            For a = 1 To AreaCount 'reset
                AreaExtraVP(a) = 0
                NatTabs(a) = New SimpleList
            Next

        Else

            'start
            If AreaGroupRound > 1 Then

                ' From the second round on, current-group areas start at a third of their best
                ' earlier value (CInt rounds, so 10 gives 3 and 8 gives 3), while every other area
                ' starts at 0.
                For a = 1 To AreaCount 'reset
                    NatTabs(a) = New SimpleList
                    If AreaGroup(a) = CurrentAreaGroup Then
                        'should be less as previous value
                        AreaExtraVP(a) = CInt(OldExtraVP(a) / 3)
                    Else
                        AreaExtraVP(a) = 0
                    End If
                Next

            Else

                For a = 1 To AreaCount 'reset
                    AreaExtraVP(a) = 0
                    NatTabs(a) = New SimpleList
                Next
            End If

            t = 1
            For a = 1 To AreaCount
                ' A source's value is its centre hex VP plus the moving regime's AIVP layer 0 at
                ' that hex; only hostile areas outside the current group with a positive total are
                ' spread.
                tempvp = game.Data.MapObj(0).HexObj(AreaCenter(a).x, AreaCenter(a).y).VP
                tempvp = tempvp + game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(AreaCenter(a).x, AreaCenter(a).y)


                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(AreaCenter(a).x, AreaCenter(a).y).Regime) Then
                    If Not AreaGroup(a) = CurrentAreaGroup And tempvp > 0 Then
                        ReDim TempCalc(AreaCount)
                        ReDim tempdone(AreaCount)
                        ReDim temps(AreaCount)
                        t = 1
                        i = 0
                        TempCalc(a) = tempvp
                        tempdone(a) = True
                        temps(a) = True
                        ' Flood fill from the source area: tempdone is the frontier and temps
                        ' marks visited areas. Each wave handles frontier areas in index order, so
                        ' an area with a higher index added during a wave is handled in that same
                        ' wave. The fill ends when a wave adds nothing or the group is reached; a
                        ' source with no path adds nothing.
                        Do While t = 1 And i = 0

                            t = 0

                            For e = 1 To AreaCount
                                If tempdone(e) = True Then

                                    ' tempbr counts current-group areas that share a narrow border
                                    ' with this frontier area.
                                    tempbr = 0
                                    For h = 1 To AreaCount
                                        If AreaGroup(h) = CurrentAreaGroup Then
                                            If AreaNarrowBorder(e, h) > 0 Then
                                                tempbr = tempbr + 1
                                            End If
                                        End If
                                    Next

                                    If tempbr > 0 Then 'we reached our stopping point
                                        ' The source value is split evenly among those bordering
                                        ' areas, rounded down but at least 1: 10 VP over 3 borders
                                        ' gives 3 each, and 2 VP over 3 gives 1. Each receiving
                                        ' area keeps the largest share any source offers, and
                                        ' tAreaExtraVP records which source gave it.
                                        vn = Max(CInt(Int(tempvp / tempbr)), 1)
                                        For h = 1 To AreaCount
                                            If AreaGroup(h) = CurrentAreaGroup Then
                                                If AreaNarrowBorder(e, h) > 0 Then
                                                    If vn > AreaExtraVP(h) Then
                                                        AreaExtraVP(h) = vn
                                                        tAreaExtraVP(h) = a
                                                    End If
                                                End If
                                            End If
                                        Next
                                        ' Only the first frontier area that reaches the group is
                                        ' credited; the fill for this source ends there.
                                        i = 1 'stop
                                        Exit For
                                    Else
                                        'nothing here, spread
                                        For h = 1 To AreaCount
                                            ' Spreading goes only to narrow-border neighbours
                                            ' whose hostility matches this area's, so a fill from
                                            ' a hostile source crosses only hostile areas. It
                                            ' never enters the current group, because bordering a
                                            ' group area stops the fill first.
                                            If temps(h) = False And tempdone(h) = False Then
                                                If AreaNarrowBorder(e, h) > 0 Then
                                                    If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(AreaCenter(e).x, AreaCenter(e).y).Regime) = game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(AreaCenter(h).x, AreaCenter(h).y).Regime) Then
                                                        tempdone(h) = True
                                                        t = 1
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                    ' A processed area leaves the frontier and is marked visited,
                                    ' so it is never added again.
                                    tempdone(e) = False
                                    temps(e) = True
                                End If
                            Next
                        Loop
                    End If
                End If
            Next

            For a = 1 To AreaCount
                ' OldExtraVP keeps the highest ExtraVP seen per area, which the next round's
                ' one-third carryover reads.
                If AreaExtraVP(a) > OldExtraVP(a) Then
                    OldExtraVP(a) = AreaExtraVP(a)
                End If
                If tlog Then
                    AddLog(GetAreaName(a, True) & " => ExtraVP= " & AreaExtraVP(a).ToString & ", OldExtraVP = " & OldExtraVP(a).ToString)
                End If
            Next

        End If

    End Sub

End Class
