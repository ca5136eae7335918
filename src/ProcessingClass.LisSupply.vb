' Moves requested items from HQ units whose historical type is 8 down to the units in their
' command chains, and pays for each shipment with logistic points taken along a trajectory.
' LIS_UnitAutoReinforceSetTempLists fills each unit's tempRequestItems with the gap between its
' predefined template and its current subformations. LIS_UnitSupply reads those lists, so the
' setter must run first; otherwise every request list is empty and nothing moves. LIS_UnitSupply
' raises deliveries in 20% steps of each HQ's budget and 10% steps of each request, so units
' visited early cannot take a whole budget in one pass. The two methods and their passes share
' scratch state stored on the units: tempCoords, tempComplexCoords, tempHandledItems,
' tempRequestItems and tempLisStartHistory.
Imports System.Math
Imports System.Media

Partial Public Class ProcessingClass
    Inherits Object

#Region "Logistics"

#Region "Primary"
    ''' <summary>
    ''' Delegates location supply entirely to LIS_UniversalSupplyAndReturn, passing the fixed
    ''' arguments 2 and False.
    ''' </summary>
    Public Sub LIS_LocationSupply()
        LIS_UniversalSupplyAndReturn(2, False)
    End Sub

    ''' <summary>
    ''' Distributes requested items from qualifying HQs to their subordinates. When freeOfCost is
    ''' True, no points are charged, no pickup hex is searched, no trajectory is touched, budget
    ''' caps and most logs are skipped, and the network is not rebuilt at the end. HQ stock still
    ''' limits what is sent in that mode.
    ''' </summary>
    Public Sub LIS_UnitSupply(ByVal freeOfCost As Boolean)
        ' Each superloop pass adds this to curPercent, so the loop runs exactly five times: at 20,
        ' 40, 60, 80 and 100 percent of each HQ's budget and of each request.
        Const supplyPercentage As Integer = 20
        Dim bestCoord As Coordinate
        Dim shqsData As New SimpleList
        Dim percentAvailable As Integer
        Dim shqCurrentLis As Integer
        Dim i As Integer

        Dim unitCoord As CoordList

        Dim stringListNr As Integer

        ' String list whose column 3, read through GetData with an item id, gives the point cost
        ' per transferred unit of that item.
        stringListNr = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(404)))

        ' Resets the processing log so that this run's AddPLog lines start fresh before WritePLog
        ' writes them out at the end.
        plogcounter = -1
        AddPLog("LIS_UnitSupply")
        AddPLog("")

        ' Clears reach maps left by an earlier run. Only subordinates of a qualifying HQ get new
        ' ones below; every other unit keeps Nothing.
        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).tempCoords = Nothing
            game.Data.UnitObj(i).tempComplexCoords = Nothing
        Next

        '-----------get list of shqs:-------------
        Dim j As Integer
        Dim uuInHisunitnr As Integer
        Dim uuMapWidth As Integer
        Dim uuMapHeight As Integer
        Dim uu As Integer, uv As Integer
        Dim hexvalue As Integer
        Dim hexpercent As Integer
        Dim hisnr As Integer
        Dim hisHQ As Boolean

        For i = 0 To game.Data.UnitCounter
            ' Only HQs of the side whose turn it is are candidates; the historical type-8 check
            ' below narrows them further.
            If game.Data.UnitObj(i).IsHQ = True And game.Data.UnitObj(i).Regime = game.Data.Turn Then
                hisnr = game.Data.UnitObj(i).Historical
                If hisnr > -1 Then
                    If game.Data.HistoricalUnitObj(hisnr).Type = 8 Then
                        hisHQ = False
                        For j = 0 To game.Data.UnitCounter
                            uuInHisunitnr = game.Data.UnitObj(j).Historical
                            ' j ranges over every unit in HQ i's chain except i itself. It must
                            ' have a historical entry, because its pickup range comes from
                            ' historical variables 71 and 72.
                            If game.HandyFunctionsObj.IsUnitInHQChain(j, i) = True And j <> i And uuInHisunitnr > -1 Then
                                Dim tempListMovingRange As Integer
                                Dim tempListMovingSP As Integer
                                hisHQ = True
                                ' Variable 71 is the range used for the percent falloff below, and
                                ' variable 72 is the movement points given to the prediction. The
                                ' prediction itself runs out to twice the range.
                                tempListMovingRange = game.Data.HistoricalUnitObj(uuInHisunitnr).GiveHisVarValue(71)
                                tempListMovingSP = game.Data.HistoricalUnitObj(uuInHisunitnr).GiveHisVarValue(72)
                                ' If a unit sits in the chains of two qualifying HQs, the later HQ
                                ' in the outer loop replaces its lists here.
                                game.Data.UnitObj(j).tempCoords = New CoordList
                                game.Data.UnitObj(j).tempComplexCoords = New ComplexCoordList

                                ' Leaves per-hex values in game.EditObj.TempValue(0) and per-hex
                                ' predecessors in TempCameFrom(0). The scan below reads both
                                ' grids, so no other prediction may run in between.
                                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, tempListMovingSP, 0, tempListMovingRange * 2, game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, game.Data.UnitObj(j).Map, False, True, False, True, _
                                    False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, _
                                    False, False, 0, 1, 0, 0, _
                                    False, 0)

                                ' The unit's own hex is added first, with value 0 and full 100
                                ' percent, ahead of the scanned hexes.
                                game.Data.UnitObj(j).tempCoords.AddCoord(game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, 0, 0, 100)

                                For uu = 0 To game.Data.MapObj(0).MapWidth
                                    For uv = 0 To game.Data.MapObj(0).MapHeight
                                        ' Only hexes with a value up to twice the range are kept.
                                        ' The scan covers 0 to MapWidth and 0 to MapHeight
                                        ' inclusive on map 0, and every entry is stored with map
                                        ' 0.
                                        If game.EditObj.TempValue(0).Value(uu, uv) <= tempListMovingRange * 2 Then
                                            hexvalue = game.EditObj.TempValue(0).Value(uu, uv)
                                            hexpercent = 0
                                            ' The percent is 100 within range and falls linearly
                                            ' to 0 at twice the range. Example with range 10:
                                            ' value 6 gives 100; value 15 gives 100 - 100*5/10 =
                                            ' 50; value 20 is not below 20, so it stays 0 but the
                                            ' hex is still recorded.
                                            If hexvalue <= tempListMovingRange Then
                                                hexpercent = 100
                                            ElseIf hexvalue < tempListMovingRange * 2 Then
                                                hexpercent = 100 - CInt(100 * (hexvalue - tempListMovingRange) / tempListMovingRange)
                                            End If


                                            Dim complexCoord As Coordinate
                                            Dim complexValue As Integer
                                            Dim complexPercent As Integer
                                            Dim tempunitCoord As CoordList
                                            tempunitCoord = New CoordList(True)
                                            complexCoord.onmap = True
                                            complexCoord.x = uu
                                            complexCoord.y = uv
                                            ' This overwrites the x and y just set with the hex's
                                            ' predecessor, so the path list starts one step back
                                            ' and leaves out the hex itself.
                                            complexCoord = game.EditObj.TempCameFrom(0).Value(uu, uv)
                                            ' The walk ends at a predecessor whose value is 9999
                                            ' or more, or at one returned with onmap False.
                                            If game.EditObj.TempValue(0).Value(complexCoord.x, complexCoord.y) >= 9999 Then
                                                complexCoord.onmap = False
                                            End If
                                            ' Follows the predecessor links and records each
                                            ' step's coordinates, map, value and a percent
                                            ' computed as above. Each hex thus carries the chain
                                            ' of hexes the prediction reached it through.
                                            Do Until complexCoord.onmap = False
                                                complexValue = game.EditObj.TempValue(0).Value(complexCoord.x, complexCoord.y)
                                                complexPercent = 0
                                                If complexValue <= tempListMovingRange Then
                                                    complexPercent = 100
                                                ElseIf complexValue < tempListMovingRange * 2 Then
                                                    complexPercent = 100 - CInt(100 * (complexValue - tempListMovingRange) / tempListMovingRange)
                                                End If
                                                tempunitCoord.AddCoord(complexCoord.x, complexCoord.y, complexCoord.map, complexValue, complexPercent)

                                                complexCoord = game.EditObj.TempCameFrom(0).Value(complexCoord.x, complexCoord.y)
                                                If game.EditObj.TempValue(0).Value(complexCoord.x, complexCoord.y) >= 9999 Then
                                                    complexCoord.onmap = False
                                                End If
                                            Loop


                                            ' tempComplexCoords keeps each hex together with its
                                            ' path. tempCoords keeps the same hex without the
                                            ' path, and it is the list later passed to
                                            ' LIS_GetUnitBestCoordinate.
                                            game.Data.UnitObj(j).tempComplexCoords.AddCoord(uu, uv, 0, game.EditObj.TempValue(0).Value(uu, uv), hexpercent, tempunitCoord)

                                            game.Data.UnitObj(j).tempCoords.AddCoord(uu, uv, 0, game.EditObj.TempValue(0).Value(uu, uv), hexpercent)
                                        End If
                                    Next uv
                                Next uu
                            End If
                        Next j
                        ' An HQ qualifies only if at least one subordinate got a reach map. It
                        ' then needs an item list, because stock is drawn from it. Its hex's
                        ' LIShistory(6) at this moment becomes the baseline for measuring points
                        ' used during this run.
                        If hisHQ = True Then
                            If IsNothing(game.Data.UnitObj(i).items) Then
                                game.Data.UnitObj(i).items = New ItemList
                            End If
                            game.Data.UnitObj(i).tempLisStartHistory = game.Data.MapObj(0).HexObj(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y).LIShistory(6)
                            shqsData.Add(i, 1)
                        End If
                    End If
                End If


            End If

        Next i

        '-----------check for shq item requests-------------
        Dim result As OrderResult
        For i = 0 To game.Data.UnitCounter
            ' tempHandledItems is reset for every unit. It accumulates the gross quantity sent per
            ' item id, so later passes send only the difference between a target and what has
            ' already gone.
            game.Data.UnitObj(i).tempHandledItems = New SimpleList
            If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then
                If Not IsNothing(game.Data.UnitObj(i).tempRequestItems) Then
                    For j = 0 To game.Data.UnitObj(i).tempRequestItems.Counter
                        ' SupplyInReq is increased by the sum of all requested quantities; it is
                        ' not reset here.
                        game.Data.UnitObj(i).SupplyInReq += game.Data.UnitObj(i).tempRequestItems.Weight(j)
                    Next j
                End If

            End If
        Next i

        ' These per-unit flags make each feedback log appear at most once per unit per run:
        ' notransfer for 704, clsMaxItems for 703, clsRangePoints for 702 and noPickupFound for
        ' 705. requestItems and notransferCoordPercent record whether 701 was logged and at what
        ' percent; 701 is logged again only for a lower percent.
        Dim requestItems(game.Data.UnitCounter) As Boolean
        Dim notransfer(game.Data.UnitCounter) As Boolean
        Dim notransferCoordPercent(game.Data.UnitCounter) As Integer
        Dim clsMaxItems(game.Data.UnitCounter) As Boolean
        Dim clsRangePoints(game.Data.UnitCounter) As Boolean
        Dim noPickupFound(game.Data.UnitCounter) As Boolean
        Dim superloop As Boolean
        Dim subpartloop As Integer
        Dim unitloop As Boolean = False
        Dim reachedNull As Boolean = False


        subpartloop = 0
        superloop = True
        Dim curPercent As Integer = 0
        ' Outer ramp: each pass raises curPercent by 20, and the loop stops after the pass in
        ' which curPercent reaches 100.
        Do While superloop = True
            subpartloop += 1
            curPercent += supplyPercentage
            superloop = False
            Dim shqloop As Boolean = True
            AddPLog(subpartloop.ToString & ".Superloop. CurMaxPercent=" & curPercent.ToString)
            Dim passcounter As Integer = 0
            ' The pass over all HQs reruns only when unitloop is still True after the For loop
            ' over HQs. passcounter 1 marks the first pass, which some logs rely on so they are
            ' written once.
            Do While shqloop = True
                shqloop = False
                passcounter += 1
                AddPLog("ShqLoop")
                For i = 0 To shqsData.Counter

                    uuInHisunitnr = shqsData.Id(i)
                    Dim shqMaxNeed As Integer
                    shqMaxNeed = 0
                    ' The HQ's spending share is the sum of its instruction weights 2 and 3,
                    ' capped at 100 percent of the points on its hex.
                    shqMaxNeed = game.Data.UnitObj(uuInHisunitnr).lisInstructions.FindWeight(2, -1, -1, -1, -1, -1) + game.Data.UnitObj(uuInHisunitnr).lisInstructions.FindWeight(3, -1, -1, -1, -1, -1)

                    If shqMaxNeed > 100 Then
                        shqMaxNeed = 100
                    End If


                    Dim shqMinKeep As Integer
                    shqMinKeep = 0
                    ' shqMinKeep (instruction 13) and shqMinStockOrgan (instruction 12) only
                    ' matter when a removal reports OK with air enabled. They then select the
                    ' arguments used to rebuild the HQ's LIS prediction.
                    shqMinKeep = game.Data.UnitObj(uuInHisunitnr).lisInstructions.FindWeight(13, -1, -1, -1, -1, -1)

                    Dim shqMinStockOrgan As Integer
                    shqMinStockOrgan = 0
                    shqMinStockOrgan = game.Data.UnitObj(uuInHisunitnr).lisInstructions.FindWeight(12, -1, -1, -1, -1, -1)

                    AddPLog("SHQ Max Percentage Allowed " & shqMaxNeed.ToString & "%")

                    ' The budget is (LISpoints(6) + LIShistory(6) at the HQ hex) times the share,
                    ' minus the rise in LIShistory(6) since tempLisStartHistory. Example: 300 +
                    ' 100 at 50% gives 200; if the history has risen by 40, 160 remain. The budget
                    ' is recomputed fresh on every pass.
                    shqCurrentLis = game.Data.MapObj(0).HexObj(game.Data.UnitObj(uuInHisunitnr).X, game.Data.UnitObj(uuInHisunitnr).Y).LISpoints(6)
                    shqCurrentLis = shqCurrentLis + game.Data.MapObj(0).HexObj(game.Data.UnitObj(uuInHisunitnr).X, game.Data.UnitObj(uuInHisunitnr).Y).LIShistory(6)
                    shqCurrentLis = CInt(shqCurrentLis * shqMaxNeed / 100)

                    Dim usedNow As Integer
                    usedNow = game.Data.MapObj(0).HexObj(game.Data.UnitObj(uuInHisunitnr).X, game.Data.UnitObj(uuInHisunitnr).Y).LIShistory(6) - game.Data.UnitObj(uuInHisunitnr).tempLisStartHistory

                    shqCurrentLis = shqCurrentLis - usedNow
                    If shqCurrentLis < 1 Then
                        shqCurrentLis = 0
                    End If

                    ' The unscaled budget is logged to the HQ (603) only once, on the very first
                    ' pass.
                    If passcounter = 1 And subpartloop = 1 Then
                        game.Data.UnitObj(uuInHisunitnr).AddLog(603, 1, 0, shqCurrentLis)
                    End If

                    If shqCurrentLis < 1 Then
                        shqCurrentLis = 0
                    End If

                    ' Only curPercent of the remaining budget is offered in this pass. With 160
                    ' left, the first superloop offers 32 and the last offers all of it.
                    shqCurrentLis = CInt(shqCurrentLis * curPercent / 100)

                    AddPLog(subpartloop.ToString & "." & passcounter.ToString & ".Shq: " & game.Data.UnitObj(uuInHisunitnr).Name & ", CurrentLisAvailable: " & shqCurrentLis.ToString)

                    unitloop = True
                    Dim unitPercenCounter As Integer = 0
                    Dim unitPercent As Integer = 0
                    ' Inner ramp: unitPercent climbs by 10 each iteration until it reaches 100. At
                    ' 100 the loop repeats only while some item was transferred, so it ends after
                    ' an iteration that moves nothing.
                    Do While unitloop = True
                        unitloop = False
                        unitPercenCounter += 1
                        unitPercent += 10
                        If unitPercent > 100 Then
                            unitPercent = 100
                        End If

                        If unitPercent < 100 Then
                            unitloop = True
                        End If

                        ' uuInHisunitnr held the HQ index above and is reused here as the
                        ' subordinate index. From this point the HQ is always shqsData.Id(i).
                        For uuInHisunitnr = 0 To game.Data.UnitCounter


                            If game.HandyFunctionsObj.IsUnitInHQChain(uuInHisunitnr, shqsData.Id(i)) = True And game.Data.UnitObj(uuInHisunitnr).Historical > -1 Then
                                Dim shqIsSender As Boolean
                                shqIsSender = False
                                ' A unit on the HQ's own hex is a sender case: it pays no points,
                                ' needs no pickup search and is served even when the budget is
                                ' zero.
                                If game.Data.UnitObj(shqsData.Id(i)).X = game.Data.UnitObj(uuInHisunitnr).X And game.Data.UnitObj(shqsData.Id(i)).Y = game.Data.UnitObj(uuInHisunitnr).Y Then
                                    shqIsSender = True
                                End If

                                AddPLog(subpartloop.ToString & "." & passcounter.ToString & "." & unitPercenCounter.ToString & ".Unit: " & game.Data.UnitObj(uuInHisunitnr).Name)

                                ' Units without a list get an empty one, so the item loop below
                                ' simply does nothing for them.
                                If IsNothing(game.Data.UnitObj(uuInHisunitnr).tempRequestItems) Then
                                    game.Data.UnitObj(uuInHisunitnr).tempRequestItems = New SimpleList
                                End If

                                For j = 0 To game.Data.UnitObj(uuInHisunitnr).tempRequestItems.Counter

                                    ' Request logs (202) go to both the unit and the HQ once, on
                                    ' the first iteration of all three loops, and only when
                                    ' charging.
                                    If freeOfCost = False And unitPercenCounter = 1 And passcounter = 1 And subpartloop = 1 Then
                                        hisnr = game.Data.UnitObj(uuInHisunitnr).tempRequestItems.Id(j)
                                        hexvalue = game.Data.UnitObj(uuInHisunitnr).tempRequestItems.Weight(j)
                                        game.Data.UnitObj(uuInHisunitnr).AddLog(202, hisnr, 0, hexvalue)
                                        game.Data.UnitObj(shqsData.Id(i)).AddLog(202, hisnr, 0, hexvalue)
                                    End If

                                    ' If the budget is exhausted, a charged shipment to a unit off
                                    ' the HQ hex is skipped and 704 is logged once.
                                    If shqCurrentLis > 0 Or freeOfCost = True Or shqIsSender = True Then
                                        hisnr = game.Data.UnitObj(uuInHisunitnr).Historical
                                        Dim tempListMovingRange As Integer
                                        tempListMovingRange = game.Data.HistoricalUnitObj(hisnr).GiveHisVarValue(71)
                                        hisnr = game.Data.UnitObj(uuInHisunitnr).tempRequestItems.Id(j)
                                        hexvalue = game.Data.UnitObj(uuInHisunitnr).tempRequestItems.Weight(j)
                                        ' uu is the point cost per transferred unit of this item.
                                        ' It is reused further down as a quantity cap, after it
                                        ' has already been folded into logPointNeeded.
                                        uu = CInt(game.Data.StringListObj(stringListNr).GetData(0, hisnr, 3))

                                        usedNow = game.Data.UnitObj(uuInHisunitnr).tempHandledItems.FindNr(hisnr, -1, -1, -1, -1, -1)
                                        Dim alreadyTransfered As Integer
                                        alreadyTransfered = 0
                                        If usedNow > -1 Then
                                            alreadyTransfered = game.Data.UnitObj(uuInHisunitnr).tempHandledItems.Weight(usedNow)
                                        End If

                                        Dim transfernow As Integer
                                        Dim logPointNeeded As Integer
                                        ' The cumulative target is ceil(request × curPercent ×
                                        ' unitPercent), with a minimum of 1 when anything is
                                        ' requested, minus what was already sent. Example: request
                                        ' 25 at 40% and 30% gives 3; with 2 already sent, 1 goes
                                        ' now. Early unitPercent steps of a later superloop can
                                        ' give targets below what was sent, making this zero or
                                        ' negative, and then nothing moves.
                                        transfernow = CInt(System.Math.Ceiling(hexvalue * (curPercent / 100) * (unitPercent / 100)))
                                        If hexvalue > 0 And transfernow = 0 Then
                                            transfernow = 1
                                        End If
                                        transfernow -= alreadyTransfered

                                        ' The point cost scales linearly with quantity; a unit on
                                        ' the HQ hex pays nothing.
                                        logPointNeeded = uu * transfernow

                                        If shqIsSender = True Then
                                            logPointNeeded = 0
                                        End If

                                        If freeOfCost = False Then


                                            ' On a shortfall the quantity is cut in proportion and
                                            ' the cost is capped at the remaining budget. Example:
                                            ' 10 items costing 50 with a budget of 20 become
                                            ' floor(10×20/50) = 4 items, charged 20.
                                            If logPointNeeded > shqCurrentLis Then
                                                transfernow = CInt(Math.Floor((transfernow * shqCurrentLis) / logPointNeeded))
                                                logPointNeeded = shqCurrentLis
                                                If notransfer(uuInHisunitnr) = False Then
                                                    notransfer(uuInHisunitnr) = True
                                                    game.Data.UnitObj(uuInHisunitnr).AddLog(704, 0, 0, 0)
                                                End If

                                            End If
                                        End If


                                        ' HQ stock limits the quantity. Negative stock counts as
                                        ' 0, an item the HQ does not hold sends nothing, and 703
                                        ' is logged once per unit.
                                        usedNow = game.Data.UnitObj(shqsData.Id(i)).items.list.FindNr(hisnr, -1, -1, -1, -1, -1)
                                        Dim shqStoredNow As Integer
                                        If usedNow > -1 Then
                                            shqStoredNow = game.Data.UnitObj(shqsData.Id(i)).items.list.Weight(usedNow)
                                            If shqStoredNow < 0 Then
                                                shqStoredNow = 0
                                            End If
                                            If transfernow > shqStoredNow Then
                                                transfernow = shqStoredNow
                                                If clsMaxItems(uuInHisunitnr) = False Then
                                                    clsMaxItems(uuInHisunitnr) = True
                                                    game.Data.UnitObj(uuInHisunitnr).AddLog(703, 0, 0, 0)
                                                End If
                                            End If
                                        Else
                                            transfernow = 0
                                            If clsMaxItems(uuInHisunitnr) = False Then
                                                clsMaxItems(uuInHisunitnr) = True
                                                game.Data.UnitObj(uuInHisunitnr).AddLog(703, 0, 0, 0)
                                            End If
                                        End If
                                        If freeOfCost = False And transfernow > 0 Then
                                            If shqIsSender = True Then
                                                ' For a unit on the HQ hex, the pickup point is the
                                                ' HQ hex itself at 100 percent.
                                                bestCoord.x = game.Data.UnitObj(shqsData.Id(i)).X
                                                bestCoord.y = game.Data.UnitObj(shqsData.Id(i)).Y
                                                bestCoord.data2 = 100
                                                If requestItems(uuInHisunitnr) = False Or bestCoord.data2 < notransferCoordPercent(uuInHisunitnr) Then
                                                    requestItems(uuInHisunitnr) = True
                                                    notransferCoordPercent(uuInHisunitnr) = bestCoord.data2
                                                    game.Data.UnitObj(uuInHisunitnr).AddLog(701, bestCoord.x, bestCoord.y, bestCoord.data2)
                                                End If
                                            Else
                                                ' Chooses a pickup hex from the unit's reach map for
                                                ' this quantity and the HQ position. The result's
                                                ' data2 is compared with the unit's range below and
                                                ' also used as a percent of the request.
                                                bestCoord = LIS_GetUnitBestCoordinate(game.Data.UnitObj(uuInHisunitnr).tempCoords, transfernow, True, game.Data.UnitObj(shqsData.Id(i)).X, game.Data.UnitObj(shqsData.Id(i)).Y)

                                                If bestCoord.onmap Then
                                                    ' With air enabled, an item with zero point cost
                                                    ' becomes cost 1 per unit when an air bridge lies on
                                                    ' the trajectory. Items for which IsItemMaximizer is
                                                    ' True are then not sent at all, and the budget cap
                                                    ' is applied again.
                                                    If game.EventRelatedObj.Helper_AirEnabled And shqIsSender = False Then
                                                        If uu < 1 Then
                                                            If LIS_HasAirBridgeOnTrajectory(bestCoord.x, bestCoord.y, game.Data.UnitObj(shqsData.Id(i)).X, game.Data.UnitObj(shqsData.Id(i)).Y, False) = True Then
                                                                uu = 1
                                                                If IsItemMaximizer(hisnr) Then
                                                                    transfernow = 0
                                                                End If
                                                                logPointNeeded = transfernow * uu
                                                                If freeOfCost = False Then
                                                                    If logPointNeeded > shqCurrentLis Then
                                                                        transfernow = CInt(Math.Floor((transfernow * shqCurrentLis) / logPointNeeded))
                                                                        logPointNeeded = shqCurrentLis
                                                                        If notransfer(uuInHisunitnr) = False Then
                                                                            notransfer(uuInHisunitnr) = True
                                                                            game.Data.UnitObj(uuInHisunitnr).AddLog(704, 0, 0, 0)
                                                                        End If
                                                                    End If

                                                                End If
                                                            End If
                                                        End If
                                                    End If

                                                    Dim itemGone As Boolean = False

                                                    AddPLog("Best pickup adress: " & bestCoord.x.ToString & "," & bestCoord.y.ToString & ", organic ap need for pickup= " & bestCoord.data2.ToString)
                                                    ' When data2 is under twice the unit's range, the
                                                    ' cumulative total is capped. Item id 7 is capped at
                                                    ' its full request and suppresses the 701 log; other
                                                    ' items are capped at request × data2 / 100.
                                                    ' Example: request 40 with data2 50 caps the total
                                                    ' at 20; with 15 already sent, 5 may go now.
                                                    If bestCoord.data2 < 2 * tempListMovingRange Then

                                                        If game.Data.UnitObj(uuInHisunitnr).tempRequestItems.Id(j) = 7 Then
                                                            uu = CInt(Math.Floor(game.Data.UnitObj(uuInHisunitnr).tempRequestItems.Weight(j)))
                                                            itemGone = True

                                                        Else
                                                            uu = CInt(Math.Floor(game.Data.UnitObj(uuInHisunitnr).tempRequestItems.Weight(j) * bestCoord.data2 / 100))
                                                        End If

                                                        If transfernow + alreadyTransfered > uu Then
                                                            transfernow = uu - alreadyTransfered
                                                            If transfernow < 0 Then
                                                                transfernow = 0
                                                            End If
                                                        End If
                                                    End If

                                                    If requestItems(uuInHisunitnr) = False Or bestCoord.data2 < notransferCoordPercent(uuInHisunitnr) Then
                                                        If itemGone = False Then
                                                            requestItems(uuInHisunitnr) = True
                                                            notransferCoordPercent(uuInHisunitnr) = bestCoord.data2
                                                            game.Data.UnitObj(uuInHisunitnr).AddLog(701, bestCoord.x, bestCoord.y, bestCoord.data2)
                                                        End If

                                                    End If

                                                    If transfernow > 0 Then
                                                        ' The lowest points along the trajectory bound the
                                                        ' shipment. A value below the requested quantity
                                                        ' only logs 702. A negative value stops the
                                                        ' shipment. A value below the cost scales quantity
                                                        ' and cost down proportionally, as the budget cap
                                                        ' does.
                                                        usedNow = LIS_GetLowestPointsOnTrajectory(bestCoord.x, bestCoord.y, game.Data.UnitObj(shqsData.Id(i)).X, game.Data.UnitObj(shqsData.Id(i)).Y, True)
                                                        If usedNow < hexvalue Then
                                                            If clsRangePoints(uuInHisunitnr) = False Then
                                                                clsRangePoints(uuInHisunitnr) = True
                                                                game.Data.UnitObj(uuInHisunitnr).AddLog(702, 0, 0, 0)
                                                            End If
                                                        End If
                                                        If usedNow < 0 Then
                                                            transfernow = 0
                                                            logPointNeeded = 0
                                                            If clsRangePoints(uuInHisunitnr) = False Then
                                                                clsRangePoints(uuInHisunitnr) = True
                                                                game.Data.UnitObj(uuInHisunitnr).AddLog(702, 0, 0, 0)
                                                            End If
                                                        ElseIf usedNow < logPointNeeded Then
                                                            transfernow = CInt(Math.Floor((transfernow * usedNow) / logPointNeeded))
                                                            logPointNeeded = usedNow
                                                            If clsRangePoints(uuInHisunitnr) = False Then
                                                                clsRangePoints(uuInHisunitnr) = True
                                                                game.Data.UnitObj(uuInHisunitnr).AddLog(702, 0, 0, 0)
                                                            End If
                                                        End If
                                                    End If
                                                Else
                                                    ' With no pickup hex found, nothing moves and 705 is
                                                    ' logged once per unit.
                                                    AddPLog("No pickup hex found for unit.")
                                                    If noPickupFound(uuInHisunitnr) = False Then
                                                        noPickupFound(uuInHisunitnr) = True
                                                        game.Data.UnitObj(uuInHisunitnr).AddLog(705, 0, 0, 0)
                                                    End If
                                                    transfernow = 0
                                                End If
                                            End If
                                        End If

                                        If transfernow > 0 Then
                                            AddPLog("Item: ID" & hisnr.ToString & ", Qty=" & transfernow.ToString & ", Already transferred: " & alreadyTransfered.ToString & "/" & hexvalue.ToString & ", LogPtsNeed: " & logPointNeeded.ToString)
                                            ' Any transfer keeps the unit loop running for another
                                            ' iteration at the current unitPercent.
                                            unitloop = True
                                            Dim effectiveTransfer As Integer
                                            effectiveTransfer = transfernow
                                            Dim LDamToApply As Integer
                                            LDamToApply = 0
                                            ' Points are charged only when not free and the unit
                                            ' is off the HQ hex. With air enabled, a positive
                                            ' result.Data causes a randomized loss in transit,
                                            ' taken from the delivered amount and logged as 107 to
                                            ' both sides. reachedNull takes result.OK in both
                                            ' branches.
                                            If freeOfCost = False And shqIsSender = False Then
                                                If game.EventRelatedObj.Helper_AirEnabled = True Then
                                                    result = LIS_RemovePointsFromTrajectory(bestCoord.x, bestCoord.y, logPointNeeded, -1)
                                                    reachedNull = result.OK
                                                    If result.Data > 0 Then
                                                        LDamToApply = CInt(game.HandyFunctionsObj.Air_GetRandomizedRoundingDam(effectiveTransfer, result.Data))
                                                        effectiveTransfer -= LDamToApply
                                                        game.Data.UnitObj(uuInHisunitnr).AddLog(107, hisnr, 0, LDamToApply)
                                                        game.Data.UnitObj(shqsData.Id(i)).AddLog(107, hisnr, 0, LDamToApply)

                                                    End If
                                                Else
                                                    reachedNull = LIS_RemovePointsFromTrajectory(bestCoord.x, bestCoord.y, logPointNeeded, -1).OK
                                                End If


                                            End If

                                            ' The HQ gives up the full quantity but the unit
                                            ' receives only what survived the loss.
                                            ' tempHandledItems records the full quantity, so lost
                                            ' items count as sent and are not sent again later in
                                            ' this run.
                                            game.Data.UnitObj(shqsData.Id(i)).items.list.RemoveWeight(hisnr, transfernow)
                                            game.Data.UnitObj(uuInHisunitnr).items.list.AddWeight(hisnr, effectiveTransfer)

                                            If freeOfCost = False Then
                                                game.Data.UnitObj(shqsData.Id(i)).AddLog(103, hisnr, 0, transfernow)
                                            End If
                                            If freeOfCost = False Then
                                                game.Data.UnitObj(uuInHisunitnr).AddLog(105, hisnr, 0, effectiveTransfer)
                                            End If
                                            game.Data.UnitObj(uuInHisunitnr).SupplyIn += effectiveTransfer

                                            game.Data.UnitObj(uuInHisunitnr).tempHandledItems.AddWeight(hisnr, transfernow)
                                            If freeOfCost = False And shqIsSender = False Then

                                                ' Charged points come off this pass's budget. The
                                                ' trajectory is then credited through
                                                ' LIS_AddOrganicPointsToTrajectory with the quantity
                                                ' and the pickup's data2.
                                                shqCurrentLis -= logPointNeeded

                                                game.Data.UnitObj(uuInHisunitnr).AddLog(503, 1, 0, transfernow)
                                                LIS_AddOrganicPointsToTrajectory(bestCoord.x, bestCoord.y, transfernow, bestCoord.data2, uuInHisunitnr)

                                                AddPLog("--Removed " & logPointNeeded.ToString & " from trajectory " & bestCoord.x.ToString & "," & bestCoord.y.ToString & " <> " & game.Data.UnitObj(shqsData.Id(i)).Name)

                                                ' When the removal reported OK and points were
                                                ' charged, the HQ's LIS prediction is rebuilt from
                                                ' its hex. With air enabled and instruction 13 equal
                                                ' to 1, it uses instruction 12's value; otherwise it
                                                ' uses 999.
                                                If reachedNull = True And logPointNeeded > 0 Then
                                                    AddPLog("--0 reached--")
                                                    If game.EventRelatedObj.Helper_AirEnabled = True And shqMinKeep = 1 Then
                                                        game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(shqsData.Id(i)).X, game.Data.UnitObj(shqsData.Id(i)).Y, game.Data.UnitObj(shqsData.Id(i)).Map, -1, False, False, True, _
                                                                0, shqMinStockOrgan, False, False)
                                                    Else
                                                        game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(shqsData.Id(i)).X, game.Data.UnitObj(shqsData.Id(i)).Y, game.Data.UnitObj(shqsData.Id(i)).Map, -1, False, False, False, _
                                                                0, 999, False, False)
                                                    End If

                                                End If
                                            End If

                                        End If

                                    Else
                                        If notransfer(uuInHisunitnr) = False Then
                                            notransfer(uuInHisunitnr) = True
                                            game.Data.UnitObj(uuInHisunitnr).AddLog(704, 0, 0, 0)
                                        End If
                                    End If

                                Next j
                            End If
                        Next uuInHisunitnr
                    Loop ' unit Loop

                Next i ' shq

                If unitloop = True Then
                    shqloop = True
                End If

            Loop 'sHQLoop

            ' Another superloop pass runs until the 100 percent pass has been done.
            If curPercent < 100 Then
                superloop = True
            End If

        Loop 'superloop

        For i = 0 To shqsData.Counter
            uuInHisunitnr = shqsData.Id(i)
            Dim shqMaxNeed As Integer

            Dim shqOrganNow As Integer
            shqMaxNeed = 0
            shqMaxNeed = game.Data.UnitObj(uuInHisunitnr).lisInstructions.FindWeight(2, -1, -1, -1, -1, -1) + game.Data.UnitObj(uuInHisunitnr).lisInstructions.FindWeight(3, -1, -1, -1, -1, -1)

            ' Total points used by each HQ in this run is the rise in its hex's LIShistory(6)
            ' since the baseline taken when it qualified, logged as 503.
            shqOrganNow = game.Data.MapObj(0).HexObj(game.Data.UnitObj(uuInHisunitnr).X, game.Data.UnitObj(uuInHisunitnr).Y).LIShistory(6) - game.Data.UnitObj(uuInHisunitnr).tempLisStartHistory
            AddPLog("SHQ " & game.Data.UnitObj(uuInHisunitnr).Name & " total Logistical Points use is " & shqOrganNow.ToString & ".")

            game.Data.UnitObj(uuInHisunitnr).AddLog(503, 1, 0, shqOrganNow)
        Next i

        ' The log name depends on freeOfCost. Only charged runs rebuild the network afterwards
        ' through LIS_SetNetwork.
        If freeOfCost = False Then
            WritePLog("LIS_UnitSupply_Log")
        End If


        If freeOfCost = True Then
            WritePLog("LIS_UnitSupply_Free_Log")
        End If
        If freeOfCost = False Then
            LIS_SetNetwork(True, False, -1)
        End If

        ' Path lists are dropped here, but tempCoords stay on the units until the next run clears
        ' them.
        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).tempComplexCoords = Nothing
        Next


    End Sub

    ''' <summary>
    ''' Fills tempRequestItems and tempMaxItems with what each unit lacks compared with its
    ''' predefined template, ready for LIS_UnitSupply. underUnr limits the work to that unit and
    ''' units in its HQ chain, and makeLogs turns the request logs on or off. Every unit's two lists
    ''' are reset first, so a unit failing any check ends with empty lists.
    ''' </summary>
    Public Sub LIS_UnitAutoReinforceSetTempLists(Optional ByVal underUnr As Integer = -1, Optional makeLogs As Boolean = True)
        Dim i As Integer
        Dim conditionValid As Boolean
        Dim hisunit As Integer

        Dim uuSF As Integer
        Dim uuSFType As Integer
        Dim uuSFTypeReinforcement As Integer
        Dim uuSFTypeReinforcement2 As Integer
        Dim uuSFQty As Integer
        Dim uuPreDef As Integer
        Dim j As Integer
        Dim qlist As SimpleList
        Dim qlist2 As SimpleList
        Dim rlist As SimpleList

        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).tempRequestItems = New SimpleList
            game.Data.UnitObj(i).tempMaxItems = New SimpleList
            ' Only the current side's non-predefined units with valid auto-reinforce rules
            ' qualify, and battlegroups are excluded.
            If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 And game.HandyFunctionsObj.LIS_AutoReinforceRulesValid(i) = True And game.HandyFunctionsObj.CheckIsBattlegroup(i) = False Then
                conditionValid = True
                If underUnr > -1 Then
                    If underUnr = i Then
                        conditionValid = True
                    ElseIf game.HandyFunctionsObj.IsUnitInHQChain(i, underUnr) = False Then
                        conditionValid = False
                    End If
                End If

                If conditionValid = True Then
                    hisunit = game.Data.UnitObj(i).Historical
                    If hisunit > -1 Then
                        ' The first subpart of the unit's historical entry leads through GetPreDef
                        ' to the template unit. Without a template (-1), every list below stays
                        ' empty.
                        uuSF = game.Data.HistoricalUnitObj(hisunit).SubParts(0)
                        uuPreDef = game.HandyFunctionsObj.GetPreDef(uuSF)
                        Dim uuHQ As Integer
                        uuHQ = -1

                        ' The log target starts at the direct HQ. If that HQ's historical type is
                        ' below 8 and it has its own HQ, the target climbs exactly one level, and
                        ' is dropped if that one is also below 8. An HQ below 8 with no parent
                        ' stays the target.
                        If game.Data.UnitObj(i).HQ > -1 Then
                            uuHQ = game.Data.UnitObj(i).HQ
                        End If

                        If uuHQ > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(uuHQ).Historical).Type < 8 Then
                                If game.Data.UnitObj(uuHQ).HQ > -1 Then
                                    uuHQ = game.Data.UnitObj(uuHQ).HQ
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(uuHQ).Historical).Type < 8 Then
                                        uuHQ = -1
                                    End If
                                End If
                            End If
                        End If


                        qlist2 = New SimpleList
                        qlist = New SimpleList
                        ' qlist2 holds the template quantities by primary ReinforcementType,
                        ' scaled by the unit's SOReplacementPercent; for example, 10 at 80% gives
                        ' 8. qlist holds the same entries plus each ReinforcementType2 entry at
                        ' the same quantity.
                        If uuPreDef > -1 Then
                            For uuSF = 0 To game.Data.UnitObj(uuPreDef).SFCount
                                uuSFQty = game.Data.UnitObj(uuPreDef).SFList(uuSF)
                                uuSFType = game.Data.SFObj(uuSFQty).Type
                                uuSFTypeReinforcement = game.Data.SFTypeObj(uuSFType).ReinforcementType
                                uuSFTypeReinforcement2 = game.Data.SFTypeObj(uuSFType).ReinforcementType2
                                uuSFQty = game.Data.SFObj(uuSFQty).Qty
                                uuSFQty = CInt(uuSFQty * game.Data.UnitObj(i).SOReplacementPercent / 100)

                                If uuSFTypeReinforcement > -1 And uuSFQty > 0 Then
                                    qlist2.AddWeight(uuSFTypeReinforcement, uuSFQty)
                                End If

                                If uuSFTypeReinforcement > -1 And uuSFQty > 0 Then
                                    qlist.AddWeight(uuSFTypeReinforcement, uuSFQty)
                                End If

                                If uuSFTypeReinforcement2 > -1 And uuSFQty > 0 Then
                                    qlist.AddWeight(uuSFTypeReinforcement2, uuSFQty)
                                End If

                            Next
                        End If
                        rlist = New SimpleList
                        If uuPreDef > -1 Then
                            ' rlist counts what the unit has now, by primary ReinforcementType
                            ' only and unscaled.
                            For uuSF = 0 To game.Data.UnitObj(i).SFCount
                                uuSFQty = game.Data.UnitObj(i).SFList(uuSF)
                                uuSFType = game.Data.SFObj(uuSFQty).Type
                                uuSFTypeReinforcement = game.Data.SFTypeObj(uuSFType).ReinforcementType
                                uuSFQty = game.Data.SFObj(uuSFQty).Qty

                                If uuSFTypeReinforcement > -1 And uuSFQty > 0 Then
                                    rlist.AddWeight(uuSFTypeReinforcement, uuSFQty)
                                End If


                            Next
                        End If

                        ' Subtracting and dropping entries of 0 or lower leaves the shortfall: a
                        ' template of 8 with 5 present gives a request of 3, and a surplus gives
                        ' no entry. Second-type entries in qlist shrink only when rlist holds the
                        ' same type id.
                        qlist2.RemoveWeight(rlist)
                        qlist.RemoveWeight(rlist)

                        qlist.removeWeight0orLower()
                        qlist2.removeWeight0orLower()

                        ' A non-empty shortfall becomes the request list, with log 1 on the unit
                        ' and log 11 on the chosen HQ for each item.
                        If qlist2.Counter > -1 Then
                            game.Data.UnitObj(i).tempRequestItems = qlist2
                            For j = 0 To qlist2.Counter
                                If makeLogs Then
                                    game.Data.UnitObj(i).AddLog(1, qlist2.Id(j), 0, qlist2.Weight(j))
                                    If uuHQ > -1 Then
                                        game.Data.UnitObj(uuHQ).AddLog(11, qlist2.Id(j), 0, qlist2.Weight(j))
                                    End If

                                End If

                            Next j
                        End If
                        ' tempMaxItems is taken only when qlist has three or more entries (Counter
                        ' above 1); otherwise it remains the empty list set at the start.
                        If qlist.Counter > 1 Then
                            game.Data.UnitObj(i).tempMaxItems = qlist
                        End If

                    End If 'unit is in historical
                End If ' conditiovalid
            End If 'unit of current player , not predefunit, auto reinforce on
        Next i 'unit loop
    End Sub
#End Region

#End Region

End Class
