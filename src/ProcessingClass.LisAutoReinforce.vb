' Runs one automatic reinforcement round for the current regime's supply HQs. It moves single
' subformations, and the items they carry, from each qualifying HQ to subordinate units that asked
' for them, and pays for each move with LIS points along the network path. A first pass keeps only
' HQs whose historical type is 8 and that have subordinates. For each of those subordinates it
' stores the hexes reachable within twice its terrain speed, with back-traced paths. The main pass
' raises a global cap from 20% to 100% in steps of 20, and inside each step a per-HQ round
' percentage from 10% upward, so every unit gets a slice of its request before any unit gets all
' of it. HQs share progress through each unit's tempHandledItems and tempMaxItems and through the
' hex LIShistory(6) totals.
Imports System.Math
Partial Public Class ProcessingClass

    ''' <summary>
    ''' Takes no input and returns nothing. Its results go into game.Data as troops and items on
    ''' units, LIS points on hexes and unit log entries, plus the processing log written near the
    ''' end.
    ''' </summary>
    Public Sub LIS_UnitAutoReinforce()
        ' Step of the global cap. MaxHQ grows by this many percent per outer pass, so 20 gives
        ' passes at 20, 40, 60, 80 and 100.
        Dim BaseReturnValue As Integer = 20
        Dim MaxHQ As Integer = 0
        Dim i As Integer
        Dim x As Integer
        Dim x2 As Integer
        Dim x3 As Integer
        Dim HisNr As Integer
        Dim hqprevious As Integer
        Dim hqpercentage As Integer
        Dim hqinstuction As Integer
        Dim ShqNr As Integer
        Dim SfNr As Integer
        Dim SfType As Integer
        Dim ReinfType As Integer
        Dim MaxItems As Integer
        Dim TotalTransferable As Integer
        Dim RequestItems As Integer
        Dim RequestNeeded As Integer
        Dim LisAvailable As Integer
        Dim LisAvailableTemp As Integer
        Dim MaxPercentageAllowed As Integer
        Dim MaxPercentageAllowedIncBaseReturnValue As Integer
        Dim TempPercentage As Integer
        Dim TempPoints As Integer
        Dim AddPercentage As Integer
        Dim ShqSfNr As Integer
        Dim loops2 As Integer
        Dim bestcoord As Coordinate
        Dim PointsLeft As Integer
        Dim LowestTrajPoint As Integer
        Dim isfound As Boolean
        Dim DistanceCost As Integer

        Dim StartPercentage As Integer
        Dim StartPoints As Integer
        Dim TempX As Integer
        Dim TempY As Integer

        Dim n As Integer
        Dim xx As Integer
        Dim ShqMaxHowMuch As Integer
        Dim ShqHistoricalInstructions As Integer

        Dim loops As Integer
        Dim loopsNr As Integer
        Dim loopsNr2 As Integer
        Dim MaxThisLoop As Integer
        Dim elligableWeight As Integer
        Dim elligableWeight2 As Integer
        Dim elligableId As Integer
        Dim ShqInProcessing As Integer
        Dim CurrentLisAvailable As Integer

        Dim SuperLoop As Boolean
        Dim doLoop As Boolean
        Dim ZeroReached As Boolean
        Dim AtThisLocation As Boolean
        Dim CostToMoveThere As Integer

        Dim tmpWeight As Integer

        Dim ReinfTypeMaxTransfer As Integer
        Dim ReinfTypeMoveCapacity As Integer
        Dim MoveType As Integer
        Dim SfTypeMaxMoveCost As Integer
        Dim PreDefUnitNr As Integer
        Dim ShqReinfType As Integer
        Dim HexX As Integer
        Dim HexY As Integer

        Dim IsOrganicTransfer As Integer
        Dim WaitThisTurnCounter As Integer
        Dim MovementBonusVar1 As Integer
        Dim MovementBonusVar2 As Integer
        Dim BattlegroupOrgStorage As Integer
        Dim SHQbeingLoaded As Boolean

        Dim UseRoughTerrainOnly As Boolean
        Dim RoughTerrainMatch As Boolean
        Dim UseSwampTerrainOnly As Boolean
        Dim SwampTerrainMatch As Boolean
        Dim UseMountainTerrainOnly As Boolean
        Dim MountainTerrainMatch As Boolean
        Dim UseForestTerrainOnly As Boolean
        Dim ForestTerrainMatch As Boolean

        Dim CycleLoop1 As Boolean

        Dim WorstTerrainFound As Boolean
        Dim WorstTerrainType As Integer
        Dim TurnTillFullyRested As Integer
        Dim AddLosOnTheHex As Boolean

        Dim ItemId As Integer
        Dim ItemWeight As Integer

        Dim tmpMoveSpeedFactors() As Integer

        ' Resets the processing log buffer before this run's entries are collected. WritePLog near
        ' the end writes them out under LIS_AutoReinforce_Log.
        plogcounter = -1
        AddPLog("LIS_AutoReinforce")
        AddPLog("")
        Call LIS_UnitAutoReinforceSetTempLists(-1, True)

        If Me.game.Data.Turn = 2 Then
            ShqNr = ShqNr
        End If

        ' Clears every unit's reachable-hex list. Only subordinates of a qualifying HQ get a new
        ' one below, so the pickup search never reads lists left from an earlier run.
        For n = 0 To Me.game.Data.UnitCounter
            Me.game.Data.UnitObj(n).tempCoords = Nothing
        Next n

        ' Collects the HQs that take part. The main loop walks only this list, in ascending unit
        ' order.
        Dim TempShqList As New SimpleList

        For ShqNr = 0 To game.Data.UnitCounter
            If Me.game.Data.UnitObj(ShqNr).IsHQ = True And Me.game.Data.UnitObj(ShqNr).Regime = Me.game.Data.Turn Then
                'first hq check.. if there are not subordinates coming Then remove lis
                HisNr = Me.game.Data.UnitObj(ShqNr).Historical
                If HisNr > -1 Then
                    ' Only HQs whose historical record has type 8 qualify. Other HQs get no
                    ' reachable-hex lists for their subordinates and never transfer here.
                    If Me.game.Data.HistoricalUnitObj(HisNr).Type = 8 Then
                        'bigger hq
                        AtThisLocation = False
                        For n = 0 To Me.game.Data.UnitCounter
                            ' Every unit in this HQ's chain that has a historical record, except
                            ' the HQ itself, counts as a subordinate. Finding even one is enough
                            ' to put the HQ on the list.
                            If Me.game.HandyFunctionsObj.IsUnitInHQChain(n, ShqNr) = True And Me.game.Data.UnitObj(n).Historical > -1 And n <> ShqNr Then
                                'subordinate
                                AtThisLocation = True
                                If n = 966 Then
                                    n = n
                                End If
                                x = Me.game.Data.UnitObj(n).Historical

                                ' Speed and terrain type come from historical variables 71 and 72.
                                ' The prediction uses twice the speed as its range, so hexes up to
                                ' two speeds of movement cost away are kept.
                                TempX = Me.game.Data.HistoricalUnitObj(x).GiveHisVarValue(71) 'Terr1Speed
                                TempY = Me.game.Data.HistoricalUnitObj(x).GiveHisVarValue(72) 'Terr1Type

                                Me.game.Data.UnitObj(n).tempCoords = New CoordList
                                Me.game.Data.UnitObj(n).tempComplexCoords = New ComplexCoordList
                                Me.game.HandyFunctionsObj.MakeMovePrediction2(Me.game.Data.Turn, TempY, 0, TempX * 2, Me.game.Data.UnitObj(n).X, Me.game.Data.UnitObj(n).Y, Me.game.Data.UnitObj(n).Map, False, True, False, True, False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
                                ' Scans the whole map 0 grid, both bounds inclusive. It reads the
                                ' cost and came-from grids right after this subordinate's
                                ' prediction call and before the next subordinate's call runs.
                                For i = 0 To Me.game.Data.MapObj(0).MapWidth
                                    For x2 = 0 To Me.game.Data.MapObj(0).MapHeight
                                        If Me.game.EditObj.TempValue(0).Value(i, x2) <= TempX * 2 Then
                                            CostToMoveThere = Me.game.EditObj.TempValue(0).Value(i, x2)
                                            TempPercentage = 0
                                            ' Reach percentage is 100 for a cost up to one speed
                                            ' and falls linearly toward 0 at two speeds. With
                                            ' speed 10, cost 6 gives 100, cost 15 gives 100 - 50 =
                                            ' 50, and cost 20 gives 0 because neither branch
                                            ' applies.
                                            If CostToMoveThere <= TempX Then TempPercentage = 100 Else If CostToMoveThere < TempX * 2 Then TempPercentage = 100 - CInt((100 * (CostToMoveThere - TempX)) / TempX)
                                            Dim TempList As New CoordList(True)
                                            Dim Tempcoord As Coordinate
                                            Dim TempPercentage2 As Integer
                                            Tempcoord.onmap = True
                                            Tempcoord.x = i
                                            Tempcoord.y = x2
                                            ' The back-trace starts at this hex's came-from
                                            ' neighbour. Each step toward the prediction's start
                                            ' is stored with its own cost and reach percentage.
                                            Tempcoord = Me.game.EditObj.TempCameFrom(0).Value(i, x2)
                                            Do While Tempcoord.onmap = True
                                                elligableWeight = Me.game.EditObj.TempValue(0).Value(Tempcoord.x, Tempcoord.y)
                                                TempPercentage2 = 0
                                                If elligableWeight <= TempX Then TempPercentage2 = 100 Else If elligableWeight < TempX * 2 Then TempPercentage2 = 100 - CInt((100 * (elligableWeight - TempX)) / TempX)
                                                TempList.AddCoord(Tempcoord.x, Tempcoord.y, Tempcoord.map, elligableWeight, TempPercentage2)
                                                Tempcoord = Me.game.EditObj.TempCameFrom(0).Value(Tempcoord.x, Tempcoord.y)
                                                ' A path longer than 200 steps is dropped and an
                                                ' empty list is stored instead. This also stops the
                                                ' walk if the came-from chain never ends.
                                                If TempList.counter > 200 Then
                                                    TempList = New CoordList(True)
                                                    Exit Do
                                                End If
                                            Loop
                                            ' Both lists get the hex with its raw cost and reach
                                            ' percentage. Only the complex list keeps the path,
                                            ' and only tempCoords is read by the pickup search
                                            ' below.
                                            Me.game.Data.UnitObj(n).tempComplexCoords.AddCoord(i, x2, 0, Me.game.EditObj.TempValue(0).Value(i, x2), TempPercentage, TempList)
                                            Me.game.Data.UnitObj(n).tempCoords.AddCoord(i, x2, 0, Me.game.EditObj.TempValue(0).Value(i, x2), TempPercentage)
                                        Else
                                            CostToMoveThere = Me.game.EditObj.TempValue(0).Value(i, x2)
                                            TempPercentage = 0

                                        End If
                                    Next x2
                                Next i


                                ShqNr = ShqNr
                            End If
                        Next n
                        ' The HQ's items list is created if it is missing, so the item transfer
                        ' below has a list to read. The hex's LIShistory(6) is saved as the
                        ' baseline for measuring how many points this run spends from that hex.
                        If AtThisLocation = True Then
                            If IsNothing(Me.game.Data.UnitObj(ShqNr).items) Then
                                Me.game.Data.UnitObj(ShqNr).items = New ItemList()
                            End If
                            Me.game.Data.UnitObj(ShqNr).tempLisStartHistory = Me.game.Data.MapObj(0).HexObj(Me.game.Data.UnitObj(ShqNr).X, Me.game.Data.UnitObj(ShqNr).Y).LIShistory(6)
                            ' Only the Id of each entry is read later.
                            TempShqList.Add(ShqNr, 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If

            End If
        Next ShqNr

        ' Reset once before all passes and never between HQs. Each unit therefore tracks what all
        ' HQs together have already delivered per reinforcement type.
        For n = 0 To Me.game.Data.UnitCounter
            Me.game.Data.UnitObj(n).tempHandledItems = New SimpleList
        Next n

        SuperLoop = True
        loops = 0
        MaxHQ = 0
        ' Outer pass, where MaxHQ is the global cap in percent. It is 20 on the first pass and 100
        ' on the fifth and last, since the loop repeats only while MaxHQ is below 100 at the end
        ' of a pass.
        Do While SuperLoop = True
            loops = loops + 1
            MaxHQ = MaxHQ + BaseReturnValue
            SuperLoop = False
            CycleLoop1 = True
            AddPLog(loops.ToString & ".Superloop. CurMaxPercent=" & MaxHQ.ToString)
            loopsNr = 0
            Do While CycleLoop1 = True
                CycleLoop1 = False
                loopsNr = loopsNr + 1
                AddPLog("ShqLoop")
                ' HQs are served in list order, so on each pass earlier HQs draw on shared
                ' trajectories first.
                For ShqInProcessing = 0 To TempShqList.Counter
                    elligableId = TempShqList.Id(ShqInProcessing)

                    ' The budget starts as the HQ hex's LISpoints(6) plus LIShistory(6).
                    PointsLeft = Me.game.Data.MapObj(0).HexObj(Me.game.Data.UnitObj(elligableId).X, Me.game.Data.UnitObj(elligableId).Y).LISpoints(6)
                    PointsLeft = PointsLeft + Me.game.Data.MapObj(0).HexObj(Me.game.Data.UnitObj(elligableId).X, Me.game.Data.UnitObj(elligableId).Y).LIShistory(6)

                    ShqMaxHowMuch = 0
                    'Here we filter out the max percentage that is allowed for this shq; check pre defineds instructions
                    ShqMaxHowMuch = Me.game.Data.UnitObj(elligableId).lisInstructions.FindWeight(2, -1, -1, -1, -1, -1) 'transfer
                    ShqMaxHowMuch = ShqMaxHowMuch + Me.game.Data.UnitObj(elligableId).lisInstructions.FindWeight(3, -1, -1, -1, -1, -1) 'casualty handling
                    ShqMaxHowMuch = ShqMaxHowMuch + Me.game.Data.UnitObj(elligableId).lisInstructions.FindWeight(5, -1, -1, -1, -1, -1) 'shq supply
                    ShqMaxHowMuch = ShqMaxHowMuch + Me.game.Data.UnitObj(elligableId).lisInstructions.FindWeight(6, -1, -1, -1, -1, -1) 'shq basic

                    AddPLog("SHQ Max Percentage Allowed " & ShqMaxHowMuch.ToString & "%")

                    If ShqMaxHowMuch > 100 Then ShqMaxHowMuch = 100
                    PointsLeft = CInt(PointsLeft * ShqMaxHowMuch / 100)
                    'Then, let's do the Lis point limitation
                    elligableWeight = Me.game.Data.MapObj(0).HexObj(Me.game.Data.UnitObj(elligableId).X, Me.game.Data.UnitObj(elligableId).Y).LIShistory(6) - Me.game.Data.UnitObj(elligableId).tempLisStartHistory
                    PointsLeft = PointsLeft - elligableWeight
                    If PointsLeft < 1 Then
                        PointsLeft = 0
                    End If

                    ' Logged once per HQ, on the very first round, before any cap is applied.
                    If loopsNr = 1 And loops = 1 Then Me.game.Data.UnitObj(elligableId).AddLog(606, 1, 0, PointsLeft)
                    If 0 > PointsLeft Then PointsLeft = 0

                    ' Continuing the example, 170 at a cap of 40 percent leaves 68 points for this
                    ' pass.
                    PointsLeft = CInt(PointsLeft * MaxHQ / 100) 'this multiplier allows units early in the queue to receive fewer points (as compared to later on)

                    ' Recomputes the LIS reach from the HQ position before its subordinates are
                    ' served.
                    Me.game.HandyFunctionsObj.MakeMovePredictionLIS(Me.game.Data.UnitObj(elligableId).X, Me.game.Data.UnitObj(elligableId).Y, Me.game.Data.UnitObj(elligableId).Map, -1, False, False, False, 0, 999, False, False)
                    AddPLog(loops.ToString & "." & loopsNr.ToString & ".Shq: " & Me.game.Data.UnitObj(elligableId).Name & ", CurrentLisAvailable: " & PointsLeft.ToString)

                    doLoop = True
                    loopsNr2 = 0
                    TempPercentage = 0

                    ' Inner round, where TempPercentage rises by 10 each time up to 100. Once it
                    ' reaches 100, the round repeats only while the previous round made at least
                    ' one transfer.
                    Do While doLoop = True
                        doLoop = False
                        loopsNr2 = loopsNr2 + 1
                        TempPercentage = TempPercentage + 10
                        If TempPercentage > 100 Then TempPercentage = 100
                        If TempPercentage < 100 Then doLoop = True

                        ' TempY is reused here as the index of the unit being supplied.
                        ' Battlegroups are skipped.
                        For TempY = 0 To Me.game.Data.UnitCounter
                            If Me.game.HandyFunctionsObj.IsUnitInHQChain(TempY, elligableId) = True And Me.game.HandyFunctionsObj.CheckIsBattlegroup(TempY) = False Then


                                AtThisLocation = False
                                ' A unit on the HQ's own hex is served even when the budget is
                                ' used up, since its transfer is charged no points.
                                If Me.game.Data.UnitObj(elligableId).X = Me.game.Data.UnitObj(TempY).X And Me.game.Data.UnitObj(elligableId).Y = Me.game.Data.UnitObj(TempY).Y Then AtThisLocation = True
                                AddPLog(loops.ToString & "." & loopsNr.ToString & "." & loopsNr2.ToString & ".Unit: " & Me.game.Data.UnitObj(TempY).Name)

                                For i = 0 To Me.game.Data.UnitObj(TempY).tempRequestItems.Counter
                                    If loopsNr2 = 1 And loopsNr = 1 And loops = 1 Then
                                        ReinfType = Me.game.Data.UnitObj(TempY).tempRequestItems.Id(i)
                                        RequestItems = Me.game.Data.UnitObj(TempY).tempRequestItems.Weight(i)
                                    End If

                                    ' Each request is tried only while points remain or when the
                                    ' unit shares the HQ hex.
                                    If PointsLeft > 0 Or AtThisLocation = True Then
                                        ReinfType = Me.game.Data.UnitObj(TempY).tempRequestItems.Id(i)
                                        ReinfTypeMaxTransfer = -1
                                        ReinfTypeMoveCapacity = 0
                                        MoveType = -1


                                        HisNr = Me.game.Data.UnitObj(TempY).Historical
                                        If HisNr > -1 Then
                                            ' Looks up the unit's predefined template through
                                            ' SubParts(0). For a template subformation whose
                                            ' reinforcement type matches the request,
                                            ' ReinforcementType2 becomes the fallback type, Weight
                                            ' becomes the LIS cost of one transfer, and MoveType
                                            ' becomes the movement class. If several match, the
                                            ' last one wins. If none matches, the cost stays 0 and
                                            ' MoveType stays -1.
                                            If Me.game.Data.HistoricalUnitObj(HisNr).SubParts(0) > 0 Then
                                                PreDefUnitNr = Me.game.HandyFunctionsObj.GetPreDef(Me.game.Data.HistoricalUnitObj(HisNr).SubParts(0))
                                                If PreDefUnitNr > -1 Then
                                                    For x = 0 To Me.game.Data.UnitObj(PreDefUnitNr).SFCount
                                                        SfNr = Me.game.Data.UnitObj(PreDefUnitNr).SFList(x)
                                                        SfType = Me.game.Data.SFObj(SfNr).Type
                                                        If Me.game.Data.SFTypeObj(SfType).ReinforcementType = ReinfType Then
                                                            'get linked.. and add the weight
                                                            ReinfTypeMaxTransfer = Me.game.Data.SFTypeObj(SfType).ReinforcementType2
                                                            ReinfTypeMoveCapacity = Me.game.Data.SFTypeObj(SfType).Weight
                                                            MoveType = Me.game.Data.SFTypeObj(SfType).MoveType
                                                        End If
                                                    Next x
                                                End If


                                            End If

                                        End If


                                        RequestItems = Me.game.Data.UnitObj(TempY).tempRequestItems.Weight(i)
                                        'Points that already are allocated to transfer these items..maybe from another shq
                                        x = Me.game.Data.UnitObj(TempY).tempHandledItems.FindNr(ReinfType, -1, -1, -1, -1, -1)
                                        TotalTransferable = 0
                                        If x > -1 Then
                                            TotalTransferable = Me.game.Data.UnitObj(TempY).tempHandledItems.Weight(x)
                                        End If

                                        ' This round's target is the request scaled by the global
                                        ' cap and by the round percentage, rounded up. Example: 7
                                        ' items at cap 40 and round 30 gives 7 x 0.4 x 0.3 = 0.84,
                                        ' so 1. The minimum of 1 for any positive request keeps
                                        ' small requests moving, and units already served up to
                                        ' the target drop to zero or less.
                                        RequestNeeded = CInt(Math.Ceiling(RequestItems * (MaxHQ / 100) * (TempPercentage / 100)))


                                        If RequestItems > 0 And RequestNeeded = 0 Then RequestNeeded = 1

                                        RequestNeeded = RequestNeeded - TotalTransferable
                                        LisAvailable = RequestNeeded

                                        If AtThisLocation = True Then
                                            LisAvailable = 0 'no lis need if already on position
                                        End If

                                        ' Cost of one transfer is the weight of the matching
                                        ' subformation type in the predefined unit. It is 0 when
                                        ' none matched or when the unit is on the HQ's own hex.
                                        If AtThisLocation = False Then LisAvailable = 1 * ReinfTypeMoveCapacity

                                        ' When the charge exceeds the budget, the quantity is cut
                                        ' in proportion and the whole remaining budget is charged.
                                        ' Example: 3 needed at cost 50 with 20 points left gives
                                        ' floor(3 x 20 / 50) = 1 and a charge of 20.
                                        If LisAvailable > PointsLeft Then
                                            RequestNeeded = CInt(Math.Floor(RequestNeeded * PointsLeft / LisAvailable))
                                            LisAvailable = PointsLeft
                                        End If

                                        'check if needed.. what is the max movemodifier ?
                                        If MoveType > -1 Then
                                            ' Checks whether the unit's hex can be entered for the
                                            ' template's move type, taking the lowest cost over
                                            ' the six road slots and the landscape. If that cost
                                            ' is above 100 and no road there costs 999 or more,
                                            ' the request is dropped. UseRoughTerrainOnly is
                                            ' borrowed as that road flag and reset below. Example:
                                            ' landscape 150 with no roads drops the request, while
                                            ' a road of cost 40 keeps it.
                                            MovementBonusVar1 = 9999
                                            UseRoughTerrainOnly = False
                                            HexX = Me.game.Data.UnitObj(TempY).X
                                            HexY = Me.game.Data.UnitObj(TempY).Y
                                            For x = 0 To 5
                                                WaitThisTurnCounter = Me.game.Data.MapObj(0).HexObj(HexX, HexY).RoadType(x)
                                                If WaitThisTurnCounter > -1 Then 'then check if it is not around the unit
                                                    If Me.game.Data.RoadTypeObj(WaitThisTurnCounter).MoveCostOverrule(MoveType) >= 999 Then
                                                        UseRoughTerrainOnly = True
                                                    Else
                                                        TempPoints = Me.game.Data.RoadTypeObj(WaitThisTurnCounter).MoveCostOverrule(MoveType)
                                                        If TempPoints < MovementBonusVar1 Then MovementBonusVar1 = TempPoints
                                                    End If
                                                End If
                                            Next x
                                            'then the hex itself
                                            TempPoints = Me.game.Data.LandscapeTypeObj(Me.game.Data.MapObj(0).HexObj(HexX, HexY).LandscapeType).MoveCost(MoveType)
                                            If TempPoints < MovementBonusVar1 Then MovementBonusVar1 = TempPoints
                                            If MovementBonusVar1 > 100 And UseRoughTerrainOnly = False Then RequestNeeded = 0

                                        End If

                                        SfType = -1
                                        If RequestNeeded > 0 Then

                                            ' These restrict which HQ subformation may be chosen.
                                            ' Historical variables 42 to 45 at zero or below bar
                                            ' rough, swamp, mountain and forest in turn, and
                                            ' variable 11 above zero bars all four.
                                            UseRoughTerrainOnly = False
                                            UseSwampTerrainOnly = False
                                            UseMountainTerrainOnly = False
                                            UseForestTerrainOnly = False


                                            'first here set hexagon terrain path limitations
                                            If RequestNeeded > 1 Then
                                                TempPercentage = TempPercentage 'debug
                                            End If
                                            If HisNr > -1 Then
                                                If Me.game.Data.HistoricalUnitObj(HisNr).GiveHisVarValue(42) <= 0 Then
                                                    UseRoughTerrainOnly = True
                                                End If
                                                If Me.game.Data.HistoricalUnitObj(HisNr).GiveHisVarValue(43) <= 0 Then
                                                    UseSwampTerrainOnly = True
                                                End If
                                                If Me.game.Data.HistoricalUnitObj(HisNr).GiveHisVarValue(44) <= 0 Then
                                                    UseMountainTerrainOnly = True
                                                End If
                                                If Me.game.Data.HistoricalUnitObj(HisNr).GiveHisVarValue(45) <= 0 Then
                                                    UseForestTerrainOnly = True
                                                End If
                                                If Me.game.Data.HistoricalUnitObj(HisNr).GiveHisVarValue(11) > 0 Then 'no rough, swamps or mountains
                                                    UseRoughTerrainOnly = True
                                                    UseSwampTerrainOnly = True
                                                    UseMountainTerrainOnly = True
                                                    UseForestTerrainOnly = True
                                                End If

                                            End If


                                            ' The unit's historical People value is also passed to
                                            ' the subformation lookup.
                                            TempPoints = Me.game.Data.HistoricalUnitObj(HisNr).People

                                            ' First looks for an HQ subformation of the requested
                                            ' type. Failing that, it tries the fallback type,
                                            ' accepted only if the unit still has at least 1 of
                                            ' room in tempMaxItems for that subformation's
                                            ' reinforcement type.
                                            ShqSfNr = CInt(LIS_GetSHQSFObjNr(elligableId, UseRoughTerrainOnly, UseSwampTerrainOnly, UseMountainTerrainOnly, UseForestTerrainOnly, ReinfType, TempPoints))
                                            If ShqSfNr = -1 Then
                                                ShqSfNr = CInt(LIS_GetSHQSFObjNr(elligableId, UseRoughTerrainOnly, UseSwampTerrainOnly, UseMountainTerrainOnly, UseForestTerrainOnly, ReinfTypeMaxTransfer, TempPoints))
                                                If ShqSfNr > -1 Then

                                                    ShqReinfType = Me.game.Data.SFTypeObj(Me.game.Data.SFObj(ShqSfNr).Type).ReinforcementType

                                                    If Me.game.Data.UnitObj(TempY).tempMaxItems.FindWeight(ShqReinfType, -1, -1, -1, -1, -1) < 1 Then
                                                        ShqSfNr = -1
                                                    End If


                                                End If
                                            End If

                                            SfNr = ShqSfNr
                                            If SfNr > -1 Then SfType = Me.game.Data.SFObj(SfNr).Type

                                            'first find the transfering sf id..
                                            If ShqSfNr > -1 Then
                                                RequestNeeded = 1
                                                If RequestItems < 1 Then RequestNeeded = 0
                                            Else
                                                RequestNeeded = 0
                                            End If

                                        End If
                                        If RequestNeeded > 0 Then
                                            'order to get the pickup hex coordinate
                                            bestcoord = LIS_GetUnitBestCoordinate(Me.game.Data.UnitObj(TempY).tempCoords, RequestNeeded, True, Me.game.Data.UnitObj(elligableId).X, Me.game.Data.UnitObj(elligableId).Y)
                                            If bestcoord.onmap = True Then
                                                'is the distance cost high enough for the lis points available?

                                                AddPLog("Pickup adress: " & bestcoord.x.ToString & "," & bestcoord.y.ToString)

                                                ' The lowest LIS value along the path from the
                                                ' pickup hex to the HQ must be at least the charge,
                                                ' otherwise the transfer is skipped.
                                                CostToMoveThere = LIS_GetLowestPointsOnTrajectory(bestcoord.x, bestcoord.y, Me.game.Data.UnitObj(elligableId).X, Me.game.Data.UnitObj(elligableId).Y, False)
                                                If CostToMoveThere < LisAvailable Then
                                                    RequestNeeded = 0 'Then remove unit
                                                End If


                                            Else
                                                AddPLog("No pickup hex found for unit.")
                                                RequestNeeded = 0
                                            End If

                                        End If


                                        If RequestNeeded > 0 Then
                                            AddPLog("ReinfType: ID" & ReinfType.ToString & ", Qty=" & RequestNeeded.ToString & ", Already transferred: " & TotalTransferable.ToString & "/" & RequestItems.ToString & ", LogPtsNeed: " & LisAvailable.ToString)

                                            'simulate the transfer
                                            doLoop = True 'sinds there was a succesfull transfer.. so one more loop is needed

                                            Me.game.Data.UnitObj(TempY).AddLog(2, ReinfType, 0, 1) 'transfer
                                            Me.game.Data.UnitObj(elligableId).AddLog(12, ReinfType, 0, 1) 'transfer
                                            ' Adds one subformation of the HQ's type to the unit,
                                            ' copying the stats of the HQ's subformation, which
                                            ' are read before RemoveTroops takes one from the HQ.
                                            Me.game.HandyFunctionsObj.AddTroops3(TempY, SfType, Me.game.Data.SFObj(SfNr).People, 1, Me.game.Data.SFObj(SfNr).Xp, Me.game.Data.SFObj(SfNr).Rdn, 0, Me.game.Data.SFObj(SfNr).Mor, -1, 0, 0, 0, -1, 0, Me.game.Data.SFObj(SfNr).Vigor)
                                            Me.game.HandyFunctionsObj.RemoveTroops(elligableId, SfType, Me.game.Data.SFObj(SfNr).People, 1, -1)
                                            'transfer 'some items
                                            Dim TempItems2 As New SimpleList

                                            ' Up to three carried items come with the
                                            ' subformation, taken from SFTypeVar pairs 45/52,
                                            ' 47/53 and 50/54 as id and weight. Pairs with weight
                                            ' 0 or less are left out.
                                            ItemId = Me.game.Data.SFTypeObj(SfType).SFTypeVar(45)
                                            ItemWeight = Me.game.Data.SFTypeObj(SfType).SFTypeVar(52)
                                            If ItemWeight > 0 Then TempItems2.Add(ItemId, ItemWeight, 0, 0, 0, 0, 0, True, False)

                                            ItemId = Me.game.Data.SFTypeObj(SfType).SFTypeVar(47)
                                            ItemWeight = Me.game.Data.SFTypeObj(SfType).SFTypeVar(53)
                                            If ItemWeight > 0 Then TempItems2.Add(ItemId, ItemWeight, 0, 0, 0, 0, 0, True, False)

                                            ItemId = Me.game.Data.SFTypeObj(SfType).SFTypeVar(50)
                                            ItemWeight = Me.game.Data.SFTypeObj(SfType).SFTypeVar(54)
                                            If ItemWeight > 0 Then TempItems2.Add(ItemId, ItemWeight, 0, 0, 0, 0, 0, True, False)

                                            ' Items move only if the HQ holds all of them.
                                            ' Otherwise none move, though the troops have already
                                            ' moved.
                                            If Me.game.Data.UnitObj(elligableId).items.list.CanRemoveWeight(TempItems2) Then
                                                Me.game.Data.UnitObj(elligableId).items.list.RemoveWeight(TempItems2)
                                                Me.game.Data.UnitObj(TempY).items.list.AddWeight(TempItems2)
                                            End If

                                            ' The delivered count is recorded against the
                                            ' requested type, so other HQs and later rounds
                                            ' subtract it. One unit of room is taken from
                                            ' tempMaxItems for the type actually sent.
                                            Me.game.Data.UnitObj(TempY).tempHandledItems.AddWeight(ReinfType, RequestNeeded, 0, 0, 0, 0, 0, True, False, False)
                                            Me.game.Data.UnitObj(TempY).tempMaxItems.RemoveWeight(Me.game.Data.SFTypeObj(SfType).ReinforcementType, 1, 0, 0, 0, 0, 0, True, False)

                                            ' The charge comes off the HQ budget and off the
                                            ' network trajectory. The pickup hex's data2 is passed
                                            ' on with the organic points added for the unit.
                                            PointsLeft = PointsLeft - LisAvailable
                                            Me.game.Data.UnitObj(TempY).AddLog(506, 1, 0, LisAvailable)
                                            Me.game.Data.UnitObj(elligableId).AddLog(506, 1, 0, LisAvailable)
                                            ZeroReached = LIS_RemovePointsFromTrajectory(bestcoord.x, bestcoord.y, LisAvailable, -1).OK
                                            LIS_AddOrganicPointsToTrajectory(bestcoord.x, bestcoord.y, LisAvailable, bestcoord.data2, TempY)
                                            AddPLog("--Removed " & LisAvailable.ToString & " from trajectory " & bestcoord.x.ToString & "," & bestcoord.y.ToString & " <> " & Me.game.Data.UnitObj(elligableId).Name)

                                            ' When a trajectory drops to zero, the HQ's LIS reach
                                            ' is recomputed, so later pickups are planned on the
                                            ' reduced network.
                                            If ZeroReached = True And LisAvailable > 0 Then
                                                AddPLog("--0 reached--")
                                                Me.game.HandyFunctionsObj.MakeMovePredictionLIS(Me.game.Data.UnitObj(elligableId).X, Me.game.Data.UnitObj(elligableId).Y, Me.game.Data.UnitObj(elligableId).Map, -1, False, False, False, 0, 999, False, False)
                                            End If


                                        End If


                                    End If

                                Next i

                            End If

                        Next TempY
                    Loop

                Next ShqInProcessing

                If doLoop = True Then CycleLoop1 = True
            Loop
            ' The next pass raises the cap by another 20.
            If MaxHQ < 100 Then SuperLoop = True
        Loop

        'add final log
        For ShqInProcessing = 0 To TempShqList.Counter
            elligableId = TempShqList.Id(ShqInProcessing)
            ' The total per HQ is again the growth of the hex's LIShistory(6) over the baseline
            ' saved at the start.
            elligableWeight = Me.game.Data.MapObj(0).HexObj(Me.game.Data.UnitObj(elligableId).X, Me.game.Data.UnitObj(elligableId).Y).LIShistory(6) - Me.game.Data.UnitObj(elligableId).tempLisStartHistory
            AddPLog("SHQ " & Me.game.Data.UnitObj(elligableId).Name & " total LIS use " & elligableWeight.ToString & " pts.")
            Me.game.Data.UnitObj(elligableId).AddLog(506, 1, 0, elligableWeight)
        Next ShqInProcessing

        Call WritePLog("LIS_AutoReinforce_Log")

        ' Rebuilds the LIS network after all trajectory changes, then drops the path lists built
        ' in the first pass. The tempCoords lists are left in place.
        Call LIS_SetNetwork(True, False, -1)
        For ShqInProcessing = 0 To Me.game.Data.UnitCounter
            Me.game.Data.UnitObj(ShqInProcessing).tempComplexCoords = Nothing
        Next ShqInProcessing
    End Sub

End Class
