Partial Public Class ProcessingClass


    ''' <summary>
    ''' Runs auto-reinforcement for the regime whose turn it is. It drops that regime's rows
    ''' from the rule string list, disbands empty units for a refund and ranks HQs by depth.
    ''' Each HQ, deepest first, then fills subordinates from its surplus, passes unmet need
    ''' upward and takes surplus back. The log is written at the end.
    ''' </summary>
    Sub DoAutoReinforce()
        ' Holds the number read from column 0 of each string list row while the rows are matched
        ' against game.Data.Turn.
        Dim TurnsAhead As Integer
        Dim i As Integer
        Dim j As Integer
        Dim pass As Integer
        ' Used as a flag in the ranking sweeps. It is set to 1 whenever a sweep ranks at least one
        ' HQ, and the sweeps stop on the first pass that leaves it at 0.
        Dim count As Integer
        Dim unit As Integer
        Dim subunit As Integer
        Dim ID As Integer
        Dim HQID As Integer
        Dim histID As Integer
        Dim ltype As Integer
        ' First carries the refund for a disbanded unit, then counts the passes of the give and
        ' return loops. A value of 1 marks the first pass, the only one that writes the need and
        ' surplus logs.
        Dim loopc As Integer
        Dim hp As Integer
        Dim tries As Integer
        Dim x As Integer
        Dim y As Integer
        Dim sf1 As Integer
        Dim sf2 As Integer
        ' Never assigned in this method, so it stays 0. Every TempValue3(sf4) and MapObj(sf4)
        ' access below therefore works on map 0.
        Dim sf4 As Integer

        Dim HQCounter As Integer
        Dim HQCounter2 As Integer
        ' Reused for several replacement percents: the unit's request when disbanding and building
        ' targets, and the HQ's own request when need is passed upward. Every read that feeds a
        ' calculation follows an assignment capped at 100 by Math.Min.
        Dim RoundsOut As Integer
        Dim ReplPercent As Integer
        Dim SFID As Integer
        Dim SFType As Integer
        Dim reinforcementtype As Integer
        Dim MvtTyp As Integer
        Dim people As Integer
        Dim index1 As Integer
        Dim index2 As Integer
        Dim index3 As Integer
        Dim staffPercent As Integer
        Dim withhold As Integer
        ' The target quantity of one template SF after staff or percent scaling. It is multiplied
        ' by the capped PowerPts to become list weight.
        Dim sollQty As Integer
        Dim fullQty As Integer
        Dim maxPts As Integer
        Dim transferPts As Integer
        Dim sollIndex As Integer
        Dim fromIndex As Integer
        Dim fromPts As Integer
        Dim sollPts As Integer
        Dim hasPts As Integer
        Dim BreakPercent As Integer
        Dim MaxCap As Integer
        Dim startPower As Integer
        Dim minusTurn As Integer
        Dim minusRound As Integer
        Dim firstDone As Integer
        Dim loop1 As Integer
        Dim loop2 As Integer
        Dim loop3 As Integer
        Dim logNr As Integer
        Dim retNr As Integer
        Dim sfNr As Integer
        Dim transportMode As Integer
        Dim sft As Integer
        Dim ShortPts As Integer
        Dim facing As Integer
        Dim oppFacing As Integer
        Dim traffic0 As Integer
        Dim traffic1 As Integer
        Dim RoadType As Integer
        Dim trafficBefore As Integer
        Dim trafficAfter As Integer
        Dim blocked As Boolean
        Dim trafficJam As Boolean
        ' Has two roles. While candidates are collected it says whether the current subunit
        ' qualifies. In the give and return loops it says whether the current pass moved or booked
        ' something, which makes the loop run again.
        Dim PreDefEmpty As Boolean
        Dim loc As Coordinate
        Dim hexPos As Coordinate
        Dim prevPos As Coordinate
        Dim PathList As CoordList

        ' In the return phase this is built from fullQty instead of sollQty, so the cap there
        ' keeps its size even when the unit asks for 0%.
        Dim MoveWeights As SimpleList
        ' The HQ's surplus per key in the current cycle. Transfers and booked shortages draw it
        ' down, and in the last cycle whatever is left is netted against the HQ's pass-on list.
        Dim RemList As SimpleList
        ' A per-unit copy of the need (give phase) or surplus (return phase) before the
        ' RuleVar(883) cap. It feeds FinalRetuns and the type 9 and type 10 logs.
        Dim RemList2 As SimpleList
        ' The receiving unit's target in power points per key. It is built from the unit's
        ' template and, for a sub-HQ, enlarged by its pass-on.
        Dim HQSFRemList As SimpleList
        ' Starts as the unit's holdings and becomes what it still needs (give phase) or what it
        ' holds beyond target (return phase). Only its entries are offered to the transfer
        ' helpers.
        Dim HQRetList As SimpleList
        Dim HQSixtyPercentList As SimpleList

        ' Sized from UnitCounter at entry and indexed by unit. These arrays last across all
        ' HQs and levels, which is how needs travel from lower HQs to their parents.
        Dim HQRemList(game.Data.UnitCounter) As SimpleList
        ' Each unit's unmet need in the current cycle. Every unit's list is recreated at the start
        ' of each cycle, so only the last cycle's remainder is passed upward.
        Dim FinalRetuns(game.Data.UnitCounter) As SimpleList
        ' Stays Nothing until its HQ reaches the settling pass of its last cycle, which is why
        ' readers test it with IsNothing first. Once set, it is replaced, not extended, the next
        ' time that HQ settles.
        Dim HQPassOnList(game.Data.UnitCounter) As SimpleList
        ' Keeps an HQ's pass-on amounts before its own surplus is netted off. In the return phase
        ' the HQ holds back that much instead of returning it.
        Dim FinalHQRemList(game.Data.UnitCounter) As SimpleList
        ' Sums the power points a unit has sent back during its HQ's return phase, so the
        ' RuleVar(883) cap counts earlier returns of that phase.
        Dim ReturnedList(game.Data.UnitCounter) As SimpleList

        ' An upper bound of -1 makes the arrays above empty, so returning here leaves nothing
        ' half-built.
        If game.Data.UnitCounter < 0 Then
            Exit Sub
        End If

        ' Holds each HQ's depth level; -1 means the unit was not ranked.
        Dim unitid(game.Data.UnitCounter) As Integer

        ' One MapMatrix2 per map for each of the three capacity predictions. They are filled per
        ' HQ only when RuleVar(340) > -1. Every read of them sits inside a RuleVar(340) > -1
        ' check, so they are never read while unset.
        Dim sfircalc2pt2(game.Data.MapCounter) As MapMatrix2
        Dim sfircalc2pt1(game.Data.MapCounter) As MapMatrix2
        Dim sfircalc3(game.Data.MapCounter) As MapMatrix2
        ' Every power-point figure below is Qty * Math.Min(recursionloopc, PowerPts). With
        ' 999, five items of PowerPts 4 weigh 20. When Product = 6 the cap is 1, the same five
        ' items weigh 5, and all list weights become item counts.
        Dim recursionloopc As Integer = 999
        If game.Data.Product = 6 Then
            recursionloopc = 1
        End If
        Dim NavDevSMSup As Boolean = False
        ' Enables the traffic bookkeeping after each transfer and is passed on to the main
        ' prediction.
        If game.Data.RuleVar(459) > 0F And game.Data.Product >= 6 Then
            NavDevSMSup = True
        End If

        ' Starts below zero because the ranking loop increments it before each sweep, which makes
        ' the first sweep level 0.
        HQCounter = -1
        Dim minoutercounter As Integer = 0
        Dim maxoutercounter As Integer


        ' Marks every unit as unranked before the sweeps. Integer array elements start at 0, which
        ' would otherwise read as level 0.
        For pass = minoutercounter To game.Data.UnitCounter
            unitid(pass) = -1
        Next pass

        'remove the rows of the rule's string list that refer to the current regime
        If game.Data.RuleVar(499) > 0 Then
            ' Turns the ID held in RuleVar(499) into an index into StringListObj. A result of -1
            ' means there is no such list, and the removal is skipped.
            Dim index As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(499)))
            If index > -1 Then
                Dim RemRows() As Boolean
                ' One flag per row, indexed like the rows, since Length is used as the last row
                ' index in the scan below.
                ReDim RemRows(game.Data.StringListObj(index).Length)
                ' Val reads non-numeric text as 0, so such rows are only removed when the
                ' current regime is 0.
                For i = game.Data.StringListObj(index).Length To 0 Step -1
                    TurnsAhead = CInt(Val(game.Data.StringListObj(index).Data(i, 0)))
                    If TurnsAhead = game.Data.Turn Then
                        RemRows(i) = True
                    End If
                Next i
                ' All marked rows go in one call, so indexes stay valid during the scan.
                game.Data.StringListObj(index).RemoveMultipleRow(RemRows)
            End If
        End If


        ' Resets the log buffer; everything added from here on is written out by WritePLog at
        ' the end.
        plogcounter = -1
        AddPLog("AUTO-REINFORCE")
        AddPLog("")


        ' Runs from the highest index down, so a removal that compacts the unit array cannot
        ' shift units not yet visited.
        For unit = game.Data.UnitCounter To 0 Step -1

            ' Under RuleVar(977), a 0% request is stored back as 100. Unless RuleVar(887) = 1,
            ' this keeps such units from being disbanded below.
            If game.Data.RuleVar(977) > 0 Then
                If game.Data.UnitObj(unit).SOReplacementPercent = 0 Then
                    game.Data.UnitObj(unit).SOReplacementPercent = 100
                End If
            End If

            If game.Data.RuleVar(887) = 1 Then
                ' Under RuleVar(887) = 1 the aggregated request decides; otherwise the unit's own
                ' SOReplacementPercent does. Both are capped at 100, and only a result of exactly
                ' 0 allows disbanding below.
                RoundsOut = Math.Min(100, game.HandyFunctionsObj.GetAggregatedReplacementRequest(unit, -1))
            Else
                RoundsOut = Math.Min(100, game.Data.UnitObj(unit).SOReplacementPercent)
            End If

            ' Disbands units with no SFs, a 0 request, a map position, the current regime and
            ' no PreDef.
            If game.Data.UnitObj(unit).SFCount = -1 And RoundsOut = 0 And game.Data.UnitObj(unit).X > -1 And game.Data.UnitObj(unit).Regime = game.Data.Turn And game.Data.UnitObj(unit).PreDef = -1 Then
                ' Doubles as the refund. It stays 0 when the unit has no historical entry or the
                ' PP used is not positive.
                loopc = 0
                If game.Data.UnitObj(unit).Historical > -1 Then
                    histID = game.Data.UnitObj(unit).Historical
                    ' A historical with a model master takes the master's PP and subpart slots for
                    ' the refund, not its own.
                    If game.Data.HistoricalUnitObj(histID).ModelMaster > -1 Then
                        histID = game.Data.HistoricalUnitObj(histID).ModelMaster
                    End If
                    ' Refund is the historical's PP, or its model master's, split evenly over
                    ' its filled subpart slots. Example: 60 PP over 3 slots gives 20.
                    If game.Data.HistoricalUnitObj(histID).PP > 0 Then
                        hp = 0
                        ' Counts the filled slots among SubParts 0 to 9 of the historical, or of
                        ' its model master.
                        For j = 0 To 9
                            If game.Data.HistoricalUnitObj(histID).SubParts(j) > -1 Then
                                hp += 1
                            End If
                        Next j
                        ' CInt rounds the share to the nearest integer, with halves going to even.
                        ' Example: 50 PP over 3 slots is 16.67, which gives 17.
                        loopc = CInt(game.Data.HistoricalUnitObj(histID).PP / hp)
                    End If
                End If

                ' Logged before removal so the unit's name can still be read.
                AddPLog("(RETURN) DISBAND EMPTY UNIT = " & game.Data.UnitObj(unit).Name & " earns " & Str(loopc) & " pp point as refund.")
                game.Data.RemoveUnit(unit, Nothing, False)
                ' The unit is removed either way; only the refund is withheld for an AI regime
                ' under RuleVar(914) = 1.
                If Not (game.Data.RegimeObj(game.Data.Turn).AI And game.Data.RuleVar(914) = 1) Then
                    ' The refund goes to the ResPts of the regime whose turn it is. A refund of 0
                    ' adds nothing.
                    game.Data.RegimeObj(game.Data.Turn).ResPts += loopc
                End If
            End If
        Next unit

        ' Ranks HQs by depth. Level 0 is a top HQ with HQ = -1, and level n is an HQ whose
        ' parent got level n-1 on the previous sweep. Sweeps repeat until one adds nothing.
        ' Non-HQ units keep -1, and so does any HQ whose chain never reaches a top HQ of this
        ' regime; those HQs are never processed.
        Do
            count = 0
            ' Each sweep asks for exactly one level: 0 on the first sweep, then 1, 2 and so on.
            HQCounter += 1
            For ID = 0 To game.Data.UnitCounter
                ' Only this regime's HQs without a PreDef take part. A sub-HQ whose parent fails
                ' this test never gets a level, because its parent never does.
                If game.Data.UnitObj(ID).Regime = game.Data.Turn And game.Data.UnitObj(ID).IsHQ And game.Data.UnitObj(ID).PreDef <= -1 Then
                    If HQCounter = 0 Then
                        If game.Data.UnitObj(ID).HQ = -1 Then
                            unitid(ID) = 0
                            count = 1
                        End If
                    ElseIf game.Data.UnitObj(ID).HQ > -1 And unitid(ID) = -1 And game.Data.UnitObj(ID).PreDef <= -1 Then
                        unit = game.Data.UnitObj(ID).HQ
                        ' The parent must have been ranked in the previous sweep, so a parent
                        ' ranked earlier in the same sweep does not count yet. Example: with C
                        ' under B under A and A at level 0, B gets 1 on sweep 1 and C gets 2 on
                        ' sweep 2, whatever their index order.
                        If unitid(unit) = HQCounter - 1 Then
                            count = 1
                            unitid(ID) = HQCounter
                        End If
                    End If
                End If
            Next ID
        Loop While count > 0



        ' The last sweep added nothing, so HQCounter is one past the deepest level. Example:
        ' levels 0, 1 and 2 found leave HQCounter = 3, so 2 after this line. With no HQ at all
        ' the result is -1 and the level loop below runs zero times.
        HQCounter -= 1

        maxoutercounter = HQCounter

        ' Under RuleVar(887) = 1 only top-level HQs run. They reach the whole chain through
        ' IsUnitInHQChain, and pass-on and shortage netting are skipped.
        If game.Data.RuleVar(887) = 1 Then maxoutercounter = 0

        ' Levels run deepest first, so each lower HQ has filled HQPassOnList for itself before
        ' its parent is processed. The parent then adds those passed-on needs to that sub-HQ's
        ' request.
        For j = maxoutercounter To 0 Step -1

            ' Each level rescans every unit. HQs of the same level are handled in index order, and
            ' each one's results in the shared per-unit arrays are visible to HQs handled after
            ' it.
            For HQID = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(HQID).Regime = game.Data.Turn And game.Data.UnitObj(HQID).IsHQ And game.Data.UnitObj(HQID).PreDef <= -1 Then
                    If unitid(HQID) = j Then
                        AddPLog("")
                        AddPLog("----------------------")
                        AddPLog("----------------------")
                        AddPLog("AUTO-REINFORCE CHECKING FOR " & game.Data.UnitObj(HQID).Name)
                        AddPLog("----------------------")
                        AddPLog("----------------------")
                        AddPLog("")
                        '*************************************************
                        'MAKE TEMPVALUE REFS FOR CALC1, 2 AND 3
                        '
                        If game.Data.RuleVar(340) > -1 Then


                            ' RuleVar(2) as move type and theater 0. This map is checked
                            ' against AirCap.
                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(2)), 0, CInt(game.Data.RuleVar(339)), game.Data.UnitObj(HQID).X, game.Data.UnitObj(HQID).Y, game.Data.UnitObj(HQID).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                            ' Each prediction leaves its result in TempValue, and the next call
                            ' reuses it. Each map's matrix is therefore taken with Clone before
                            ' the following prediction runs.
                            For sf2 = 0 To game.Data.MapCounter
                                sfircalc2pt1(sf2) = game.EditObj.TempValue(sf2).Clone()
                            Next sf2


                            ' RuleVar(1) as move type and theater 1. This map is checked
                            ' against NavyCap.
                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(1)), 1, CInt(game.Data.RuleVar(339)), game.Data.UnitObj(HQID).X, game.Data.UnitObj(HQID).Y, game.Data.UnitObj(HQID).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                            For sf2 = 0 To game.Data.MapCounter
                                sfircalc2pt2(sf2) = game.EditObj.TempValue(sf2).Clone()
                            Next sf2


                            ' RuleVar(0) as move type and theater 0. This map is checked
                            ' against LandCap.
                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(0)), 0, CInt(game.Data.RuleVar(339)), game.Data.UnitObj(HQID).X, game.Data.UnitObj(HQID).Y, game.Data.UnitObj(HQID).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                            For sf2 = 0 To game.Data.MapCounter
                                sfircalc3(sf2) = game.EditObj.TempValue(sf2).Clone()
                            Next sf2

                        End If

                        '
                        'MAKE TEMPVALUE REFS FOR CALC1, 2 AND 3
                        '*************************************************
                        For minusTurn = 1 To 2
                            ' Four cycles per HQ, in this order: priority 1 with type 1, priority
                            ' 1 with type 2, priority 2 with type 1, and priority 2 with type 2.
                            ' Pass-on to the parent and the return phase run only in the last of
                            ' them.
                            For minusRound = 0 To 1

                                ' Pending window messages are processed here, so UI handlers
                                ' can run between cycles.
                                System.Windows.Forms.Application.DoEvents()

                                For sf1 = 0 To game.Data.UnitCounter
                                    ' Every unit's list restarts empty each cycle, so only the
                                    ' last cycle's unmet need can reach the pass-on step. Units
                                    ' that are never served keep an empty list.
                                    FinalRetuns(sf1) = New SimpleList
                                Next sf1
                                ' Under RuleVar(455), TempValue3 keeps each hex's regime as
                                ' read between the two MakeFuzzyOwner calls. The path walk
                                ' compares against this snapshot to find hexes not owned by
                                ' the current regime.
                                If game.Data.RuleVar(455) > 0 Then
                                    game.HandyFunctionsObj.MakeFuzzyOwner(True, False, game.Data.Turn)
                                    game.HandyFunctionsObj.RedimTempValue3(0)
                                    For x = 0 To game.Data.MapObj(sf4).MapWidth
                                        For y = 0 To game.Data.MapObj(sf4).MapHeight
                                            game.EditObj.TempValue3(sf4).Value(x, y) = game.Data.MapObj(0).HexObj(x, y).Regime
                                        Next y
                                    Next x
                                    game.HandyFunctionsObj.MakeFuzzyOwner(False, False, game.Data.Turn)
                                End If

                                ' Main prediction from the HQ. Its TempValue and TempCameFrom
                                ' feed the reach test, the blocking path walk and the traffic
                                ' walk below. It runs after the ownership refresh so it sees
                                ' the current FuzzyBlock state.
                                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(339)), game.Data.UnitObj(HQID).X, game.Data.UnitObj(HQID).Y, game.Data.UnitObj(HQID).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, NavDevSMSup, False, 0, 1, 0, 0, False, 0)


                                AddPLog("")
                                AddPLog("*********************")
                                AddPLog("FOR HQ: " & game.Data.UnitObj(HQID).Name & " , PRIORITY CYCLE: " & minusTurn.ToString & " , REINFORCEMENTTYPE1/2 = " & (minusRound + 1).ToString)
                                AddPLog("*********************")
                                AddPLog("")


                                ' * Get HQ's reinfrequest
                                RemList = New SimpleList

                                ' RemList starts as the HQ's own stock in power points. Data3
                                ' counts the SFs. After the template is subtracted it holds
                                ' only what the HQ can give away.
                                unit = HQID

                                ' RemList is rebuilt each cycle from the HQ's current SFs. Items
                                ' given away in an earlier cycle are therefore no longer counted
                                ' as surplus.
                                For pass = 0 To game.Data.UnitObj(unit).SFCount
                                    SFID = game.Data.UnitObj(unit).SFList(pass)
                                    SFType = game.Data.SFObj(SFID).Type
                                    If minusRound = 0 Then
                                        ' Round 0 keys the stock by ReinforcementType and round 1
                                        ' by ReinforcementType2. The same SF can therefore count
                                        ' as surplus of a different key in the second round.
                                        reinforcementtype = game.Data.SFTypeObj(SFType).ReinforcementType
                                    Else
                                        reinforcementtype = game.Data.SFTypeObj(SFType).ReinforcementType2
                                    End If
                                    MvtTyp = game.Data.SFObj(SFID).MoveType
                                    ' People is part of the key, so SFs that differ only in People
                                    ' are kept in separate entries.
                                    people = game.Data.SFObj(SFID).People
                                    ' All lists here are keyed by the triple (reinforcement
                                    ' type, move type, people). Every FindNr below matches on
                                    ' that same triple.
                                    index1 = RemList.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)
                                    If index1 > -1 Then
                                        ' Example: an SF of qty 5 and PowerPts 4 adds 20 points. A
                                        ' second SF with the same key and qty 2 raises the entry
                                        ' to 28 and Data3 to 2. Under Product 6 the same pair
                                        ' gives 7.
                                        RemList.Weight(index1) += game.Data.SFObj(SFID).Qty * Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts)
                                        RemList.Data3(index1) += 1
                                    Else
                                        ' Add stores the key as Id = reinforcement type, Data1 =
                                        ' move type and Data2 = people. The 1 is the first SF
                                        ' count in Data3.
                                        RemList.Add(reinforcementtype, game.Data.SFObj(SFID).Qty * Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts), MvtTyp, people, 1, 0, 0, False, False)
                                    End If
                                Next pass

                                '* GET HQ'S HISTORICAL HQ'S REINFREQUEST
                                histID = game.Data.UnitObj(HQID).Historical
                                ' Finds the HQ's template. For a split historical (ModelMaster >
                                ' -1) it is the model master's subpart at the HQ's
                                ' HistoricalSubPart, and none when that index is -1. For an
                                ' unsplit historical it is the historical's own subpart, or slot 0
                                ' when the index is -1. GetPreDef then maps the result to the
                                ' template unit.
                                If histID > -1 Then
                                    If game.Data.HistoricalUnitObj(histID).ModelMaster > -1 Then
                                        'SPLITTED
                                        ltype = game.Data.UnitObj(HQID).HistoricalSubPart
                                        If ltype > -1 Then
                                            unit = game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(histID).ModelMaster).SubParts(ltype)
                                        Else
                                            unit = -1
                                        End If
                                    Else
                                        'UNSPLITTED
                                        ltype = game.Data.UnitObj(HQID).HistoricalSubPart
                                        If ltype > -1 Then
                                            unit = game.Data.HistoricalUnitObj(histID).SubParts(ltype)
                                        Else
                                            unit = game.Data.HistoricalUnitObj(histID).SubParts(0)
                                        End If
                                    End If
                                Else
                                    unit = -1
                                End If
                                ' The HQ's template is always subtracted by ReinforcementType,
                                ' even in the round where the stock above was keyed by
                                ' ReinforcementType2.
                                unit = game.HandyFunctionsObj.GetPreDef(unit)
                                ' With no template, nothing is subtracted and the whole stock
                                ' counts as surplus.
                                If unit > -1 Then

                                    For pass = 0 To game.Data.UnitObj(unit).SFCount
                                        SFID = game.Data.UnitObj(unit).SFList(pass)
                                        SFType = game.Data.SFObj(SFID).Type
                                        reinforcementtype = game.Data.SFTypeObj(SFType).ReinforcementType
                                        MvtTyp = game.Data.SFObj(SFID).MoveType
                                        people = game.Data.SFObj(SFID).People
                                        index1 = RemList.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)

                                        ' Compares the template's staff points with what the HQ
                                        ' needs, in percent. Math.Max(1, ...) keeps a need of 0
                                        ' from dividing by zero. Example: 80 points against 100
                                        ' needed gives 80.
                                        staffPercent = CInt(100 * (game.HandyFunctionsObj.GetStaffPoints(unit) / Math.Max(1, game.HandyFunctionsObj.GetStaffNeeded(HQID))))
                                        sollQty = game.Data.SFObj(SFID).Qty

                                        ' While the HQ's staff is below 100%, template staff
                                        ' SFs count as larger by 100 / staffPercent, so the HQ
                                        ' holds back more of them. Example: template qty 4 at
                                        ' 80% counts as 5.
                                        If game.Data.UnitObj(unit).IsHQ AndAlso game.Data.SFTypeObj(SFType).StaffPts > 0 AndAlso game.HandyFunctionsObj.GetStaffPercent(HQID, False, 0, 0) < 100 Then
                                            sollQty = CInt(sollQty * (100 / staffPercent))
                                        End If

                                        If index1 > -1 Then
                                            ' Holdings minus template, in points. A template line
                                            ' whose key the HQ does not hold changes nothing here.
                                            RemList.Weight(index1) -= sollQty * Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts)
                                            ' Entries under 1 point are dropped, meaning the HQ
                                            ' has none of that key to spare. Stock keys absent
                                            ' from the template stay whole, so all of them count
                                            ' as surplus.
                                            If RemList.Weight(index1) < 1 Then
                                                RemList.RemoveNr(index1)
                                            End If
                                        End If

                                    Next pass

                                End If

                                ' Candidates for this HQ, with current strength percent as
                                ' weight.
                                HQSixtyPercentList = New SimpleList

                                ' Every unit is tested for each HQ and each cycle, so the
                                ' candidate list is rebuilt from scratch four times per HQ.
                                For subunit = 0 To game.Data.UnitCounter

                                    ' Direct subordinates that are not battlegroups, or under
                                    ' RuleVar(887) any unit in the chain; sub-HQs included.
                                    If game.Data.UnitObj(subunit).PreDef = -1 And game.Data.UnitObj(subunit).Regime = game.Data.Turn And Not game.HandyFunctionsObj.CheckIsBattlegroup(subunit) _
                                      AndAlso (game.Data.UnitObj(subunit).HQ = HQID _
                                      Or game.Data.RuleVar(887) = 1 And game.HandyFunctionsObj.IsUnitInHQChain(subunit, HQID)) Then

                                        PreDefEmpty = False

                                        ' The reach test applies to units with a historical
                                        ' subpart, and to HQs, but only while they stand on the
                                        ' map. All other units are skipped.
                                        If (game.Data.UnitObj(subunit).Historical > -1 And game.Data.UnitObj(subunit).HistoricalSubPart > -1 _
                                          Or game.Data.UnitObj(subunit).IsHQ) AndAlso game.Data.UnitObj(subunit).X > -1 Then

                                            ' Reachable within the RuleVar(339) limit on the
                                            ' main prediction from the HQ.
                                            If game.EditObj.TempValue(0).Value(game.Data.UnitObj(subunit).X, game.Data.UnitObj(subunit).Y) <= game.Data.RuleVar(339) Then
                                                PreDefEmpty = True
                                            End If


                                            ' Only units with a historical entry can reach the
                                            ' candidate list. An HQ that qualifies above but has
                                            ' no historical entry is never served here.
                                            If game.Data.UnitObj(subunit).Historical > -1 Then
                                                ' For an unsplit historical that is not an HQ, the
                                                ' reach result is replaced: the unit qualifies
                                                ' whenever its subpart slot is filled, whatever its
                                                ' distance.
                                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(subunit).Historical).ModelMaster = -1 And Not game.Data.UnitObj(subunit).IsHQ Then
                                                    'SUBPARTSPLITTED
                                                    PreDefEmpty = False

                                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(subunit).Historical).SubParts(game.Data.UnitObj(subunit).HistoricalSubPart) > -1 Then
                                                        PreDefEmpty = True
                                                    End If
                                                End If
                                                ' In the first priority cycle only units whose
                                                ' aggregated request is at least 999 are served. All
                                                ' others wait for minusTurn 2.
                                                If game.HandyFunctionsObj.GetAggregatedReplacementRequest(subunit, -1) < 999 And minusTurn = 1 Then
                                                    ' This check comes after the subpart override above,
                                                    ' so it can still remove a unit that the override
                                                    ' let in.
                                                    PreDefEmpty = False
                                                End If
                                                ' Walks the came-from chain from the unit back to
                                                ' the HQ, checking from the HQ end. The first hex
                                                ' not owned by the regime is given FuzzyBlock = 1,
                                                ' the prediction is redone and the walk restarts.
                                                ' The FuzzyBlock marks stay on the map hexes after
                                                ' this method.
                                                If game.Data.RuleVar(455) > 0 AndAlso PreDefEmpty = True Then
                                                    blocked = True
                                                    ' Counts restarts of the path walk. Each restart
                                                    ' follows a new FuzzyBlock mark and a fresh
                                                    ' prediction.
                                                    tries = 0
                                                    Do While blocked
                                                        tries += 1
                                                        blocked = False
                                                        ' The path is rebuilt from TempCameFrom on every
                                                        ' try, since the prediction is redone after each
                                                        ' block.
                                                        PathList = New CoordList
                                                        loc.x = game.Data.UnitObj(subunit).X
                                                        loc.y = game.Data.UnitObj(subunit).Y
                                                        loc.onmap = True
                                                        Do While loc.onmap

                                                            ' Steps to the hex the prediction came from. The
                                                            ' unit's own hex is never added, and the walk ends
                                                            ' at the first step that is off the map.
                                                            loc = game.EditObj.TempCameFrom(0).Value(loc.x, loc.y)

                                                            If loc.onmap Then
                                                                PathList.AddCoord(loc.x, loc.y, 0)
                                                            End If
                                                        Loop
                                                        ' An empty path, which happens when the unit's hex
                                                        ' has no on-map predecessor, skips the ownership
                                                        ' check entirely.
                                                        If PathList.counter > -1 Then
                                                            blocked = False
                                                            For pass = PathList.counter To 0 Step -1
                                                                ' Ownership is read from the TempValue3 snapshot,
                                                                ' which this loop never refreshes. Live hex regimes
                                                                ' are not consulted here.
                                                                If game.EditObj.TempValue3(sf4).Value(PathList.coord(pass).x, PathList.coord(pass).y) <> game.Data.Turn Then
                                                                    'HEXBLOCK
                                                                    game.Data.MapObj(0).HexObj(PathList.coord(pass).x, PathList.coord(pass).y).FuzzyBlock = 1

                                                                    game.HandyFunctionsObj.MakeFuzzyOwner(False, False, game.Data.Turn)
                                                                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(339)), game.Data.UnitObj(HQID).X, game.Data.UnitObj(HQID).Y, game.Data.UnitObj(HQID).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, NavDevSMSup, False, 0, 1, 0, 0, False, 0)
                                                                    ' Exit For leaves the walk at the first foreign hex,
                                                                    ' so at most one hex is marked per try.
                                                                    blocked = True
                                                                    Exit For
                                                                End If
                                                            Next pass
                                                        End If

                                                        ' Once the path is clear, a unit that the re-routed
                                                        ' prediction puts beyond the RuleVar(339) limit is
                                                        ' dropped.
                                                        If Not blocked AndAlso game.EditObj.TempValue(game.Data.UnitObj(subunit).Map).Value(game.Data.UnitObj(subunit).X, game.Data.UnitObj(subunit).Y) > game.Data.RuleVar(339) Then
                                                            PreDefEmpty = False
                                                        End If
                                                        ' Gives up after 1000 tries and leaves the unit
                                                        ' unserved, so a path that keeps being blocked
                                                        ' cannot loop forever.
                                                        If tries > 999 Then
                                                            blocked = False
                                                            PreDefEmpty = False
                                                        End If
                                                    Loop
                                                End If

                                                '******fill prefdefremlist******
                                                If PreDefEmpty = True Then


                                                    ' Written only for units that made it into the
                                                    ' candidate list.
                                                    AddPLog("Under command: -" & game.Data.UnitObj(subunit).Name)
                                                    ' BreakPercent is reused as current strength in
                                                    ' percent, capped at 100. Example: 300 of 400 start
                                                    ' power gives 75. A unit with start power 0 counts
                                                    ' as 100, so it sorts last.
                                                    BreakPercent = game.HandyFunctionsObj.GetBreakPercent(subunit)

                                                    ' Reused to hold the unit's absolute power points,
                                                    ' the numerator of the strength percent below.
                                                    people = game.HandyFunctionsObj.GetPowerPtsAbsolute(subunit, False, True)

                                                    MaxCap = CInt(game.Data.RuleVar(307))
                                                    startPower = game.HandyFunctionsObj.GetStartPower(subunit)
                                                    index2 = CInt(startPower * (BreakPercent / 100))
                                                    If startPower = 0 Then
                                                        BreakPercent = 100
                                                    Else
                                                        BreakPercent = Math.Min(100, CInt(people / startPower * 100))
                                                    End If

                                                    ' Id is the unit and Weight its strength percent,
                                                    ' which the per-pass Sort orders on.
                                                    HQSixtyPercentList.Add(subunit, BreakPercent, 0, 0, 0, 0, 0, False, False)


                                                End If
                                                '******fill prefdefremlist******
                                            End If
                                        End If
                                    End If

                                Next subunit

                                ' Each pass of this loop moves at most one SF from the HQ in
                                ' total. Once a unit receives an item or a shortage is booked,
                                ' PreDefEmpty turns True, later units in the list only rebuild
                                ' their lists, and the loop runs again. Every pass re-sorts
                                ' the candidates by their updated strength, so the weakest
                                ' unit is always served next.
                                PreDefEmpty = True
                                ' Counts the passes of this HQ's give loop in the current cycle.
                                ' The need logs further down are written only when it is 1.
                                loopc = 0

                                Do While PreDefEmpty = True

                                    ' Incremented before the units are visited, so the first pass
                                    ' runs with 1.
                                    loopc += 1
                                    PreDefEmpty = False
                                    firstDone = 0


                                    'sort prefdefremlist the most damaged unit first
                                    HQSixtyPercentList.Sort()

                                    For loop1 = 0 To HQSixtyPercentList.Counter
                                        ID = HQSixtyPercentList.Id(loop1)

                                        ' HQRemList is created once per unit and keeps booked
                                        ' shortages for the rest of this run.
                                        If IsNothing(HQRemList(ID)) Then
                                            HQRemList(ID) = New SimpleList
                                        End If

                                        If game.Data.RuleVar(887) = 1 Then
                                            ' The unit's request, capped at 100. It scales the
                                            ' target in the need step and the pass-on amounts
                                            ' added for a sub-HQ.
                                            ReplPercent = Math.Min(game.HandyFunctionsObj.GetAggregatedReplacementRequest(ID, -1), 100)
                                        Else
                                            ReplPercent = Math.Min(100, game.Data.UnitObj(ID).SOReplacementPercent)
                                        End If

                                        'get unit model soll tabelle
                                        histID = game.Data.UnitObj(ID).Historical
                                        ' The template is resolved as it was for the HQ above.
                                        If histID > -1 Then
                                            If game.Data.HistoricalUnitObj(histID).ModelMaster > -1 Then
                                                'SPLITTED
                                                ltype = game.Data.UnitObj(ID).HistoricalSubPart
                                                If ltype > -1 Then
                                                    unit = game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(histID).ModelMaster).SubParts(ltype)
                                                Else
                                                    unit = -1
                                                End If

                                            Else
                                                'UNSPLITTED
                                                ltype = game.Data.UnitObj(ID).HistoricalSubPart
                                                If ltype > -1 Then
                                                    unit = game.Data.HistoricalUnitObj(histID).SubParts(ltype)
                                                Else
                                                    unit = game.Data.HistoricalUnitObj(histID).SubParts(0)
                                                End If
                                            End If
                                        Else
                                            unit = -1
                                        End If

                                        ' The three lists are built anew for each unit on every
                                        ' pass. A unit with no template keeps them empty, so only
                                        ' pass-on can give a sub-HQ a need.
                                        HQSFRemList = New SimpleList
                                        HQRetList = New SimpleList
                                        MoveWeights = New SimpleList


                                        If unit > -1 Then

                                            unit = game.HandyFunctionsObj.GetPreDef(unit)

                                            For pass = 0 To game.Data.UnitObj(unit).SFCount
                                                SFID = game.Data.UnitObj(unit).SFList(pass)
                                                SFType = game.Data.SFObj(SFID).Type

                                                ' Target lines are keyed by ReinforcementType in
                                                ' every round. In round 1 a need can therefore only
                                                ' meet the HQ's type-2 stock through the converted
                                                ' entries built further down.
                                                reinforcementtype = game.Data.SFTypeObj(SFType).ReinforcementType

                                                MvtTyp = game.Data.SFObj(SFID).MoveType
                                                people = game.Data.SFObj(SFID).People
                                                index1 = HQSFRemList.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)

                                                withhold = 0
                                                ' Here the staff percent divides by the unit's own
                                                ' staff need, matching the GetStaffPercent(ID) test
                                                ' below.
                                                staffPercent = CInt(100 * (game.HandyFunctionsObj.GetStaffPoints(unit) / Math.Max(1, game.HandyFunctionsObj.GetStaffNeeded(ID))))


                                                sollQty = game.Data.SFObj(SFID).Qty
                                                ' For an HQ template, staff SFs get withhold = 1
                                                ' (stored in Data5) and are scaled up for missing
                                                ' staff, but never below template qty. Non-staff SFs
                                                ' of an HQ template keep their full qty; only non-HQ
                                                ' templates are scaled by the replacement percent.
                                                If game.Data.UnitObj(unit).IsHQ Then
                                                    'sfir soll för fehlende stabspte
                                                    If game.Data.SFTypeObj(SFType).StaffPts > 0 Then
                                                        withhold = 1
                                                        If game.HandyFunctionsObj.GetStaffPercent(ID, False, 0, 0) < 100 Then
                                                            sollQty = CInt(sollQty * (100 / staffPercent))
                                                            If sollQty < game.Data.SFObj(SFID).Qty Then
                                                                sollQty = game.Data.SFObj(SFID).Qty
                                                            End If
                                                        End If

                                                    End If

                                                ElseIf Not game.Data.UnitObj(unit).IsHQ Or game.Data.SFTypeObj(SFType).StaffPts <= 0 Then

                                                    If game.Data.RuleVar(887) = 1 Then
                                                        RoundsOut = Math.Min(100, game.HandyFunctionsObj.GetAggregatedReplacementRequest(ID, -1))
                                                    Else
                                                        RoundsOut = Math.Min(100, game.Data.UnitObj(ID).SOReplacementPercent)
                                                    End If

                                                    ' Example: template qty 10 at 70% gives 7. CInt
                                                    ' rounds halves to even, so 2.5 becomes 2.
                                                    sollQty = CInt(sollQty * (RoundsOut / 100))
                                                End If

                                                ' Zero-quantity lines are skipped, so a unit
                                                ' requesting 0% has an empty target and asks for
                                                ' nothing from its template.
                                                If sollQty > 0 Then
                                                    If index1 > -1 Then
                                                        ' Data3 counts how many template lines share the
                                                        ' key.
                                                        HQSFRemList.Weight(index1) += sollQty * Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts)
                                                        HQSFRemList.Data3(index1) += 1
                                                    Else
                                                        HQSFRemList.Add(reinforcementtype, sollQty * Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts), MvtTyp, people, 1, 0, withhold, False, False)
                                                    End If
                                                End If

                                            Next pass

                                            ' Snapshot of the target before any pass-on is
                                            ' added. The RuleVar(883) cap is taken from it.
                                            MoveWeights = New SimpleList
                                            For pass = 0 To HQSFRemList.Counter
                                                ' Data5 carries the staff withhold flag into the
                                                ' snapshot; Data3 is not copied.
                                                MoveWeights.Add(HQSFRemList.Id(pass), HQSFRemList.Weight(pass), HQSFRemList.Data1(pass), HQSFRemList.Data2(pass), 0, 0, HQSFRemList.Data5(pass), False, False)
                                            Next pass

                                            ' HQRetList first collects what the unit already
                                            ' holds, but only for keys that appear in its
                                            ' template.
                                            For pass = 0 To game.Data.UnitObj(ID).SFCount
                                                SFID = game.Data.UnitObj(ID).SFList(pass)
                                                SFType = game.Data.SFObj(SFID).Type
                                                reinforcementtype = game.Data.SFTypeObj(SFType).ReinforcementType
                                                MvtTyp = game.Data.SFObj(SFID).MoveType
                                                people = game.Data.SFObj(SFID).People

                                                withhold = 0
                                                ' Marks staff SFs with 1 in Data5, as in the
                                                ' template list.
                                                If game.Data.SFTypeObj(SFType).StaffPts > 0 Then
                                                    withhold = 1
                                                End If

                                                index1 = HQSFRemList.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)
                                                ' Holdings whose key is not in the template are left
                                                ' out, so they neither meet nor reduce any need.
                                                If index1 > -1 Then
                                                    index1 = HQRetList.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)
                                                    transferPts = game.Data.SFObj(SFID).Qty * Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts)
                                                    If index1 > -1 Then
                                                        HQRetList.Weight(index1) += transferPts
                                                        HQRetList.Data3(index1) += 1
                                                    Else
                                                        HQRetList.Add(reinforcementtype, transferPts, MvtTyp, people, 1, 0, withhold, False, False)
                                                        index1 = HQRetList.Counter
                                                    End If
                                                End If
                                            Next pass

                                            'count surplus of the first reinforcement type as the second one
                                            For pass = 0 To game.Data.UnitObj(ID).SFCount
                                                SFID = game.Data.UnitObj(ID).SFList(pass)
                                                SFType = game.Data.SFObj(SFID).Type
                                                reinforcementtype = game.Data.SFTypeObj(SFType).ReinforcementType
                                                MvtTyp = game.Data.SFObj(SFID).MoveType
                                                people = game.Data.SFObj(SFID).People

                                                withhold = 0
                                                If game.Data.SFTypeObj(SFType).StaffPts > 0 Then
                                                    withhold = 1
                                                End If

                                                ' Holdings of the first type above target are
                                                ' re-counted as the second type. When both
                                                ' ReinfRatio values are positive and differ, they
                                                ' are converted at ReinfRatio(type1) /
                                                ' ReinfRatio(type2). Example: 30 surplus at ratios 2
                                                ' and 3 adds 20 points of type2 and removes 30 from
                                                ' type1.
                                                If game.Data.SFTypeObj(SFType).ReinforcementType2 > -1 Then
                                                    sollIndex = HQSFRemList.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)
                                                    If sollIndex > -1 Then
                                                        sollPts = HQSFRemList.Weight(sollIndex)
                                                    Else
                                                        sollPts = 0
                                                    End If
                                                    index1 = HQRetList.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)
                                                    If index1 > -1 Then
                                                        hasPts = HQRetList.Weight(index1)
                                                        ' Only holdings above the first type's target can be
                                                        ' converted. When the unit holds exactly its target
                                                        ' or less, this SF adds nothing to the second type.
                                                        If hasPts > sollPts Then
                                                            transferPts = game.Data.SFObj(SFID).Qty * Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts)
                                                            ' Each SF converts at most its own points and at
                                                            ' most the current surplus. The surplus is re-read
                                                            ' after every conversion, so the total taken from
                                                            ' type1 never exceeds the starting surplus. Example:
                                                            ' with an SF worth 20 and a surplus of 30, 20 moves,
                                                            ' and a second such SF then moves only 10.
                                                            transferPts = Math.Min(transferPts, hasPts - sollPts)
                                                            fromIndex = index1
                                                            reinforcementtype = game.Data.SFTypeObj(SFType).ReinforcementType2
                                                            fromPts = transferPts
                                                            If (game.Data.SFTypeObj(SFType).ReinforcementType > -1 And game.Data.SFTypeObj(SFType).ReinforcementType2 > -1) AndAlso (game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType2) > 0 And game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType) > 0) AndAlso game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType) <> game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType2) Then
                                                                transferPts = CInt(Int(transferPts * (game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType) / game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType2))))
                                                            End If
                                                            index1 = HQRetList.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)
                                                            If index1 > -1 Then
                                                                HQRetList.Weight(index1) += transferPts
                                                                HQRetList.Data3(index1) += 1
                                                                HQRetList.Weight(fromIndex) -= fromPts
                                                                If HQRetList.Weight(fromIndex) <= 0 Then HQRetList.RemoveNr(fromIndex)
                                                            Else
                                                                ' Add appends at the end, so fromIndex still points
                                                                ' at the first-type entry when it is reduced next.
                                                                HQRetList.Add(reinforcementtype, transferPts, MvtTyp, people, 1, 0, withhold, False, False)
                                                                index1 = HQRetList.Counter
                                                                HQRetList.Weight(fromIndex) -= fromPts
                                                                If HQRetList.Weight(fromIndex) <= 0 Then HQRetList.RemoveNr(fromIndex)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next pass

                                            'add the soll items the unit lacks entirely
                                            For pass = HQSFRemList.Counter To 0 Step -1
                                                index1 = HQRetList.FindNr(HQSFRemList.Id(pass), HQSFRemList.Data1(pass), HQSFRemList.Data2(pass), -1, -1, -1)
                                                If index1 = -1 Then
                                                    HQRetList.Add(HQSFRemList.Id(pass), 0, HQSFRemList.Data1(pass), HQSFRemList.Data2(pass), 0, 0, HQSFRemList.Data5(pass), False, False)
                                                End If
                                            Next pass

                                            'turn retlist into what is still missing of the soll
                                            For pass = HQRetList.Counter To 0 Step -1
                                                index1 = HQSFRemList.FindNr(HQRetList.Id(pass), HQRetList.Data1(pass), HQRetList.Data2(pass), -1, -1, -1)
                                                If index1 > -1 Then
                                                    index2 = HQSFRemList.Weight(index1)
                                                    index3 = HQRetList.Weight(pass)

                                                    ' Target is Int(target weight * ReplPercent / 100).
                                                    ' Example: weight 80 at 80% gives 64, so a unit
                                                    ' holding 50 still lacks 14. Entries already met are
                                                    ' removed.
                                                    If index3 >= CInt(Int(index2 * (ReplPercent / 100))) Then
                                                        HQRetList.RemoveNr(pass)
                                                    Else
                                                        ' Example: weight 80 at 50% gives a target of 40, so
                                                        ' a unit holding 25 still needs 15.
                                                        HQRetList.Weight(pass) = CInt(Int(index2 * (ReplPercent / 100))) - index3
                                                    End If
                                                Else
                                                    ' Keys outside the template are dropped from the
                                                    ' need, including type-2 entries created by
                                                    ' conversion when that key is not in the template.
                                                    HQRetList.RemoveNr(pass)
                                                End If

                                            Next pass


                                        End If


                                        ' RemList2 keeps the uncapped need. It is the source
                                        ' for FinalRetuns, which can be passed up, and for the
                                        ' type 9 log.
                                        RemList2 = New SimpleList
                                        For pass = 0 To HQRetList.Counter
                                            RemList2.Add(HQRetList.Id(pass), HQRetList.Weight(pass), HQRetList.Data1(pass), HQRetList.Data2(pass), 0, 0, 0, False, False)
                                        Next pass


                                        ' Per key, a unit may receive at most RuleVar(883)% of
                                        ' its template (at least 1), less what its type 2 logs
                                        ' already show as received. Example: 50 at 20% is 10;
                                        ' with 6 logged, 4 remain. The log match ignores move
                                        ' type.
                                        If game.Data.RuleVar(883) > 0 Then
                                            For pass = 0 To MoveWeights.Counter
                                                maxPts = MoveWeights.Weight(pass)
                                                ' CInt rounds to the nearest integer. Example: a
                                                ' template of 7 at 20% is 1.4, which gives 1; at 5%,
                                                ' 0.35 would give 0, which Math.Max raises to 1.
                                                maxPts = Math.Max(1, CInt(maxPts * (game.Data.RuleVar(883) / 100)))
                                                For logNr = 0 To game.Data.UnitObj(ID).LogCounter
                                                    If game.Data.UnitObj(ID).LogType(logNr) = 2 AndAlso game.Data.UnitObj(ID).LogData1(logNr) = MoveWeights.Id(pass) AndAlso game.Data.UnitObj(ID).LogData2(logNr) = MoveWeights.Data2(pass) Then
                                                        maxPts -= game.Data.UnitObj(ID).LogData3(logNr)
                                                        If 0 > maxPts Then maxPts = 0
                                                    End If
                                                Next logNr
                                                For loop2 = 0 To HQRetList.Counter
                                                    ' Only need entries whose full key matches are
                                                    ' lowered; the cap never raises a need.
                                                    If HQRetList.Id(loop2) = MoveWeights.Id(pass) And HQRetList.Data1(loop2) = MoveWeights.Data1(pass) And HQRetList.Data2(loop2) = MoveWeights.Data2(pass) AndAlso maxPts < HQRetList.Weight(loop2) Then
                                                        HQRetList.Weight(loop2) = maxPts
                                                    End If
                                                Next loop2
                                            Next pass
                                        End If

                                        ' A sub-HQ also asks for what its own subordinates
                                        ' passed up when it was processed one level deeper,
                                        ' scaled by its ReplPercent. Example: 40 passed up at
                                        ' 50% adds 20. The amount goes into the need, the
                                        ' target and RemList2 alike.
                                        If game.Data.UnitObj(ID).IsHQ And game.Data.RuleVar(887) < 1 AndAlso Not IsNothing(HQPassOnList(ID)) Then
                                            For pass = 0 To HQPassOnList(ID).Counter
                                                index1 = HQRetList.FindNr(HQPassOnList(ID).Id(pass), HQPassOnList(ID).Data1(pass), HQPassOnList(ID).Data2(pass), -1, -1, -1)
                                                If index1 = -1 Then
                                                    ' Int truncates before CInt. Example: a pass-on of
                                                    ' 15 at 50% adds 7.
                                                    HQRetList.Add(HQPassOnList(ID).Id(pass), CInt(Int(HQPassOnList(ID).Weight(pass) * (ReplPercent / 100))), HQPassOnList(ID).Data1(pass), HQPassOnList(ID).Data2(pass), 0, 0, 0, False, False)
                                                Else
                                                    HQRetList.Weight(index1) = CInt(HQRetList.Weight(index1) + Int(HQPassOnList(ID).Weight(pass) * (ReplPercent / 100)))
                                                End If
                                                index1 = HQSFRemList.FindNr(HQPassOnList(ID).Id(pass), HQPassOnList(ID).Data1(pass), HQPassOnList(ID).Data2(pass), -1, -1, -1)
                                                If index1 = -1 Then
                                                    HQSFRemList.Add(HQPassOnList(ID).Id(pass), CInt(Int(HQPassOnList(ID).Weight(pass) * (ReplPercent / 100))), HQPassOnList(ID).Data1(pass), HQPassOnList(ID).Data2(pass), 0, 0, 0, False, False)
                                                Else
                                                    HQSFRemList.Weight(index1) = CInt(HQSFRemList.Weight(index1) + Int(HQPassOnList(ID).Weight(pass) * (ReplPercent / 100)))
                                                End If
                                                index1 = RemList2.FindNr(HQPassOnList(ID).Id(pass), HQPassOnList(ID).Data1(pass), HQPassOnList(ID).Data2(pass), -1, -1, -1)
                                                If index1 = -1 Then
                                                    RemList2.Add(HQPassOnList(ID).Id(pass), CInt(Int(HQPassOnList(ID).Weight(pass) * (ReplPercent / 100))), HQPassOnList(ID).Data1(pass), HQPassOnList(ID).Data2(pass), 0, 0, 0, False, False)
                                                Else
                                                    RemList2.Weight(index1) = CInt(RemList2.Weight(index1) + Int(HQPassOnList(ID).Weight(pass) * (ReplPercent / 100)))
                                                End If
                                            Next pass
                                        End If

                                        ' Shortages already booked for this unit are taken off
                                        ' its request, so it is not asked for again from the
                                        ' same stock.
                                        If game.Data.RuleVar(887) < 1 Then
                                            For pass = HQRemList(ID).Counter To 0 Step -1
                                                index1 = HQRetList.FindNr(HQRemList(ID).Id(pass), HQRemList(ID).Data1(pass), HQRemList(ID).Data2(pass), -1, -1, -1)
                                                If index1 > -1 Then
                                                    ' Example: a need of 20 with 8 booked leaves 12;
                                                    ' with 25 booked the entry is removed.
                                                    HQRetList.Weight(index1) -= HQRemList(ID).Weight(pass)

                                                    If 1 > HQRetList.Weight(index1) Then
                                                        HQRetList.RemoveNr(index1)
                                                    End If
                                                End If

                                                index1 = RemList2.FindNr(HQRemList(ID).Id(pass), HQRemList(ID).Data1(pass), HQRemList(ID).Data2(pass), -1, -1, -1)
                                                If index1 > -1 Then
                                                    RemList2.Weight(index1) -= HQRemList(ID).Weight(pass)
                                                    If 1 > RemList2.Weight(index1) Then
                                                        RemList2.RemoveNr(index1)
                                                    End If
                                                End If
                                            Next pass
                                        End If
                                        ' FinalRetuns tracks need that is still unmet. It
                                        ' drops with each transfer or shortage, and whatever
                                        ' is left in the last cycle is passed up to the parent
                                        ' HQ.
                                        FinalRetuns(ID) = New SimpleList
                                        For pass = 0 To RemList2.Counter
                                            ' Copies RemList2 after pass-on and booked shortages
                                            ' are applied, so FinalRetuns starts from the uncapped
                                            ' need net of earlier shortages.
                                            FinalRetuns(ID).Add(RemList2.Id(pass), RemList2.Weight(pass), RemList2.Data1(pass), RemList2.Data2(pass), 0, 0, 0, False, False)
                                        Next pass

                                        ' The need logs are written only once per unit and HQ.
                                        ' Units with an aggregated request of 999 or more are
                                        ' logged in cycle 1, and only those below 999 are
                                        ' logged in cycle 2, which matches the candidate
                                        ' filter above. loopc = 1 keeps later passes from
                                        ' logging again.
                                        If loopc = 1 And minusRound = 0 And (minusTurn = 1 Or minusTurn = 2 And game.HandyFunctionsObj.GetAggregatedReplacementRequest(ID, -1) < 999) Then

                                            For pass = 0 To HQRetList.Counter
                                                ' Type 1 is logged on the unit and type 5 on the HQ,
                                                ' each with the capped need. Type 9 on the unit
                                                ' carries the uncapped need from RemList2.
                                                game.Data.UnitObj(ID).AddLog(1, HQRetList.Id(pass), HQRetList.Data2(pass), HQRetList.Weight(pass))
                                                game.Data.UnitObj(HQID).AddLog(5, HQRetList.Id(pass), HQRetList.Data2(pass), HQRetList.Weight(pass))
                                            Next pass
                                            For pass = 0 To RemList2.Counter
                                                game.Data.UnitObj(ID).AddLog(9, RemList2.Id(pass), RemList2.Data2(pass), RemList2.Weight(pass))
                                            Next pass
                                        End If


                                        ' Only keys the HQ still has surplus of are kept, and
                                        ' only positive weights remain.
                                        For pass = HQRetList.Counter To 0 Step -1
                                            reinforcementtype = HQRetList.Id(pass)
                                            MvtTyp = HQRetList.Data1(pass)
                                            people = HQRetList.Data2(pass)
                                            index1 = RemList.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)
                                            If index1 = -1 Then
                                                ' The HQ has none of this key left to spare, so the
                                                ' need cannot be served from here in this cycle.
                                                HQRetList.RemoveNr(pass)
                                            End If
                                        Next pass
                                        For index1 = HQRetList.Counter To 0 Step -1
                                            If HQRetList.Weight(index1) < 1 Then
                                                HQRetList.RemoveNr(index1)
                                            End If
                                        Next index1


                                        ' The list is walked from its end. With the ascending
                                        ' order the candidate sort relies on, the largest
                                        ' shortfall is tried first.
                                        HQRetList.Sort()

                                        ' Once this pass has produced a transfer or a
                                        ' shortage, later units only refresh their lists and
                                        ' give nothing.
                                        If PreDefEmpty = False Then

                                            For retNr = HQRetList.Counter To 0 Step -1
                                                ' Passes the need's key and the unit's target list
                                                ' to AutoReinforce_HQwillGive, which returns the SF
                                                ' to hand over. A result below 0 gives nothing for
                                                ' this key, and the loop tries the next key.
                                                sfNr = AutoReinforce_HQwillGive(HQID, ID, HQSFRemList, HQRetList.Id(retNr), HQRetList.Data1(retNr), HQRetList.Data2(retNr), minusRound)

                                                If sfNr > -1 Then
                                                    ' transportMode: -2 means the item cannot be sent,
                                                    ' -1 means a direct transfer with no capacity used,
                                                    ' and 0, 1 and 2 use LandCap, NavyCap and AirCap.
                                                    ' RuleVar(340) = -1 always gives a direct transfer.
                                                    ' Otherwise 3 allows all three modes, and 2, 1 and 0
                                                    ' allow air, navy and land only.
                                                    transportMode = -2

                                                    If game.Data.RuleVar(340) = -1 Then transportMode = -1

                                                    If sfNr > -1 AndAlso game.Data.RuleVar(340) > -1 Then
                                                        ' Capacity test: the HQ's capacity must cover the
                                                        ' cached cost to the unit's hex times the SF type's
                                                        ' weight. Example: cost 3 and weight 10 need at
                                                        ' least 30. Air is tried first, then navy, then
                                                        ' land. The first mode that fits swaps its cached
                                                        ' map into TempValue.
                                                        If (game.Data.RuleVar(340) = 2 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(HQID).AirCap >= sfircalc2pt1(game.Data.UnitObj(ID).Map).Value(game.Data.UnitObj(ID).X, game.Data.UnitObj(ID).Y) * game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).Weight Then
                                                            transportMode = 2
                                                            ' TempValue now refers to the chosen cached array.
                                                            ' When no mode fits, transportMode stays -2 and
                                                            ' TempValue keeps the main prediction.
                                                            game.EditObj.TempValue = sfircalc2pt1
                                                        ElseIf (game.Data.RuleVar(340) = 1 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(HQID).NavyCap >= sfircalc2pt2(game.Data.UnitObj(ID).Map).Value(game.Data.UnitObj(ID).X, game.Data.UnitObj(ID).Y) * game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).Weight Then
                                                            transportMode = 1
                                                            game.EditObj.TempValue = sfircalc2pt2
                                                        ElseIf (game.Data.RuleVar(340) = 0 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(HQID).LandCap >= sfircalc3(game.Data.UnitObj(ID).Map).Value(game.Data.UnitObj(ID).X, game.Data.UnitObj(ID).Y) * game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).Weight Then
                                                            transportMode = 0
                                                            game.EditObj.TempValue = sfircalc3
                                                        End If

                                                        ' The active cost map is copied into TempValue2 and
                                                        ' put back after the check. The SF's own prediction
                                                        ' below therefore only decides transportMode and
                                                        ' does not replace the map for the next item.
                                                        game.EditObj.TempValue2 = CType(game.EditObj.TempValue.Clone(), MapMatrix2())


                                                        ' Predicts from the HQ with the SF's own move type,
                                                        ' theater and AP. If the unit's hex is within that
                                                        ' AP, the SF goes by direct transfer instead of the
                                                        ' chosen capacity mode.
                                                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).MoveType, game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).Theater, game.Data.SFObj(sfNr).Ap, game.Data.UnitObj(HQID).X, game.Data.UnitObj(HQID).Y, game.Data.UnitObj(HQID).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)

                                                        ' This test runs even when no capacity mode fitted.
                                                        ' A unit within the SF's own Ap then gets a direct
                                                        ' transfer instead of a shortage.
                                                        If game.EditObj.TempValue(game.Data.UnitObj(ID).Map).Value(game.Data.UnitObj(ID).X, game.Data.UnitObj(ID).Y) <= game.Data.SFObj(sfNr).Ap Then
                                                            transportMode = -1
                                                        End If

                                                        game.EditObj.TempValue = game.EditObj.TempValue2

                                                    End If

                                                    ' Shortage: the HQ holds a fitting SF but cannot
                                                    ' move it. ShortPts is the need, capped at the HQ's
                                                    ' remaining surplus. The full need is taken off
                                                    ' RemList, only ShortPts off FinalRetuns, and
                                                    ' ShortPts is booked in HQRemList so later passes do
                                                    ' not ask for it again.
                                                    If transportMode = -2 Or sfNr = -2 Then
                                                        transportMode = -2
                                                        index3 = RemList.FindNr(HQRetList.Id(retNr), HQRetList.Data1(retNr), HQRetList.Data2(retNr), -1, -1, -1)
                                                        If index3 > -1 Then
                                                            ShortPts = HQRetList.Weight(retNr)
                                                            ' Example: a need of 12 against a surplus of 8 gives
                                                            ' ShortPts 8. RemList falls to -4 and is removed,
                                                            ' and FinalRetuns loses 8.
                                                            If RemList.Weight(index3) < ShortPts Then
                                                                ShortPts = RemList.Weight(index3)
                                                            End If

                                                            RemList.Weight(index3) -= HQRetList.Weight(retNr)

                                                            If 1 > RemList.Weight(index3) Then
                                                                RemList.RemoveNr(index3)
                                                            End If

                                                            ' When FinalRetuns has no entry for the key, nothing
                                                            ' is logged or booked, but PreDefEmpty is still set
                                                            ' below.
                                                            index2 = FinalRetuns(ID).FindNr(HQRetList.Id(retNr), HQRetList.Data1(retNr), HQRetList.Data2(retNr), -1, -1, -1)
                                                            If index2 > -1 Then

                                                                FinalRetuns(ID).Weight(index2) -= ShortPts

                                                                If 1 > FinalRetuns(ID).Weight(index2) Then
                                                                    FinalRetuns(ID).RemoveNr(index2)
                                                                End If

                                                                AddPLog(game.Data.UnitObj(ID).Name & " 's HQ has " & Str(ShortPts) & " power pts of " & game.Data.ReinfName(HQRetList.Id(retNr)) & ", but not the CAP to send! / or target slots full")

                                                                HQRemList(ID).Add(HQRetList.Id(retNr), ShortPts, HQRetList.Data1(retNr), HQRetList.Data2(retNr), 0, 0, 0, False, False)
                                                            End If
                                                            ' A booked shortage counts like a transfer: it ends
                                                            ' giving for this pass and makes the outer loop run
                                                            ' again.
                                                            PreDefEmpty = True
                                                        End If
                                                    End If
                                                    ' A real transfer: FinalRetuns and, for a sub-HQ,
                                                    ' its pass-on list each lose one item's points. The
                                                    ' key uses the SF's type for the current round.
                                                    If transportMode > -2 Then
                                                        If minusRound = 0 Then
                                                            ' Round 1 matches on ReinforcementType2, the key the
                                                            ' HQ stock used in that round.
                                                            index1 = FinalRetuns(ID).FindNr(game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).ReinforcementType, game.Data.SFObj(sfNr).MoveType, game.Data.SFObj(sfNr).People, -1, -1, -1)
                                                        Else
                                                            index1 = FinalRetuns(ID).FindNr(game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).ReinforcementType2, game.Data.SFObj(sfNr).MoveType, game.Data.SFObj(sfNr).People, -1, -1, -1)
                                                        End If
                                                        If index1 > -1 Then
                                                            ' DoTransfer below moves one item, so exactly one
                                                            ' item's capped PowerPts come off the need.
                                                            FinalRetuns(ID).Weight(index1) -= Math.Min(recursionloopc, game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).PowerPts)
                                                            If FinalRetuns(ID).Weight(index1) <= 0 Then
                                                                FinalRetuns(ID).RemoveNr(index1)
                                                            End If
                                                        End If
                                                        ' A served sub-HQ asks its parent for less, since
                                                        ' part of the need it passed up was just met.
                                                        If game.Data.UnitObj(ID).IsHQ AndAlso Not IsNothing(HQPassOnList(ID)) Then
                                                            If minusRound = 0 Then
                                                                index1 = HQPassOnList(ID).FindNr(game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).ReinforcementType, game.Data.SFObj(sfNr).MoveType, game.Data.SFObj(sfNr).People, -1, -1, -1)
                                                            Else
                                                                index1 = HQPassOnList(ID).FindNr(game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).ReinforcementType2, game.Data.SFObj(sfNr).MoveType, game.Data.SFObj(sfNr).People, -1, -1, -1)
                                                            End If
                                                            If index1 > -1 Then
                                                                HQPassOnList(ID).Weight(index1) -= Math.Min(recursionloopc, game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).PowerPts)
                                                                If HQPassOnList(ID).Weight(index1) <= 0 Then
                                                                    HQPassOnList(ID).RemoveNr(index1)
                                                                End If
                                                            End If
                                                        End If

                                                        AddPLog("transfer 1 " & game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).Name & " to => " & game.Data.UnitObj(ID).Name & ", landcap=" & Str(game.Data.UnitObj(HQID).LandCap) & ", railcap=" & Str(game.Data.UnitObj(HQID).AirCap) & ", seacap=" & Str(game.Data.UnitObj(HQID).NavyCap))

                                                        ' Writes the HQ's own current pass-on list after
                                                        ' each transfer.
                                                        If Not IsNothing(HQPassOnList(HQID)) Then
                                                            For loop3 = 0 To HQPassOnList(HQID).Counter
                                                                AddPLog("HQRemListHQ(" & game.Data.UnitObj(HQID).Name & ") " & game.Data.ReinfName(HQPassOnList(HQID).Id(loop3)) & " (mvtyp=" & HQPassOnList(HQID).Data1(loop3).ToString & ",ppl=" & HQPassOnList(HQID).Data2(loop3).ToString & ") = " & HQPassOnList(HQID).Weight(loop3).ToString)
                                                            Next loop3
                                                        End If
                                                        ' The type is read before DoTransfer, and all logs
                                                        ' after the transfer use this saved value.
                                                        sft = game.Data.SFObj(sfNr).Type
                                                        ' Exactly one item is moved per transfer. A direct
                                                        ' transfer passes mode 0 with the flag set;
                                                        ' otherwise the chosen capacity mode is passed.
                                                        If transportMode = -1 Then
                                                            DoTransfer(HQID, ID, 0, sfNr, 1, True, False, -1, True, False)
                                                        Else
                                                            DoTransfer(HQID, ID, transportMode, sfNr, 1, False, False, -1, True, False)
                                                        End If

                                                        ' Logs type 6 on the HQ, then type 2 on the unit if
                                                        ' nothing was lost (TransferLostQty < 1), or type 7
                                                        ' on the HQ if something was. Round 1 logs
                                                        ' ReinforcementType2 unless Product = 6. RemList
                                                        ' then loses one item's points.
                                                        index1 = RemList.FindNr(HQRetList.Id(retNr), HQRetList.Data1(retNr), HQRetList.Data2(retNr), -1, -1, -1)
                                                        If index1 > -1 Then
                                                            If minusRound = 0 Then
                                                                game.Data.UnitObj(HQID).AddLog(6, game.Data.SFTypeObj(sft).ReinforcementType, HQRetList.Data2(retNr), Math.Min(recursionloopc, game.Data.SFTypeObj(sft).PowerPts))

                                                                ' TransferLostQty is read after DoTransfer. A value
                                                                ' below 1 means the item counts as received by the
                                                                ' unit.
                                                                If game.EditObj.TransferLostQty < 1 Then
                                                                    game.Data.UnitObj(ID).AddLog(2, game.Data.SFTypeObj(sft).ReinforcementType, HQRetList.Data2(retNr), Math.Min(recursionloopc, game.Data.SFTypeObj(sft).PowerPts))
                                                                Else
                                                                    game.Data.UnitObj(HQID).AddLog(7, game.Data.SFTypeObj(sft).ReinforcementType, HQRetList.Data2(retNr), Math.Min(recursionloopc, game.Data.SFTypeObj(sft).PowerPts))
                                                                End If

                                                            ElseIf game.Data.Product = 6 Then
                                                                game.Data.UnitObj(HQID).AddLog(6, game.Data.SFTypeObj(sft).ReinforcementType, HQRetList.Data2(retNr), Math.Min(recursionloopc, game.Data.SFTypeObj(sft).PowerPts))

                                                                If game.EditObj.TransferLostQty < 1 Then
                                                                    game.Data.UnitObj(ID).AddLog(2, game.Data.SFTypeObj(sft).ReinforcementType, HQRetList.Data2(retNr), Math.Min(recursionloopc, game.Data.SFTypeObj(sft).PowerPts))
                                                                Else
                                                                    game.Data.UnitObj(HQID).AddLog(7, game.Data.SFTypeObj(sft).ReinforcementType, HQRetList.Data2(retNr), Math.Min(recursionloopc, game.Data.SFTypeObj(sft).PowerPts))
                                                                End If
                                                            Else
                                                                ' Round 1 outside Product 6 logs the SF's second
                                                                ' type, matching the stock key of that round.
                                                                game.Data.UnitObj(HQID).AddLog(6, game.Data.SFTypeObj(sft).ReinforcementType2, HQRetList.Data2(retNr), Math.Min(recursionloopc, game.Data.SFTypeObj(sft).PowerPts))

                                                                If game.EditObj.TransferLostQty < 1 Then
                                                                    game.Data.UnitObj(ID).AddLog(2, game.Data.SFTypeObj(sft).ReinforcementType2, HQRetList.Data2(retNr), Math.Min(recursionloopc, game.Data.SFTypeObj(sft).PowerPts))
                                                                Else
                                                                    game.Data.UnitObj(HQID).AddLog(7, game.Data.SFTypeObj(sft).ReinforcementType2, HQRetList.Data2(retNr), Math.Min(recursionloopc, game.Data.SFTypeObj(sft).PowerPts))
                                                                End If
                                                            End If
                                                            ' The HQ's surplus for this key falls by one item.
                                                            ' Below 1 point the key is gone, and no further need
                                                            ' for it can be served this cycle.
                                                            RemList.Weight(index1) -= Math.Min(recursionloopc, game.Data.SFTypeObj(sft).PowerPts)
                                                            If RemList.Weight(index1) < 1 Then
                                                                RemList.RemoveNr(index1)
                                                            End If
                                                        End If

                                                        ' Recomputes the receiver's strength so the next
                                                        ' pass re-sorts it correctly.
                                                        PreDefEmpty = True
                                                        BreakPercent = game.HandyFunctionsObj.GetBreakPercent(ID)
                                                        people = game.HandyFunctionsObj.GetPowerPtsAbsolute(ID, False, True)

                                                        MaxCap = CInt(game.Data.RuleVar(307))
                                                        startPower = game.HandyFunctionsObj.GetStartPower(ID)
                                                        index2 = CInt(startPower * (BreakPercent / 100))
                                                        If startPower = 0 Then
                                                            BreakPercent = 100
                                                        Else
                                                            BreakPercent = Math.Min(100, CInt(people / startPower * 100))
                                                        End If

                                                        ' Stores the new strength in the receiver's entry,
                                                        ' so the next pass sorts it by its improved percent.
                                                        HQSixtyPercentList.Weight(loop1) = BreakPercent

                                                        ' Adds Ceiling(weight / RuleVar(33)) traffic points
                                                        ' to both sides of each hex edge on the path from
                                                        ' the unit back to the HQ. A jam is flagged when
                                                        ' Floor(points / trafficPoints) rises. Example: with
                                                        ' trafficPoints 10, going from 18 to 23 crosses 20.
                                                        If NavDevSMSup Then

                                                            hexPos.x = game.Data.UnitObj(ID).X
                                                            hexPos.y = game.Data.UnitObj(ID).Y
                                                            trafficJam = False
                                                            RoadType = 0
                                                            ' Stops at the first hex with no on-map predecessor,
                                                            ' so each edge between the unit and the start of the
                                                            ' prediction is charged once per transfer.
                                                            Do While game.EditObj.TempCameFrom(0).Value(hexPos.x, hexPos.y).onmap
                                                                RoadType += 1
                                                                prevPos = game.EditObj.TempCameFrom(0).Value(hexPos.x, hexPos.y)

                                                                ' HexFacing is reduced by 1 to index the six edge
                                                                ' slots 0..5. The opposite edge is 3 further on,
                                                                ' wrapping at 6; facing 4 pairs with 1.
                                                                facing = game.HandyFunctionsObj.HexFacing(hexPos.x, hexPos.y, 0, prevPos.x, prevPos.y, 0) - 1
                                                                oppFacing = facing + 3
                                                                If oppFacing > 5 Then
                                                                    oppFacing -= 6
                                                                End If
                                                                ' The old values are kept so the jam test can
                                                                ' compare before and after for each side separately.
                                                                traffic0 = game.Data.MapObj(0).HexObj(hexPos.x, hexPos.y).LISpoints(facing)
                                                                traffic1 = game.Data.MapObj(0).HexObj(prevPos.x, prevPos.y).LISpoints(oppFacing)
                                                                ' Both edge sides get the same amount. Example: an
                                                                ' SF weight of 25 with RuleVar(33) = 10 adds
                                                                ' Ceiling(2.5) = 3 to each side.
                                                                game.Data.MapObj(0).HexObj(hexPos.x, hexPos.y).LISpoints(facing) += CInt(Math.Ceiling(game.Data.SFTypeObj(sft).Weight * 1 / game.Data.RuleVar(33)))
                                                                game.Data.MapObj(0).HexObj(prevPos.x, prevPos.y).LISpoints(oppFacing) += CInt(Math.Ceiling(game.Data.SFTypeObj(sft).Weight * 1 / game.Data.RuleVar(33)))
                                                                RoadType = game.Data.MapObj(0).HexObj(hexPos.x, hexPos.y).RoadType(facing)

                                                                ' Edges with no road, or with a road type whose
                                                                ' trafficPoints is 0 or less, never flag a jam but
                                                                ' still collect traffic points.
                                                                If RoadType > -1 AndAlso game.Data.RoadTypeObj(RoadType).trafficPoints > 0 Then
                                                                    trafficBefore = CInt(Math.Floor(traffic0 * 1 / game.Data.RoadTypeObj(RoadType).trafficPoints))
                                                                    trafficAfter = CInt(Math.Floor(game.Data.MapObj(0).HexObj(hexPos.x, hexPos.y).LISpoints(facing) * 1 / game.Data.RoadTypeObj(RoadType).trafficPoints))
                                                                    If trafficAfter > trafficBefore Then
                                                                        trafficJam = True
                                                                    End If
                                                                End If

                                                                ' The opposite side is checked with its own road
                                                                ' type and its own previous value.
                                                                RoadType = game.Data.MapObj(0).HexObj(prevPos.x, prevPos.y).RoadType(oppFacing)
                                                                If RoadType > -1 AndAlso game.Data.RoadTypeObj(RoadType).trafficPoints > 0 Then
                                                                    trafficBefore = CInt(Math.Floor(traffic1 * 1 / game.Data.RoadTypeObj(RoadType).trafficPoints))
                                                                    trafficAfter = CInt(Math.Floor(game.Data.MapObj(0).HexObj(prevPos.x, prevPos.y).LISpoints(oppFacing) * 1 / game.Data.RoadTypeObj(RoadType).trafficPoints))
                                                                    If trafficAfter > trafficBefore Then
                                                                        trafficJam = True
                                                                    End If
                                                                End If

                                                                hexPos = game.EditObj.TempCameFrom(0).Value(hexPos.x, hexPos.y)

                                                                ' The walk also ends early when the road type read
                                                                ' last, on the far side, is above 999.
                                                                If RoadType > 999 Then
                                                                    Exit Do
                                                                End If
                                                            Loop

                                                            If trafficJam Then
                                                                ' After a jam the prediction from the HQ is
                                                                ' recomputed, so later path walks read the changed
                                                                ' traffic.
                                                                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(339)), game.Data.UnitObj(HQID).X, game.Data.UnitObj(HQID).Y, game.Data.UnitObj(HQID).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, NavDevSMSup, False, 0, 1, 0, 0, False, 0)
                                                            End If

                                                        End If
                                                        ' One SF per unit per pass; the next item waits for
                                                        ' the re-sorted pass.
                                                        Exit For
                                                    End If

                                                End If

                                            Next retNr

                                        End If

                                        If PreDefEmpty And firstDone = 1 Then
                                            Exit For
                                        End If

                                    Next loop1
                                    firstDone = 1

                                    ' Runs on the settling pass of the last cycle only. Need
                                    ' left unmet by direct subordinates is scaled by the HQ's
                                    ' own replacement percent and summed into a fresh
                                    ' HQPassOnList(HQID). Example: 30 unmet at 50% passes up
                                    ' 15.
                                    If PreDefEmpty = False And minusRound = 1 And minusTurn = 2 Then

                                        '********finalretunits fill

                                        HQPassOnList(HQID) = New SimpleList

                                        ' Only direct subordinates pass need up, even when
                                        ' candidates came from the wider chain.
                                        For loop1 = 0 To HQSixtyPercentList.Counter
                                            ID = HQSixtyPercentList.Id(loop1)

                                            If game.Data.UnitObj(ID).HQ = HQID Then

                                                ' Runs backwards so that RemoveNr on an entry does
                                                ' not shift entries still to be read.
                                                For HQCounter2 = FinalRetuns(ID).Counter To 0 Step -1

                                                    'put level 1 hq power pts to level 2 HQ
                                                    If game.Data.RuleVar(887) = 1 Then
                                                        ' The HQ's own request scales every subordinate's
                                                        ' unmet need that it passes upward.
                                                        RoundsOut = Math.Min(100, game.HandyFunctionsObj.GetAggregatedReplacementRequest(HQID, -1))
                                                    Else
                                                        RoundsOut = Math.Min(100, game.Data.UnitObj(HQID).SOReplacementPercent)
                                                    End If

                                                    FinalRetuns(ID).Weight(HQCounter2) = CInt(Int(FinalRetuns(ID).Weight(HQCounter2) * (RoundsOut / 100)))
                                                    If FinalRetuns(ID).Weight(HQCounter2) > 0 And FinalRetuns(ID).Id(HQCounter2) > -1 Then

                                                        AddPLog(game.Data.UnitObj(ID).Name & " could not get " & Str(FinalRetuns(ID).Weight(HQCounter2)) & " power pts of " & game.Data.ReinfName(FinalRetuns(ID).Id(HQCounter2)) & " (" & Str(FinalRetuns(ID).Data1(HQCounter2)) & "," & Str(FinalRetuns(ID).Data2(HQCounter2)) & ") passed on to " & game.Data.UnitObj(HQID).Name)

                                                        index1 = HQPassOnList(HQID).FindNr(FinalRetuns(ID).Id(HQCounter2), FinalRetuns(ID).Data1(HQCounter2), FinalRetuns(ID).Data2(HQCounter2), -1, -1, -1)
                                                        If index1 = -1 Then
                                                            HQPassOnList(HQID).Add(FinalRetuns(ID).Id(HQCounter2), FinalRetuns(ID).Weight(HQCounter2), FinalRetuns(ID).Data1(HQCounter2), FinalRetuns(ID).Data2(HQCounter2), 0, 0, 0, False, False)
                                                        Else
                                                            HQPassOnList(HQID).Weight(index1) += FinalRetuns(ID).Weight(HQCounter2)
                                                        End If
                                                        If Not IsNothing(HQPassOnList(HQID)) Then
                                                            For loop3 = 0 To HQPassOnList(HQID).Counter
                                                                AddPLog("HQRemListHQ(" & game.Data.UnitObj(HQID).Name & ") " & game.Data.ReinfName(HQPassOnList(HQID).Id(loop3)) & " (mvtyp=" & HQPassOnList(HQID).Data1(loop3).ToString & ",ppl=" & HQPassOnList(HQID).Data2(loop3).ToString & ") = " & HQPassOnList(HQID).Weight(loop3).ToString)
                                                            Next loop3
                                                        End If
                                                    Else
                                                        ' Entries that scale to 0 are dropped rather than
                                                        ' passed up.
                                                        FinalRetuns(ID).RemoveNr(HQCounter2)
                                                    End If

                                                Next HQCounter2

                                            End If

                                        Next loop1

                                        '*********finalretunits fill

                                        '*********final hqremlist fill
                                        FinalHQRemList(HQID) = New SimpleList
                                        If Not IsNothing(HQPassOnList(HQID)) Then
                                            For pass = 0 To HQPassOnList(HQID).Counter
                                                ' Copied before the netting below. FinalHQRemList
                                                ' keeps the full pass-on, which the return phase
                                                ' withholds, while HQPassOnList then loses what the
                                                ' HQ's own stock covers.
                                                FinalHQRemList(HQID).Add(HQPassOnList(HQID).Id(pass), HQPassOnList(HQID).Weight(pass), HQPassOnList(HQID).Data1(pass), HQPassOnList(HQID).Data2(pass), HQPassOnList(HQID).Data3(pass), 0, 0, False, False)
                                            Next pass
                                        End If

                                        ' The HQ's own remaining surplus is netted against the
                                        ' pass-on, so the parent is only asked for what the HQ
                                        ' cannot cover from stock.
                                        For loop3 = 0 To RemList.Counter
                                            If RemList.Id(loop3) > -1 Then

                                                index1 = HQPassOnList(HQID).FindNr(RemList.Id(loop3), RemList.Data1(loop3), RemList.Data2(loop3), -1, -1, -1)
                                                If index1 = -1 Then
                                                    Continue For
                                                End If
                                                ' Example: a pass-on of 40 with 15 left in stock
                                                ' asks the parent for 25; with 50 in stock the key
                                                ' is removed.
                                                HQPassOnList(HQID).Weight(index1) -= RemList.Weight(loop3)
                                                If HQPassOnList(HQID).Weight(index1) < 1 Then
                                                    HQPassOnList(HQID).RemoveNr(index1)
                                                End If
                                            End If
                                        Next loop3
                                    End If
                                Loop

                                ' Return phase, last cycle only. Surplus beyond each unit's
                                ' target goes back to the HQ, one SF per unit per pass, until
                                ' a pass returns nothing.
                                If minusRound = 1 And minusTurn = 2 Then
                                    AddPLog("RETURN CHECKING FOR " & game.Data.UnitObj(HQID).Name)
                                    PreDefEmpty = True
                                    loopc = 0
                                    ' Candidates keep the order left by the give loop's last sort;
                                    ' the return loop does not sort them again.
                                    Do While PreDefEmpty = True
                                        PreDefEmpty = False
                                        loopc += 1

                                        For loop1 = 0 To HQSixtyPercentList.Counter
                                            ID = HQSixtyPercentList.Id(loop1)
                                            RoundsOut = game.Data.UnitObj(ID).SOReplacementPercent
                                            If loopc = 1 Then
                                                ' ReturnedList starts empty once per HQ's return
                                                ' phase and adds up everything this unit has sent
                                                ' back.
                                                ReturnedList(ID) = New SimpleList
                                            End If

                                            ' The template is resolved as in the give phase.
                                            histID = game.Data.UnitObj(ID).Historical
                                            If histID > -1 Then
                                                If game.Data.HistoricalUnitObj(histID).ModelMaster > -1 Then
                                                    'SPLITTED
                                                    ltype = game.Data.UnitObj(ID).HistoricalSubPart
                                                    If ltype > -1 Then
                                                        unit = game.Data.HistoricalUnitObj(game.Data.HistoricalUnitObj(histID).ModelMaster).SubParts(ltype)
                                                    Else
                                                        unit = -1
                                                    End If
                                                Else
                                                    'UNSPLITTED
                                                    ltype = game.Data.UnitObj(ID).HistoricalSubPart
                                                    If ltype > -1 Then
                                                        unit = game.Data.HistoricalUnitObj(histID).SubParts(ltype)
                                                    Else
                                                        unit = game.Data.HistoricalUnitObj(histID).SubParts(0)
                                                    End If
                                                End If
                                            Else
                                                unit = -1
                                            End If

                                            HQSFRemList = New SimpleList
                                            HQRetList = New SimpleList
                                            MoveWeights = New SimpleList

                                            If unit > -1 Then
                                                unit = game.HandyFunctionsObj.GetPreDef(unit)
                                                For pass = 0 To game.Data.UnitObj(unit).SFCount
                                                    SFID = game.Data.UnitObj(unit).SFList(pass)
                                                    SFType = game.Data.SFObj(SFID).Type
                                                    reinforcementtype = game.Data.SFTypeObj(SFType).ReinforcementType
                                                    MvtTyp = game.Data.SFObj(SFID).MoveType
                                                    people = game.Data.SFObj(SFID).People
                                                    index1 = HQSFRemList.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)
                                                    ' MoveWeights is built from fullQty, which a 0%
                                                    ' request never sets to 0, so the return cap keeps
                                                    ' its full size even when the unit asks for nothing.
                                                    index2 = MoveWeights.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)
                                                    ' sollQty forms the target kept by the unit and
                                                    ' fullQty forms MoveWeights for the cap. A staff SF
                                                    ' in an HQ with staff at or below 100% is scaled up
                                                    ' and gets +1. Example: qty 4 at 80% gives 6. A 0%
                                                    ' request sets the target to 0, so all holdings
                                                    ' become surplus.
                                                    sollQty = game.Data.SFObj(SFID).Qty
                                                    fullQty = game.Data.SFObj(SFID).Qty
                                                    If game.Data.UnitObj(ID).IsHQ Then
                                                        If game.Data.SFTypeObj(SFType).StaffPts > 0 Then
                                                            ' No staff needed counts as 100%, which also avoids
                                                            ' dividing by zero.
                                                            If game.HandyFunctionsObj.GetStaffNeeded(ID) <= 0 Then
                                                                staffPercent = 100
                                                            Else
                                                                staffPercent = CInt(100 * (game.HandyFunctionsObj.GetStaffPoints(unit) / game.HandyFunctionsObj.GetStaffNeeded(ID)))
                                                            End If
                                                            If staffPercent <= 100 Then
                                                                sollQty = CInt(sollQty * (100 / staffPercent)) + 1
                                                                fullQty = CInt(fullQty * (100 / staffPercent)) + 1
                                                                If game.Data.RuleVar(887) = 1 Then
                                                                    RoundsOut = Math.Min(100, game.HandyFunctionsObj.GetAggregatedReplacementRequest(ID, -1))
                                                                Else
                                                                    RoundsOut = Math.Min(100, game.Data.UnitObj(ID).SOReplacementPercent)
                                                                End If
                                                                If RoundsOut = 0 Then sollQty = 0
                                                            Else
                                                                If game.Data.RuleVar(887) = 1 Then
                                                                    RoundsOut = Math.Min(100, game.HandyFunctionsObj.GetAggregatedReplacementRequest(ID, -1))
                                                                Else
                                                                    RoundsOut = Math.Min(100, game.Data.UnitObj(ID).SOReplacementPercent)
                                                                End If
                                                                If RoundsOut = 0 Then sollQty = 0
                                                            End If
                                                        Else
                                                            If game.Data.RuleVar(887) = 1 Then
                                                                RoundsOut = Math.Min(100, game.HandyFunctionsObj.GetAggregatedReplacementRequest(ID, -1))
                                                            Else
                                                                RoundsOut = Math.Min(100, game.Data.UnitObj(ID).SOReplacementPercent)
                                                            End If
                                                            If RoundsOut = 0 Then sollQty = 0
                                                        End If
                                                    ElseIf Not game.Data.UnitObj(ID).IsHQ Or game.Data.SFTypeObj(SFType).StaffPts <= 0 Then
                                                        If game.Data.RuleVar(887) = 1 Then
                                                            RoundsOut = Math.Min(100, game.HandyFunctionsObj.GetAggregatedReplacementRequest(ID, -1))
                                                        Else
                                                            RoundsOut = Math.Min(100, game.Data.UnitObj(ID).SOReplacementPercent)
                                                        End If
                                                        If RoundsOut = 0 Then sollQty = 0
                                                    End If
                                                    If sollQty > 0 Then
                                                        ' Staff SFs get one item's points added to the qty
                                                        ' before multiplying. Example: qty 6 with PowerPts 3
                                                        ' gives (6 + 3) * 3 = 27.
                                                        If game.Data.SFTypeObj(SFType).StaffPts > 0 Then sollQty += Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts)
                                                        If index1 > -1 Then
                                                            HQSFRemList.Weight(index1) += sollQty * Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts)
                                                            HQSFRemList.Data3(index1) += 1
                                                        Else
                                                            HQSFRemList.Add(reinforcementtype, sollQty * Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts), MvtTyp, people, 1, 0, 0, False, False)
                                                        End If
                                                    End If
                                                    If fullQty > 0 Then
                                                        If game.Data.SFTypeObj(SFType).StaffPts > 0 Then fullQty += Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts)
                                                        If index2 > -1 Then
                                                            MoveWeights.Weight(index2) += fullQty * Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts)
                                                            MoveWeights.Data3(index2) += 1
                                                        Else
                                                            MoveWeights.Add(reinforcementtype, fullQty * Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts), MvtTyp, people, 1, 0, 0, False, False)
                                                        End If
                                                    End If
                                                Next pass
                                            End If

                                            For pass = 0 To game.Data.UnitObj(ID).SFCount
                                                SFID = game.Data.UnitObj(ID).SFList(pass)
                                                SFType = game.Data.SFObj(SFID).Type
                                                reinforcementtype = game.Data.SFTypeObj(SFType).ReinforcementType
                                                MvtTyp = game.Data.SFObj(SFID).MoveType
                                                people = game.Data.SFObj(SFID).People
                                                ' Unlike the give phase, holdings are gathered for
                                                ' every key, template or not, so keys outside the
                                                ' template can be returned in full.
                                                index1 = HQRetList.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)
                                                ' Theater 1 SFs are never returned. Types marked
                                                ' DontReturnFromHQ stay in an HQ whose request is
                                                ' above 0. Unlike the give phase, keys outside the
                                                ' template count too.
                                                If Not (game.Data.SFTypeObj(SFType).DontReturnFromHQ And game.Data.UnitObj(ID).IsHQ And game.Data.UnitObj(ID).SOReplacementPercent > 0) AndAlso game.Data.SFTypeObj(SFType).Theater <> 1 Then
                                                    If index1 > -1 Then
                                                        HQRetList.Weight(index1) += game.Data.SFObj(SFID).Qty * Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts)
                                                    Else
                                                        HQRetList.Add(reinforcementtype, game.Data.SFObj(SFID).Qty * Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts), MvtTyp, people, 1, 0, 0, False, False)
                                                    End If
                                                End If
                                            Next pass

                                            'count surplus of the first reinforcement type as the second one
                                            For pass = 0 To game.Data.UnitObj(ID).SFCount
                                                SFID = game.Data.UnitObj(ID).SFList(pass)
                                                SFType = game.Data.SFObj(SFID).Type
                                                reinforcementtype = game.Data.SFTypeObj(SFType).ReinforcementType
                                                MvtTyp = game.Data.SFObj(SFID).MoveType
                                                people = game.Data.SFObj(SFID).People
                                                ' Conversion to the second type is also limited to
                                                ' that type's remaining target. When the ratio
                                                ' conversion overshoots, fromPts is recomputed and
                                                ' rounded up, so type1 is charged at least what the
                                                ' converted points are worth. Example: ratios 2 and
                                                ' 3 with 7 needed cost 11.
                                                If game.Data.SFTypeObj(SFType).ReinforcementType2 > -1 Then
                                                    sollIndex = HQSFRemList.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)
                                                    If sollIndex > -1 Then
                                                        sollPts = HQSFRemList.Weight(sollIndex)
                                                    Else
                                                        sollPts = 0
                                                    End If
                                                    index1 = HQRetList.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)
                                                    If index1 > -1 Then
                                                        hasPts = HQRetList.Weight(index1)
                                                        If hasPts > sollPts Then
                                                            ' Starts as the SF's own points, capped by the first
                                                            ' type's surplus.
                                                            transferPts = game.Data.SFObj(SFID).Qty * Math.Min(recursionloopc, game.Data.SFTypeObj(SFType).PowerPts)
                                                            transferPts = Math.Min(transferPts, hasPts - sollPts)
                                                            fromIndex = index1
                                                            reinforcementtype = game.Data.SFTypeObj(SFType).ReinforcementType2
                                                            index1 = HQRetList.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)
                                                            ' Conversion happens only when the second type is
                                                            ' part of the template; without a target for it
                                                            ' nothing is converted.
                                                            sollIndex = HQSFRemList.FindNr(reinforcementtype, MvtTyp, people, -1, -1, -1)
                                                            If sollIndex > -1 Then
                                                                sollPts = HQSFRemList.Weight(sollIndex)
                                                                If index1 > -1 Then
                                                                    hasPts = HQRetList.Weight(index1)
                                                                    ' Limited to the second type's shortfall. When the
                                                                    ' unit already holds that target, this is 0 or less
                                                                    ' and nothing moves.
                                                                    transferPts = Math.Min(transferPts, sollPts - hasPts)
                                                                    fromPts = transferPts
                                                                    If (game.Data.SFTypeObj(SFType).ReinforcementType > -1 And game.Data.SFTypeObj(SFType).ReinforcementType2 > -1) AndAlso (game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType) > 0 And game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType2) > 0) AndAlso game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType) <> game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType2) Then
                                                                        ' Example: with ReinfRatio 3 for the first type and
                                                                        ' 2 for the second and 7 needed, 7 becomes 10, which
                                                                        ' is over the need. It is cut to 7, and type1 pays
                                                                        ' Int(4.67) + 1 = 5. With ratios 2 and 3 instead, 7
                                                                        ' becomes 4 and type1 pays 7.
                                                                        transferPts = CInt(Int(transferPts * (game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType) / game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType2))))
                                                                        If transferPts > sollPts - hasPts Then
                                                                            transferPts = Math.Min(transferPts, sollPts - hasPts)
                                                                            fromPts = CInt(Int(transferPts * (game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType2) / game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType))))
                                                                            If fromPts < transferPts * (game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType2) / game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType)) Then fromPts += 1
                                                                        End If
                                                                    End If
                                                                    If transferPts > 0 Then
                                                                        HQRetList.Weight(index1) += transferPts
                                                                        HQRetList.Data3(index1) += 1
                                                                        HQRetList.Weight(fromIndex) -= fromPts
                                                                        If HQRetList.Weight(fromIndex) <= 0 Then HQRetList.RemoveNr(fromIndex)
                                                                    End If
                                                                Else
                                                                    ' The second type is not held yet, so its whole
                                                                    ' target is the room for conversion.
                                                                    hasPts = 0
                                                                    transferPts = Math.Min(transferPts, sollPts - hasPts)
                                                                    fromPts = transferPts
                                                                    If (game.Data.SFTypeObj(SFType).ReinforcementType > -1 And game.Data.SFTypeObj(SFType).ReinforcementType2 > -1) AndAlso (game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType) > 0 And game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType2) > 0) AndAlso game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType) <> game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType2) Then
                                                                        transferPts = CInt(Int(transferPts * (game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType) / game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType2))))
                                                                        If transferPts > sollPts - hasPts Then
                                                                            transferPts = Math.Min(transferPts, sollPts - hasPts)
                                                                            fromPts = CInt(Int(transferPts * (game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType2) / game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType))))
                                                                            If fromPts < transferPts * (game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType2) / game.Data.ReinfRatio(game.Data.SFTypeObj(SFType).ReinforcementType)) Then fromPts += 1
                                                                        End If
                                                                    End If
                                                                    If transferPts > 0 Then
                                                                        HQRetList.Add(reinforcementtype, transferPts, MvtTyp, people, 1, 0, 0, False, False)
                                                                        index1 = HQRetList.Counter
                                                                        HQRetList.Weight(fromIndex) -= fromPts
                                                                        If HQRetList.Weight(fromIndex) <= 0 Then HQRetList.RemoveNr(fromIndex)
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next pass

                                            'keep only what exceeds the soll
                                            For pass = 0 To HQSFRemList.Counter
                                                index1 = HQRetList.FindNr(HQSFRemList.Id(pass), HQSFRemList.Data1(pass), HQSFRemList.Data2(pass), -1, -1, -1)
                                                If index1 > -1 Then
                                                    ' Only keys found in the template are reduced, so
                                                    ' holdings outside it remain wholly surplus.
                                                    HQRetList.Weight(index1) -= HQSFRemList.Weight(pass)
                                                    If 1 > HQRetList.Weight(index1) Then HQRetList.RemoveNr(index1)
                                                End If
                                            Next pass

                                            ' Data5 is cleared here to mark which keys match the
                                            ' template in the cap step. RemList2 is the uncapped
                                            ' surplus, logged as type 10.
                                            RemList2 = New SimpleList
                                            For pass = 0 To HQRetList.Counter
                                                HQRetList.Data5(pass) = 0
                                                RemList2.Add(HQRetList.Id(pass), HQRetList.Weight(pass), HQRetList.Data1(pass), HQRetList.Data2(pass), 0, 0, 0, False, False)
                                            Next pass

                                            ' Template keys are capped at RuleVar(883)% of the
                                            ' full template (at least 1). Keys outside the
                                            ' template shrink to that percent of themselves.
                                            ' Example: 50 at 20% is 10. Points already returned
                                            ' in this phase are then subtracted.
                                            If game.Data.RuleVar(883) > 0 Then
                                                For pass = 0 To MoveWeights.Counter
                                                    maxPts = MoveWeights.Weight(pass)
                                                    maxPts = Math.Max(1, CInt(maxPts * (game.Data.RuleVar(883) / 100)))
                                                    For loop2 = 0 To HQRetList.Counter
                                                        If HQRetList.Id(loop2) = MoveWeights.Id(pass) And HQRetList.Data1(loop2) = MoveWeights.Data1(pass) And HQRetList.Data2(loop2) = MoveWeights.Data2(pass) Then
                                                            HQRetList.Data5(loop2) = 1
                                                            If maxPts < HQRetList.Weight(loop2) Then HQRetList.Weight(loop2) = maxPts
                                                        End If
                                                    Next loop2
                                                Next pass
                                                For loop2 = 0 To HQRetList.Counter
                                                    If HQRetList.Data5(loop2) = 0 AndAlso HQRetList.Weight(loop2) > 1 Then
                                                        HQRetList.Weight(loop2) = Math.Max(1, CInt(HQRetList.Weight(loop2) * (game.Data.RuleVar(883) / 100)))
                                                    End If
                                                Next loop2
                                                ' These subtractions, like the caps above, run only
                                                ' when RuleVar(883) > 0. Otherwise each pass just
                                                ' recomputes the surplus from the unit's remaining
                                                ' SFs, and returns go on until holdings reach the
                                                ' target.
                                                For pass = 0 To ReturnedList(ID).Counter
                                                    For loop2 = HQRetList.Counter To 0 Step -1
                                                        If HQRetList.Id(loop2) = ReturnedList(ID).Id(pass) And HQRetList.Data1(loop2) = ReturnedList(ID).Data1(pass) And HQRetList.Data2(loop2) = ReturnedList(ID).Data2(pass) Then
                                                            HQRetList.Weight(loop2) -= ReturnedList(ID).Weight(pass)
                                                            If HQRetList.Weight(loop2) < 1 Then HQRetList.RemoveNr(loop2)
                                                        End If
                                                    Next loop2
                                                Next pass
                                            End If

                                            ' An HQ keeps the shortages booked for its
                                            ' subordinates instead of returning them.
                                            If game.Data.UnitObj(ID).IsHQ Then
                                                For subunit = 0 To game.Data.UnitCounter
                                                    ' Only direct subordinates count, and a subordinate
                                                    ' that was never served has no HQRemList.
                                                    If game.Data.UnitObj(subunit).HQ = ID AndAlso Not IsNothing(HQRemList(subunit)) Then
                                                        For pass = 0 To HQRemList(subunit).Counter
                                                            index1 = HQRetList.FindNr(HQRemList(subunit).Id(pass), HQRemList(subunit).Data1(pass), HQRemList(subunit).Data2(pass), -1, -1, -1)
                                                            If index1 > -1 Then
                                                                HQRetList.Weight(index1) -= HQRemList(subunit).Weight(pass)
                                                                If 1 > HQRetList.Weight(index1) Then HQRetList.RemoveNr(index1)
                                                            End If
                                                            index1 = RemList2.FindNr(HQRemList(subunit).Id(pass), HQRemList(subunit).Data1(pass), HQRemList(subunit).Data2(pass), -1, -1, -1)
                                                            If index1 > -1 Then
                                                                RemList2.Weight(index1) -= HQRemList(subunit).Weight(pass)
                                                                If 1 > RemList2.Weight(index1) Then RemList2.RemoveNr(index1)
                                                            End If
                                                        Next pass
                                                    End If
                                                Next subunit
                                            End If

                                            ' An HQ also keeps what it passed up to its own
                                            ' parent.
                                            If game.Data.UnitObj(ID).IsHQ AndAlso Not IsNothing(FinalHQRemList(ID)) Then
                                                For pass = 0 To FinalHQRemList(ID).Counter
                                                    index1 = HQRetList.FindNr(FinalHQRemList(ID).Id(pass), FinalHQRemList(ID).Data1(pass), FinalHQRemList(ID).Data2(pass), -1, -1, -1)
                                                    If index1 > -1 Then
                                                        HQRetList.Weight(index1) -= FinalHQRemList(ID).Weight(pass)
                                                        If 1 > HQRetList.Weight(index1) Then HQRetList.RemoveNr(index1)
                                                    End If
                                                    index1 = RemList2.FindNr(FinalHQRemList(ID).Id(pass), FinalHQRemList(ID).Data1(pass), FinalHQRemList(ID).Data2(pass), -1, -1, -1)
                                                    If index1 > -1 Then
                                                        RemList2.Weight(index1) -= FinalHQRemList(ID).Weight(pass)
                                                        If 1 > RemList2.Weight(index1) Then RemList2.RemoveNr(index1)
                                                    End If
                                                Next pass
                                            End If

                                            ' Type 10 is logged once per unit per return phase, on
                                            ' its first pass.
                                            If loopc = 1 Then
                                                For index1 = RemList2.Counter To 0 Step -1
                                                    game.Data.UnitObj(ID).AddLog(10, RemList2.Id(index1), RemList2.Data2(index1), RemList2.Weight(index1))
                                                Next index1
                                            End If

                                            ' No give-style gate here: every unit may return one
                                            ' SF per pass, and the loop repeats while any return
                                            ' happened.
                                            For retNr = HQRetList.Counter To 0 Step -1
                                                ' AutoReinforce_UnitWillGive picks the unit's SF for
                                                ' this key. A result below 0 returns nothing for it.
                                                sfNr = AutoReinforce_UnitWillGive(ID, HQRetList.Id(retNr), HQRetList.Data1(retNr), HQRetList.Data2(retNr))
                                                If sfNr > -1 Then
                                                    ' Capacity is tested as in the give phase. When no
                                                    ' mode fits and the unit is beyond the SF's Ap, the
                                                    ' key is skipped with no shortage booked, and the
                                                    ' next key is tried.
                                                    transportMode = -2
                                                    If game.Data.RuleVar(340) = -1 Then transportMode = -1
                                                    If game.Data.RuleVar(340) > -1 Then
                                                        If (game.Data.RuleVar(340) = 2 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(HQID).AirCap >= sfircalc2pt1(game.Data.UnitObj(ID).Map).Value(game.Data.UnitObj(ID).X, game.Data.UnitObj(ID).Y) * game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).Weight Then
                                                            transportMode = 2
                                                            game.EditObj.TempValue = sfircalc2pt1
                                                        ElseIf (game.Data.RuleVar(340) = 1 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(HQID).NavyCap >= sfircalc2pt2(game.Data.UnitObj(ID).Map).Value(game.Data.UnitObj(ID).X, game.Data.UnitObj(ID).Y) * game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).Weight Then
                                                            transportMode = 1
                                                            game.EditObj.TempValue = sfircalc2pt2
                                                        ElseIf (game.Data.RuleVar(340) = 0 Or game.Data.RuleVar(340) = 3) And game.Data.UnitObj(HQID).LandCap >= sfircalc3(game.Data.UnitObj(ID).Map).Value(game.Data.UnitObj(ID).X, game.Data.UnitObj(ID).Y) * game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).Weight Then
                                                            transportMode = 0
                                                            game.EditObj.TempValue = sfircalc3
                                                        End If
                                                        game.EditObj.TempValue2 = CType(game.EditObj.TempValue.Clone(), MapMatrix2())
                                                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).MoveType, game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).Theater, game.Data.SFObj(sfNr).Ap, game.Data.UnitObj(HQID).X, game.Data.UnitObj(HQID).Y, game.Data.UnitObj(HQID).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0)
                                                        If game.EditObj.TempValue(game.Data.UnitObj(ID).Map).Value(game.Data.UnitObj(ID).X, game.Data.UnitObj(ID).Y) <= game.Data.SFObj(sfNr).Ap Then
                                                            transportMode = -1
                                                        End If
                                                        game.EditObj.TempValue = game.EditObj.TempValue2
                                                    End If
                                                    If transportMode > -2 Then
                                                        AddPLog("(RETURN) transfer 1 " & game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).Name & " FROM " & game.Data.UnitObj(ID).Name & ", landcap=" & Str(game.Data.UnitObj(HQID).LandCap) & ", railcap=" & Str(game.Data.UnitObj(HQID).AirCap) & ", seacap=" & Str(game.Data.UnitObj(HQID).NavyCap))
                                                        ' Adds one item's points to the unit's returned
                                                        ' total, which the cap step subtracts on later
                                                        ' passes.
                                                        index3 = ReturnedList(ID).FindNr(HQRetList.Id(retNr), HQRetList.Data1(retNr), HQRetList.Data2(retNr), -1, -1, -1)
                                                        If index3 > -1 Then
                                                            ReturnedList(ID).Weight(index3) += Math.Min(recursionloopc, game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).PowerPts)
                                                        Else
                                                            ReturnedList(ID).Add(HQRetList.Id(retNr), Math.Min(recursionloopc, game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).PowerPts), HQRetList.Data1(retNr), HQRetList.Data2(retNr), 0, 0, 0, True, False)
                                                        End If
                                                        sft = game.Data.SFObj(sfNr).Type
                                                        If transportMode = -1 Then
                                                            ' Source and destination are swapped relative to the
                                                            ' give phase: the unit sends and the HQ receives.
                                                            DoTransfer(ID, HQID, 0, sfNr, 1, True, False, -1, True, True)
                                                        Else
                                                            DoTransfer(ID, HQID, transportMode, sfNr, 1, False, False, HQID, True, True)
                                                        End If
                                                        ' Logs type 3 on the unit and type 8 on the HQ if
                                                        ' nothing was lost; otherwise only type 4 on the
                                                        ' unit.
                                                        If game.EditObj.TransferLostQty < 1 Then
                                                            game.Data.UnitObj(ID).AddLog(3, game.Data.SFTypeObj(sft).ReinforcementType, HQRetList.Data2(retNr), Math.Min(recursionloopc, game.Data.SFTypeObj(sft).PowerPts))
                                                            game.Data.UnitObj(HQID).AddLog(8, game.Data.SFTypeObj(sft).ReinforcementType, HQRetList.Data2(retNr), Math.Min(recursionloopc, game.Data.SFTypeObj(sft).PowerPts))
                                                        Else
                                                            game.Data.UnitObj(ID).AddLog(4, game.Data.SFTypeObj(sft).ReinforcementType, HQRetList.Data2(retNr), Math.Min(recursionloopc, game.Data.SFTypeObj(sft).PowerPts))
                                                        End If
                                                        PreDefEmpty = True
                                                        Exit For
                                                    End If
                                                End If
                                            Next retNr
                                        Next loop1
                                    Loop
                                End If
                            Next minusRound

                        Next minusTurn
                    End If

                End If
            Next HQID

        Next j


        ' Runs once after every level, so the shared matrices keep the last HQ's predictions
        ' until this point.
        game.HandyFunctionsObj.RedimTempValue(9999)
        game.HandyFunctionsObj.RedimTempValue2(9999)


        ' The buffered lines, reset at the start of this method, are written under the name
        ' autoreinforcelog.
        WritePLog("autoreinforcelog")


    End Sub



End Class
