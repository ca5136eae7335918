' Moves supply and fuel for the regime whose turn it is between supply sources, supply bases,
' units and the map, with the five Boolean flags choosing which kind of transfer a call performs.
' DoSupplyBaseSystem first clamps or resets per-turn counters. It then gathers every owned hex
' that holds a supply base or source and runs ten phases. In each phase every active location
' pathfinds outward and gives each reachable target a growing cumulative share of its need, scaled
' down by path cost. Deliveries change unit and location stocks, write supply log entries and,
' when contested supplies are on, add traffic to hex sides and rerun pathfinding. A call with
' finalMode set only drains and removes locations, and an optional statistics pass appends totals
' to a string list at the end.
Imports System.Math
Partial Public Class ProcessingClass
    ''' <summary>
    ''' The mode flags are tested in If/ElseIf chains throughout. When several are set, the first
    ''' matching branch of each chain decides the amount and the bookkeeping. The amount chains test
    ''' deplete, source, build-up, evacuate in that order. The delivery chains test deplete, source,
    ''' evacuate, build-up. In deplete and source mode the targets are units, indexed by unit
    ''' number. In build-up and evacuate mode the targets are locations, indexed by location number.
    ''' </summary>
    Public Sub DoSupplyBaseSystem(ByVal depleteMode As Boolean, ByVal buildUpMode As Boolean, ByVal evacuateMode As Boolean, ByVal finalMode As Boolean, ByVal supplySourceMode As Boolean)
        Dim count2 As Integer
        Dim count3 As Integer
        Dim j As Integer
        Dim n2 As Integer
        Dim n3 As Integer
        Dim loopname As Integer
        Dim KG As Integer
        Dim CheckNr As Integer
        Dim Pass As Integer
        Dim temploc As Integer
        Dim BaseMapID As Integer
        Dim i As Integer
        Dim x As Integer
        Dim k As Integer
        Dim y As Integer
        Dim Counter3 As Integer
        Dim l2 As Integer
        Dim simplelist As SimpleList
        Dim l As Integer
        Dim item As Integer
        Dim iPlayerList As Integer
        Dim itemID As Integer
        Dim itemworld As Integer
        Dim loopcount As Integer
        Dim maxcount As Integer
        Dim itemlow As Integer
        Dim itemtop As Integer
        Dim itemroll As Integer
        Dim j2 As Integer
        Dim s2 As Integer
        Dim PathList As CoordList
        Dim tempname As String
        Dim simplelist2 As SimpleList
        Dim totalfuel As Integer
        Dim totalfuelrequested As Integer
        Dim totalsupply As Integer
        Dim totalsupplyrequested As Integer
        Dim FoundChild As Boolean
        Dim tempvar As Integer
        Dim tempvar2 As Integer
        Dim tempvar3 As Integer
        Dim tempvar4 As Integer
        Dim distance As Integer
        Dim tempvar5 As Integer
        Dim tempvar6 As Integer
        Dim currentspeed As Integer
        Dim AnnihiliationGiven As [Boolean]
        Dim tempdataX(250) As Coordinate
        ' The per-target arrays below are indexed sometimes by unit number and sometimes by
        ' location number. Sizing them from the larger of the two counters lets either kind of
        ' index fit. For example, 40 units and 300 locations give arrays of 302 entries, indexes 0
        ' to 301.
        maxcount = System.Math.Max(game.Data.UnitCounter, game.Data.LocCounter)
        Dim StartCount As Integer
        Dim TempCount As Integer
        Dim FuelCount As Integer
        Dim supplygiven(maxcount + 1) As Integer
        Dim supplyMaxNeed(maxcount + 1) As Integer
        Dim supplyReq(maxcount + 1) As Integer
        Dim supplyout(maxcount + 1) As Integer
        Dim fuelgiven(maxcount + 1) As Integer
        Dim fuelMaxNeed(maxcount + 1) As Integer
        Dim fuelReq(maxcount + 1) As Integer
        Dim fuelout(maxcount + 1) As Integer
        Dim BinaryMode(maxcount + 1) As Integer
        Dim supplybaseout(maxcount + 1) As Integer
        Dim fuelbaseout(maxcount + 1) As Integer
        Dim supplybasein(maxcount + 1) As Integer
        Dim fuelbasein(maxcount + 1) As Integer
        Dim current As Integer
        Dim Found As Boolean
        Dim loctype As Integer
        Dim tempcheck As Boolean
        Dim basemode As Integer
        Dim ApplyPathTraffic1 As Boolean
        Dim i2 As Integer
        Dim ThisActive As Boolean
        Dim sourcetype As Integer
        Dim dist As Integer
        Dim LogText As String
        Dim LogText2 As String
        Dim ThisSingleFuel As Integer
        Dim ThisSingleSupply As Integer
        Dim CheckCounter As Integer
        Dim CheckFlag As [Boolean]
        Dim tempcoord As Coordinate
        Dim BackPath As CoordList
        Dim Counter2 As Integer
        Dim Rprob As Integer
        Dim ranobject As System.Random
        Dim ranval As Integer
        Dim LogText3 As String
        Dim LogText4 As String
        Dim Found2 As Boolean
        Dim pCurrent As Coordinate
        Dim tempcoord2 As Coordinate
        Dim unitid As Integer
        ' In deplete mode, every placed unit of the current regime (X above -1, PreDef -1) has its
        ' stocks trimmed to capacity before any deliveries, so later needs start from a stock that
        ' is never above its ceiling.
        If depleteMode = True Then
            For l2 = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(l2).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(l2).PreDef = -1 And game.Data.UnitObj(l2).X > -1 Then

                        ' Fuel is cut down to UnitMaximumFuelReserve. For example, a reserve of
                        ' 200 with Fuel 260 leaves 200, while Fuel 150 is left unchanged.
                        tempvar = game.HandyFunctionsObj.UnitMaximumFuelReserve(l2)
                        If game.Data.UnitObj(l2).Fuel > tempvar Then
                            game.Data.UnitObj(l2).Fuel = tempvar
                        End If
                        ' The supply ceiling is the unit's store plus one round of its use, as
                        ' returned by the two helper calls with the -1 argument.
                        tempvar = game.HandyFunctionsObj.UnitSupplyStore(l2, -1) + game.HandyFunctionsObj.UnitSupplyUse(l2, False, -1)
                        If game.Data.UnitObj(l2).Supply > tempvar Then
                            game.Data.UnitObj(l2).Supply = tempvar
                        End If

                    End If
                End If
            Next
        End If
        ' Final processing including scrapping depowered supply bases
        If finalMode = True Then

            For i = 0 To game.Data.MapObj(0).MapWidth
                For k = 0 To game.Data.MapObj(0).MapHeight
                    If game.Data.MapObj(0).HexObj(i, k).Location2 > -1 And game.Data.MapObj(0).HexObj(i, k).Regime = game.Data.Turn Then
                        Found = False
                        ' A supply source is removed only when it received nothing this turn and
                        ' holds nothing: supplyIn, fuelIn, supply and fuel must all be zero or
                        ' below. Because supplyIn and fuelIn are not reset for sources in deplete
                        ' mode, they still reflect what earlier passes recorded.
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(i, k).Location2).Type).isSupplySource = True Then
                            l = game.Data.MapObj(0).HexObj(i, k).Location2
                            If game.Data.LocObj(l).supplyIn <= 0 And game.Data.LocObj(l).fuelIn <= 0 Then
                                If game.Data.LocObj(l).supply <= 0 And game.Data.LocObj(l).fuel <= 0 Then
                                    Found = True
                                End If
                            End If
                        ElseIf game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(i, k).Location2).Type).isSupplyBase = True Then

                            tempcheck = False

                            ' The base's supplyBaseMode drives three separate rules below. Mode 5
                            ' destroys stock, mode 2 can switch to mode 1, and modes 4 and 5 allow
                            ' removal. basemode keeps the value read here, so the removal test
                            ' uses the mode from before any switch.
                            tempvar = game.Data.LocObj(game.Data.MapObj(0).HexObj(i, k).Location2).supplyBaseMode
                            basemode = tempvar
                            l = game.Data.MapObj(0).HexObj(i, k).Location2
                            loctype = game.Data.LocObj(l).Type

                            ' Mode 5 destroys at most maxDestroy percent of the type's capacity
                            ' per call, separately for supply and fuel, and adds the destroyed
                            ' amount to supplyDestroyed and fuelDestroyed. For example, maxSupply
                            ' 1000 and maxDestroy 25 allow 250. A base holding 180 loses all 180,
                            ' and one holding 600 keeps 350.
                            If tempvar = 5 Then
                                StartCount = game.Data.LocObj(l).supply
                                TempCount = CInt(game.Data.LocTypeObj(loctype).maxSupply * game.Data.LocTypeObj(loctype).maxDestroy / 100)
                                If TempCount < StartCount Then
                                    StartCount = TempCount
                                End If
                                game.Data.LocObj(l).supplyDestroyed += StartCount
                                game.Data.LocObj(l).supply -= StartCount
                                StartCount = game.Data.LocObj(l).fuel
                                TempCount = CInt(game.Data.LocTypeObj(loctype).maxFuel * game.Data.LocTypeObj(loctype).maxDestroy / 100)
                                If TempCount < StartCount Then
                                    StartCount = TempCount
                                End If
                                game.Data.LocObj(l).fuelDestroyed += StartCount
                                game.Data.LocObj(l).fuel -= StartCount
                            End If

                            ' A base in mode 2 that is full on both supply and fuel is switched to
                            ' mode 1, unless supplyBaseFixed is 1 or more. A base short on either
                            ' stock stays in mode 2.
                            If tempvar = 2 And game.Data.LocObj(l).supply >= game.Data.LocTypeObj(loctype).maxSupply And game.Data.LocObj(l).fuel >= game.Data.LocTypeObj(loctype).maxFuel Then
                                If game.Data.LocObj(game.Data.MapObj(0).HexObj(i, k).Location2).supplyBaseFixed < 1 Then
                                    game.Data.LocObj(game.Data.MapObj(0).HexObj(i, k).Location2).supplyBaseMode = 1
                                End If
                            End If

                            ' The logistical level scales with fill as Floor(Logistical * stock /
                            ' capacity). Example: Logistical 10, supply 150 and maxSupply 1000
                            ' give 1. This runs after the mode-5 destruction above, so a base can
                            ' be emptied and scrapped in the same call. A capacity of zero counts
                            ' as empty.
                            tempvar = 0
                            tempvar2 = 0
                            If game.Data.LocTypeObj(loctype).maxSupply > 0 Then tempvar = CInt(Floor(game.Data.LocTypeObj(loctype).Logistical * game.Data.LocObj(l).supply / game.Data.LocTypeObj(loctype).maxSupply))
                            If game.Data.LocTypeObj(loctype).maxFuel > 0 Then tempvar2 = CInt(Floor(game.Data.LocTypeObj(loctype).Logistical * game.Data.LocObj(l).fuel / game.Data.LocTypeObj(loctype).maxFuel))
                            ' The base is removed only when both scaled levels have dropped to
                            ' zero and the mode read earlier was 4 or 5. A mode-2 or mode-3 base
                            ' is therefore kept even when empty.
                            If tempvar <= 0 And tempvar2 <= 0 And (basemode = 4 Or basemode = 5) Then
                                Found = True
                            End If
                        End If
                        If Found = True Then
                            ' l is set in both branches that can raise Found, so it always names
                            ' the location found on this hex.
                            game.Data.RemoveLoc(l)
                        End If
                    End If
                Next
            Next


            ' Final mode ends the call here, so none of the phase logic or statistics below runs
            ' for it.
            Exit Sub
        End If
        ' A negative UnitCounter means there are no units, and the method returns before
        ' allocating any lists.
        If game.Data.UnitCounter < 0 Then Exit Sub

        Dim contestedSupplies As [Boolean] = False
        ' Contested supplies need RuleVar(459) above zero and Product at least 6. When on, the
        ' flag is passed to every MakeMovePrediction2 call, and it enables the traffic bookkeeping
        ' after each delivery.
        If game.Data.RuleVar(459) > 0 And game.Data.Product >= 6 Then contestedSupplies = True

        ' In deplete mode the per-turn base-delivery tallies of every unit are cleared, for all
        ' regimes, before the phases add to them again.
        If depleteMode = True Then
            For l2 = 0 To game.Data.UnitCounter
                game.Data.UnitObj(l2).supplyBaseSupplyIn = 0
                game.Data.UnitObj(l2).supplyBaseFuelIn = 0
            Next

            ' Counters are cleared only for locations whose hex belongs to the current regime.
            ' Another regime's figures are left as they were.
            For l2 = 0 To game.Data.LocCounter
                If game.Data.MapObj(0).HexObj(game.Data.LocObj(l2).X, game.Data.LocObj(l2).Y).Regime = game.Data.Turn Then
                    game.Data.LocObj(l2).supplyEvacuated = 0
                    game.Data.LocObj(l2).supplyDestroyed = 0
                    game.Data.LocObj(l2).supplyOutUnits = 0
                    game.Data.LocObj(l2).fuelOutUnits = 0
                    ' Sources keep their supplyIn and fuelIn. Only bases have them cleared, so the
                    ' final-mode removal test for sources sees incoming amounts that this reset
                    ' did not wipe.
                    If game.Data.LocTypeObj(game.Data.LocObj(l2).Type).isSupplySource = False Then
                        game.Data.LocObj(l2).supplyIn = 0
                        game.Data.LocObj(l2).fuelIn = 0
                    End If
                    game.Data.LocObj(l2).supplyReq = 0
                    game.Data.LocObj(l2).fuelReq = 0
                    game.Data.LocObj(l2).fuelEvacuated = 0
                    game.Data.LocObj(l2).fuelDestroyed = 0
                    game.Data.LocObj(l2).fuelOutUnits = 0
                End If
            Next

        End If

        ' The tracking arrays start at zero when allocated, so these loops only restate that
        ' state. supplygiven and supplyMaxNeed are covered up to both counters.
        For l2 = 0 To game.Data.UnitCounter
            supplygiven(l2) = 0
            supplyMaxNeed(l2) = 0

        Next
        For l2 = 0 To game.Data.LocCounter
            supplygiven(l2) = 0
            supplyMaxNeed(l2) = 0
            supplyout(l2) = 0
            supplyReq(l2) = 0

        Next


        ' In source mode each owned supply source has all its outgoing, requested, evacuated,
        ' destroyed and excess counters cleared, so its figures describe this call only.
        If supplySourceMode = True Then
            For l2 = 0 To game.Data.LocCounter
                supplyReq(l2) = 0
                If game.Data.MapObj(0).HexObj(game.Data.LocObj(l2).X, game.Data.LocObj(l2).Y).Regime = game.Data.Turn Then
                    If game.Data.LocTypeObj(game.Data.LocObj(l2).Type).isSupplySource = True Then
                        game.Data.LocObj(l2).supplyEvacuated = 0
                        game.Data.LocObj(l2).supplyDestroyed = 0
                        game.Data.LocObj(l2).supplyOutUnits = 0
                        game.Data.LocObj(l2).fuelOutUnits = 0
                        game.Data.LocObj(l2).supplyReq = 0
                        game.Data.LocObj(l2).fuelReq = 0
                        game.Data.LocObj(l2).fuelEvacuated = 0
                        game.Data.LocObj(l2).fuelDestroyed = 0
                        game.Data.LocObj(l2).fuelOutUnits = 0
                        game.Data.LocObj(l2).supplyOutBases = 0
                        game.Data.LocObj(l2).fuelOutBases = 0
                        game.Data.LocObj(l2).fuelExcess = 0
                        game.Data.LocObj(l2).supplyExcess = 0
                    End If
                End If
            Next

            ' When RuleVar(322) equals 1, Reserve is zeroed for every unit, whatever its regime.
            For l2 = 0 To game.Data.UnitCounter
                If game.Data.RuleVar(322) = 1 Then
                    game.Data.UnitObj(l2).Reserve = 0

                End If

                ' Requests and the supply route markers of the current regime's units are cleared.
                ' supplyX and supplyY go back to -1, which the delivery code later reads as "no
                ' route recorded yet".
                If game.Data.UnitObj(l2).Regime = game.Data.Turn Then
                    game.Data.UnitObj(l2).SupplyInReq = 0
                    game.Data.UnitObj(l2).FuelRequested = 0
                    game.Data.UnitObj(l2).supplyX = -1
                    game.Data.UnitObj(l2).supplyY = -1

                End If

                ' For the regime's units with PreDef -1, units not flagged UnitIsGiven have
                ' SupplyConsume cleared, unless RuleVar(434) is 1 or more. Given units instead
                ' have their received supply and fuel tallies cleared.
                If game.Data.UnitObj(l2).Regime = game.Data.Turn And game.Data.UnitObj(l2).PreDef = -1 Then
                    If game.Data.UnitObj(l2).UnitIsGiven = False Then
                        If game.Data.RuleVar(434) < 1 Then
                            game.Data.UnitObj(l2).SupplyConsume = 0
                        End If
                    Else
                        game.Data.UnitObj(l2).SupplyIn = 0
                        game.Data.UnitObj(l2).FuelReceived = 0
                    End If

                End If


            Next
        End If


        ' Ten phases. Each target's allowance grows by a tenth of its computed amount per phase,
        ' so by the last phase it can reach the whole amount.
        loopcount = 10

        Dim firstpass As [Boolean] = True

        ' Every owned hex holding a supply base or source is listed once. The Id is i * 1000 + k,
        ' so hex (12, 7) gets 12007, and Data1 and Data2 keep the coordinates for the phase loop.
        simplelist = New SimpleList
        For i = 0 To game.Data.MapObj(0).MapWidth
            For k = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(i, k).Location2 > -1 And game.Data.MapObj(0).HexObj(i, k).Regime = game.Data.Turn Then
                    If (game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(i, k).Location2).Type).isSupplyBase = True Or game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(i, k).Location2).Type).isSupplySource = True) Then
                        simplelist.Add(i * 1000 + k, 0, i, k, 0, 0, 0, True, False)
                    End If
                End If
            Next
        Next



        ' Each phase reorders the location list with ReverseSort before walking it. Changing the
        ' Weight values below therefore changes the order in which locations serve targets in the
        ' next phase.
        For i2 = 1 To loopcount
            simplelist.ReverseSort()
            tempvar = tempvar
            ' ApplyPathTraffic1 is cleared at the start of each phase and set after the first
            ' active location is handled. The request totals below are therefore added only for
            ' the first active location in phase 1, so each target is counted once.
            ApplyPathTraffic1 = False


            For item = 0 To simplelist.Counter
                i = simplelist.Data1(item)
                k = simplelist.Data2(item)


                ThisActive = False

                ' Which locations act depends on the flags. A base in mode 3 acts in deplete mode,
                ' mode 2 in build-up mode and mode 4 in evacuate mode. A supply source acts in
                ' source mode. Any other pairing leaves ThisActive False and the location is
                ' skipped.
                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(i, k).Location2).Type).isSupplyBase = True Then
                    tempvar = game.Data.LocObj(game.Data.MapObj(0).HexObj(i, k).Location2).supplyBaseMode
                    If tempvar = 3 And depleteMode = True Then
                        ThisActive = True
                    End If
                    If tempvar = 2 And buildUpMode = True Then
                        ThisActive = True
                    End If
                    If tempvar = 4 And evacuateMode = True Then
                        ThisActive = True
                    End If
                End If

                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(i, k).Location2).Type).isSupplySource = True Then
                    If supplySourceMode = True Then
                        ThisActive = True
                    End If
                End If

                If ThisActive = True Then
                    ' Every active entry except the one at position 0 gains one Weight per phase,
                    ' and that weight feeds the ReverseSort at the top of the next phase.
                    If item <> 0 Then
                        simplelist.Weight(item) += 1
                    End If
                    l = game.Data.MapObj(0).HexObj(i, k).Location2
                    sourcetype = game.Data.LocObj(l).Type

                    ' The target list and the needs are built only in phase 1. Later phases reuse
                    ' simplelist2 and the arrays as they stand, so needs are not recomputed after
                    ' deliveries.
                    If i2 = 1 Then
                        simplelist2 = New SimpleList
                        For l2 = 0 To game.Data.UnitCounter

                            If InStr(game.Data.UnitObj(l2).Name, "KG Engel") > 0 Or InStr(game.Data.UnitObj(l2).Name, "326. Vo") > 0 Then
                                l2 = l2
                            End If
                            ' A unit is a target only if it is not given, is placed on the map (X
                            ' above -1), has PreDef at most -1 and belongs to the current regime.
                            If game.Data.UnitObj(l2).UnitIsGiven = False And game.Data.UnitObj(l2).X > -1 And game.Data.UnitObj(l2).PreDef <= -1 Then
                                If game.Data.UnitObj(l2).Regime = game.Data.Turn Then
                                    If depleteMode = True Then
                                        simplelist2.Add(l2, 1, 0, 0, 0, 0, 0, True, False)
                                        ' supplyMaxNeed keeps the largest need seen for the unit.
                                        ' Since the need is computed only in phase 1, the value
                                        ' stays fixed for all ten phases.
                                        StartCount = game.HandyFunctionsObj.UnitSupplyNeed(l2, True, True)
                                        If StartCount > supplyMaxNeed(l2) Then
                                            supplyMaxNeed(l2) = StartCount
                                        End If
                                        If ApplyPathTraffic1 = False Then
                                            totalsupplyrequested += supplyMaxNeed(l2)
                                        End If

                                        ' The fuel need is the gap to UnitMaximumFuelReserve,
                                        ' floored at zero. For example, a reserve of 200 with Fuel
                                        ' 150 gives 50, and Fuel 250 gives 0.
                                        FuelCount = System.Math.Max(0, game.HandyFunctionsObj.UnitMaximumFuelReserve(l2) - game.Data.UnitObj(l2).Fuel)
                                        If FuelCount > fuelMaxNeed(l2) Then
                                            fuelMaxNeed(l2) = FuelCount
                                        End If
                                        If ApplyPathTraffic1 = False Then
                                            totalfuelrequested += fuelMaxNeed(l2)
                                        End If
                                    ElseIf supplySourceMode = True Then
                                        simplelist2.Add(l2, 1, 0, 0, 0, 0, 0, True, False)
                                        StartCount = game.HandyFunctionsObj.UnitSupplyNeed(l2, True, True)
                                        If StartCount > supplyMaxNeed(l2) Then
                                            supplyMaxNeed(l2) = StartCount
                                        End If
                                        ' In source mode the need is also stored on the unit as
                                        ' SupplyInReq, and below as FuelRequested.
                                        game.Data.UnitObj(l2).SupplyInReq = supplyMaxNeed(l2)
                                        If ApplyPathTraffic1 = False Then
                                            totalsupplyrequested += supplyMaxNeed(l2)
                                        End If


                                        FuelCount = System.Math.Max(0, game.HandyFunctionsObj.UnitMaximumFuelReserve(l2) - game.Data.UnitObj(l2).Fuel)
                                        If FuelCount > fuelMaxNeed(l2) Then
                                            fuelMaxNeed(l2) = FuelCount
                                        End If
                                        game.Data.UnitObj(l2).FuelRequested = fuelMaxNeed(l2)
                                        If ApplyPathTraffic1 = False Then
                                            totalfuelrequested += fuelMaxNeed(l2)
                                        End If

                                    End If
                                End If
                            End If
                        Next
                        ' In build-up and evacuate mode the targets are the regime's supply
                        ' sources. The amounts, however, are computed for the active base l from
                        ' its own type sourcetype, so every source in the list carries the same
                        ' request.
                        For l2 = 0 To game.Data.LocCounter
                            If game.Data.MapObj(0).HexObj(game.Data.LocObj(l2).X, game.Data.LocObj(l2).Y).Regime = game.Data.Turn Then
                                If game.Data.LocTypeObj(game.Data.LocObj(l2).Type).isSupplySource = True Then
                                    If buildUpMode = True Then
                                        simplelist2.Add(l2, 1, 0, 0, 0, 0, 0, True, False)
                                        ' The base requests its missing supply, capped at
                                        ' maxEvacuate percent of capacity. For example, maxSupply
                                        ' 1000 with supply 700 and maxEvacuate 20 gives min(300,
                                        ' 200) = 200. Fuel follows the same rule with maxFuel.
                                        StartCount = game.Data.LocTypeObj(sourcetype).maxSupply - game.Data.LocObj(l).supply
                                        TempCount = CInt(game.Data.LocTypeObj(sourcetype).maxSupply * game.Data.LocTypeObj(sourcetype).maxEvacuate / 100)
                                        If TempCount < StartCount Then
                                            StartCount = TempCount
                                        End If
                                        If StartCount > supplyReq(l) Then
                                            supplyReq(l) = StartCount
                                        End If
                                        game.Data.LocObj(l).supplyReq = supplyReq(l)
                                        If ApplyPathTraffic1 = False Then
                                            totalsupplyrequested += supplyReq(l)
                                        End If

                                        StartCount = game.Data.LocTypeObj(sourcetype).maxFuel - game.Data.LocObj(l).fuel
                                        TempCount = CInt(game.Data.LocTypeObj(sourcetype).maxFuel * game.Data.LocTypeObj(sourcetype).maxEvacuate / 100)
                                        If TempCount < StartCount Then
                                            StartCount = TempCount
                                        End If
                                        If StartCount > fuelReq(l) Then
                                            fuelReq(l) = StartCount
                                        End If
                                        game.Data.LocObj(l).fuelReq = fuelReq(l)
                                        If ApplyPathTraffic1 = False Then
                                            totalfuelrequested += fuelReq(l)
                                        End If

                                    ElseIf evacuateMode = True Then
                                        simplelist2.Add(l2, 1, 0, 0, 0, 0, 0, True, False)
                                        StartCount = game.Data.LocTypeObj(sourcetype).maxSupply - game.Data.LocObj(l).supply
                                        TempCount = CInt(game.Data.LocTypeObj(sourcetype).maxSupply * game.Data.LocTypeObj(sourcetype).maxEvacuate / 100)
                                        If TempCount < StartCount Then
                                            StartCount = TempCount
                                        End If
                                        If StartCount > supplyReq(l) Then
                                            supplyReq(l) = StartCount
                                        End If

                                        If ApplyPathTraffic1 = False Then
                                            totalsupplyrequested += Max(0, StartCount)
                                        End If

                                        StartCount = game.Data.LocTypeObj(sourcetype).maxFuel - game.Data.LocObj(l).fuel
                                        TempCount = CInt(game.Data.LocTypeObj(sourcetype).maxFuel * game.Data.LocTypeObj(sourcetype).maxEvacuate / 100)
                                        If TempCount < StartCount Then
                                            StartCount = TempCount
                                        End If
                                        If StartCount > fuelReq(l) Then
                                            fuelReq(l) = StartCount
                                        End If

                                        If ApplyPathTraffic1 = False Then
                                            totalfuelrequested += fuelReq(l)
                                        End If

                                    End If

                                End If
                            End If
                        Next
                    End If

                    ' Pathfinding and delivery run only when there is at least one target. With an
                    ' empty list the location does nothing but still sets ApplyPathTraffic1.
                    If simplelist2.Counter > -1 Then

                        ' RuleVar(99) is passed to every MakeMovePrediction2 call as the movement
                        ' speed argument.
                        currentspeed = CInt(game.Data.RuleVar(99))
                        ' When RuleVar(455) is positive, MakeFuzzyOwner is called with True and
                        ' the resulting map-0 Regime of each hex is copied into TempValue2.
                        ' MakeFuzzyOwner is then called again with False. The blocking check below
                        ' compares path hexes against this copy.
                        If game.Data.RuleVar(455) > 0 Then
                            game.HandyFunctionsObj.MakeFuzzyOwner(True, False, game.Data.Turn)
                            For x = 0 To game.Data.MapObj(BaseMapID).MapWidth
                                For y = 0 To game.Data.MapObj(BaseMapID).MapHeight
                                    game.EditObj.TempValue2(BaseMapID).Value(x, y) = game.Data.MapObj(0).HexObj(x, y).Regime
                                Next
                            Next

                            game.HandyFunctionsObj.MakeFuzzyOwner(False, False, game.Data.Turn)
                        End If

                        ' The reach limit is RuleVar(3). In deplete mode it is replaced by the
                        ' supplyRange of the active base's type, so each base type can have its
                        ' own reach.
                        dist = CInt(game.Data.RuleVar(3))
                        If depleteMode = True Then
                            dist = game.Data.LocTypeObj(sourcetype).supplyRange

                        End If
                        ' Pathfinding runs from the active location. The two variants differ only
                        ' in the Boolean after contestedSupplies, which is True only when no
                        ' source, build-up or evacuate flag is set. The distance checks read
                        ' game.EditObj.TempValue and the route walks read TempCameFrom afterwards,
                        ' so this call must come first.
                        If supplySourceMode Or buildUpMode Or evacuateMode Then
                            PathList = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, currentspeed, 99, dist, game.Data.LocObj(l).X, game.Data.LocObj(l).Y, game.Data.LocObj(l).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, contestedSupplies, False, 0, 1.0F, 0, 0, False, 0)
                        Else
                            PathList = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, currentspeed, 99, dist, game.Data.LocObj(l).X, game.Data.LocObj(l).Y, game.Data.LocObj(l).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, contestedSupplies, True, 0, 1.0F, 0, 0, False, 0)
                        End If

                        ' Data2 of each target is set to 1 when its cost in TempValue exceeds
                        ' dist, and to 0 otherwise. The rest of the phase treats 1 as unreachable.
                        For l2 = 0 To simplelist2.Counter
                            If buildUpMode = True Or evacuateMode = True Then
                                If game.EditObj.TempValue(game.Data.LocObj(simplelist2.Id(l2)).Map).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y) > dist Then
                                    simplelist2.Data2(l2) = 1
                                Else
                                    simplelist2.Data2(l2) = 0
                                End If
                            Else
                                If game.EditObj.TempValue(game.Data.UnitObj(simplelist2.Id(l2)).Map).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y) > dist Then
                                    simplelist2.Data2(l2) = 1
                                Else
                                    simplelist2.Data2(l2) = 0
                                End If
                            End If
                        Next
                        ' Each target gets two log texts, one for supply and one for fuel, both
                        ' starting with the phase number. They collect the reasons and amounts
                        ' that reach AddSupplyLog.
                        For l2 = 0 To simplelist2.Counter
                            LogText = "Phase " + i2.ToString + ". "
                            LogText2 = "Phase " + i2.ToString + ". "
                            ' For each reachable target, its route is repeatedly walked back
                            ' through TempCameFrom. The first hex whose recorded owner is not the
                            ' current regime gets FuzzyBlock set to 1, and fuzzy ownership and
                            ' pathfinding are rerun. The loop ends once a route lies wholly in
                            ' owned hexes or no route remains.
                            If game.Data.RuleVar(455) > 0 Then
                                If simplelist2.Data2(l2) = 0 Then
                                    CheckFlag = True
                                    CheckCounter = 0
                                    While CheckFlag = True
                                        CheckCounter += 1
                                        CheckFlag = False
                                        BackPath = New CoordList

                                        If buildUpMode = True Or evacuateMode = True Then
                                            tempcoord.x = game.Data.LocObj(simplelist2.Id(l2)).X
                                            tempcoord.y = game.Data.LocObj(simplelist2.Id(l2)).Y
                                        Else
                                            tempcoord.x = game.Data.UnitObj(simplelist2.Id(l2)).X
                                            tempcoord.y = game.Data.UnitObj(simplelist2.Id(l2)).Y
                                        End If
                                        If tempcoord.x = 41 And tempcoord.y = 27 Then
                                            tempvar = tempvar
                                        End If
                                        tempcoord.onmap = True

                                        ' BackPath is filled from the target toward the source.
                                        ' Walking stops at the first TempCameFrom entry whose
                                        ' onmap is False.
                                        While tempcoord.onmap = True
                                            tempcoord = game.EditObj.TempCameFrom(0).Value(tempcoord.x, tempcoord.y)
                                            If tempcoord.onmap = True Then
                                                BackPath.AddCoord(tempcoord.x, tempcoord.y, 0)
                                            End If
                                        End While
                                        If BackPath.counter > -1 Then
                                            CheckFlag = False
                                            ' Scanning from the last entry checks hexes from the
                                            ' source end first. Only one hex is blocked per pass
                                            ' before the route is recomputed and walked again.
                                            For Counter2 = BackPath.counter To 0 Step -1
                                                If game.EditObj.TempValue2(BaseMapID).Value(BackPath.coord(Counter2).x, BackPath.coord(Counter2).y) <> game.Data.Turn Then
                                                    game.Data.MapObj(0).HexObj(BackPath.coord(Counter2).x, BackPath.coord(Counter2).y).FuzzyBlock = 1
                                                    game.HandyFunctionsObj.MakeFuzzyOwner(False, False, game.Data.Turn)

                                                    If supplySourceMode Or buildUpMode Or evacuateMode Then
                                                        PathList = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, currentspeed, 99, dist, game.Data.LocObj(l).X, game.Data.LocObj(l).Y, game.Data.LocObj(l).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, contestedSupplies, False, 0, 1.0F, 0, 0, False, 0)
                                                    Else
                                                        PathList = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, currentspeed, 99, dist, game.Data.LocObj(l).X, game.Data.LocObj(l).Y, game.Data.LocObj(l).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, contestedSupplies, True, 0, 1.0F, 0, 0, False, 0)
                                                    End If


                                                    CheckFlag = True
                                                    Exit For
                                                End If
                                            Next

                                        End If
                                        ' Once no more hexes need blocking, the target is checked
                                        ' against dist again. If the recomputed route is now too
                                        ' costly, it is marked unreachable and the log records
                                        ' enemy blocking.
                                        If CheckFlag = False Then
                                            If buildUpMode = True Or evacuateMode = True Then
                                                If game.EditObj.TempValue(game.Data.LocObj(simplelist2.Id(l2)).Map).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y) > dist Then
                                                    simplelist2.Data2(l2) = 1
                                                    LogText += "Enemy forces blocking supply path. "
                                                    LogText2 += "Enemy forces blocking supply path. "
                                                End If
                                            Else
                                                If game.EditObj.TempValue(game.Data.UnitObj(simplelist2.Id(l2)).Map).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y) > dist Then
                                                    simplelist2.Data2(l2) = 1
                                                    LogText += "Enemy forces blocking supply path. "
                                                    LogText2 += "Enemy forces blocking supply path. "
                                                End If

                                            End If
                                        End If

                                        ' After 1000 passes the loop gives up and marks the target
                                        ' unreachable, which bounds the cost of the blocking
                                        ' search.
                                        If CheckCounter > 999 Then
                                            CheckFlag = False
                                            simplelist2.Data2(l2) = 1
                                        End If

                                    End While
                                Else
                                    ' This text is only added when RuleVar(455) is on and the
                                    ' target was already beyond dist before any blocking.
                                    LogText += "No supply path possible. "
                                    LogText2 += "No supply path possible. "
                                End If
                            End If
                            If simplelist2.Id(l2) = 1564 Then current = current
                            ' Targets still marked 0 receive deliveries. The Else branch further
                            ' down only logs what was asked.
                            If simplelist2.Data2(l2) = 0 Then

                                current = simplelist2.Id(l2)
                                ' The base amount depends on the mode. Units use their recorded
                                ' maximum need, and build-up uses the base's supplyReq.
                                If depleteMode = True Then
                                    StartCount = supplyMaxNeed(current)
                                ElseIf supplySourceMode = True Then
                                    StartCount = supplyMaxNeed(current)
                                ElseIf buildUpMode = True Then

                                    StartCount = supplyReq(l)
                                ElseIf evacuateMode = True Then
                                    ' An evacuation moves at most maxEvacuate percent of the base
                                    ' type's capacity and never more than the base holds. For
                                    ' example, maxSupply 1000 and maxEvacuate 20 give 200, but a
                                    ' base holding 120 sends 120.
                                    StartCount = CInt(game.Data.LocTypeObj(sourcetype).maxSupply * game.Data.LocTypeObj(sourcetype).maxEvacuate / 100)
                                    If game.Data.LocObj(l).supply < StartCount Then
                                        StartCount = game.Data.LocObj(l).supply
                                    End If

                                End If
                                If current = 124 Then current = current
                                If depleteMode = True Then
                                    FuelCount = fuelMaxNeed(current)
                                ElseIf supplySourceMode = True Then
                                    FuelCount = fuelMaxNeed(current)
                                ElseIf buildUpMode = True Then
                                    FuelCount = fuelReq(l)
                                ElseIf evacuateMode = True Then
                                    FuelCount = CInt(game.Data.LocTypeObj(sourcetype).maxFuel * game.Data.LocTypeObj(sourcetype).maxEvacuate / 100)
                                    If game.Data.LocObj(l).fuel < FuelCount Then
                                        FuelCount = game.Data.LocObj(l).fuel
                                    End If
                                End If

                                ThisSingleSupply = StartCount
                                ThisSingleFuel = FuelCount

                                ' Rprob is set from the target's path cost. The cost is compared
                                ' with dist scaled by RuleVar(51), (52) and (53) over RuleVar(3),
                                ' and each later test that passes overwrites Rprob, giving 75,
                                ' then 50, then 25, then 0 beyond dist. For example, if the three
                                ' ratios were 0.5, 0.7 and 0.9 with dist 100, a cost of 80 would
                                ' give 50.
                                Rprob = 100
                                If buildUpMode = True Or evacuateMode = True Then
                                    If game.EditObj.TempValue(game.Data.LocObj(simplelist2.Id(l2)).Map).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y) > dist * (game.Data.RuleVar(51) / game.Data.RuleVar(3)) Then
                                        Rprob = 75
                                    End If
                                    If game.EditObj.TempValue(game.Data.LocObj(simplelist2.Id(l2)).Map).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y) > dist * (game.Data.RuleVar(52) / game.Data.RuleVar(3)) Then
                                        Rprob = 50
                                    End If
                                    If game.EditObj.TempValue(game.Data.LocObj(simplelist2.Id(l2)).Map).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y) > dist * (game.Data.RuleVar(53) / game.Data.RuleVar(3)) Then
                                        Rprob = 25
                                    End If
                                    If game.EditObj.TempValue(game.Data.LocObj(simplelist2.Id(l2)).Map).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y) > dist Then
                                        Rprob = 0
                                    End If
                                    LogText += "Logistics percentage based on " + game.EditObj.TempValue(game.Data.LocObj(simplelist2.Id(l2)).Map).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y).ToString + " AP distance is " + Rprob.ToString + "%. "
                                    LogText2 += "Logistics percentage based on " + game.EditObj.TempValue(game.Data.LocObj(simplelist2.Id(l2)).Map).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y).ToString + " AP distance is " + Rprob.ToString + "%. "
                                Else
                                    If game.EditObj.TempValue(game.Data.UnitObj(simplelist2.Id(l2)).Map).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y) > dist * (game.Data.RuleVar(51) / game.Data.RuleVar(3)) Then
                                        Rprob = 75
                                    End If
                                    If game.EditObj.TempValue(game.Data.UnitObj(simplelist2.Id(l2)).Map).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y) > dist * (game.Data.RuleVar(52) / game.Data.RuleVar(3)) Then
                                        Rprob = 50
                                    End If
                                    If game.EditObj.TempValue(game.Data.UnitObj(simplelist2.Id(l2)).Map).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y) > dist * (game.Data.RuleVar(53) / game.Data.RuleVar(3)) Then
                                        Rprob = 25
                                    End If
                                    If game.EditObj.TempValue(game.Data.UnitObj(simplelist2.Id(l2)).Map).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y) > dist Then
                                        Rprob = 0
                                    End If
                                    LogText += "Logistics percentage based on " + game.EditObj.TempValue(game.Data.UnitObj(simplelist2.Id(l2)).Map).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y).ToString + " AP distance is " + Rprob.ToString + "%. "
                                    LogText2 += "Logistics percentage based on " + game.EditObj.TempValue(game.Data.UnitObj(simplelist2.Id(l2)).Map).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y).ToString + " AP distance is " + Rprob.ToString + "%. "
                                End If
                                ' When RuleVar(434) is positive, unit targets get their
                                ' standing-order percentage applied. If SOSupReqPercent is at or
                                ' below Rprob, the unit gets 100. Otherwise Rprob becomes
                                ' Floor(100 * Rprob / SOSupReqPercent); for example, Rprob 50 with
                                ' 80 gives 62.
                                If game.Data.RuleVar(434) > 0 And (depleteMode = True Or supplySourceMode = True) Then
                                    If game.Data.UnitObj(current).SOSupReqPercent <= Rprob Then
                                        Rprob = 100
                                    Else
                                        Rprob = CInt(Floor(100 * Rprob / game.Data.UnitObj(current).SOSupReqPercent))
                                    End If
                                End If
                                LogText += "Logistics percentage after Standing Order modifier is " + Rprob.ToString + "%. "
                                LogText2 += "Logistics percentage after Standing Order modifier is " + Rprob.ToString + "%. "

                                ' Supply is scaled by the percentage here, before the per-phase
                                ' share is taken. For example, a need of 90 at 62 percent becomes
                                ' Floor(55.8) = 55.
                                StartCount = CInt(Int(Floor(StartCount * Rprob / 100)))
                                ' When RuleVar(489) is positive in source mode, fuel is either
                                ' delivered in full or withheld for partly reachable units. The
                                ' choice is made once per unit in phase 1 and kept in BinaryMode
                                ' for later phases. Rprob of 100 or below 1 stores -1, which falls
                                ' back to plain percentage scaling.
                                If game.Data.RuleVar(489) > 0 And supplySourceMode = True And FuelCount > 0 Then
                                    If i2 = 1 Then
                                        If Rprob >= 100 Or Rprob < 1 Then
                                            BinaryMode(current) = -1
                                        Else
                                            ' The generator is seeded from the unit number, GameID
                                            ' divided by 10000 and the round, so the same unit
                                            ' gets the same roll each time for a given game and
                                            ' round. A roll below Rprob gives full fuel (100), and
                                            ' anything else gives none (0).
                                            ranobject = New System.Random(current * CInt(game.Data.GameID / 10000) * game.Data.Round)
                                            ranval = ranobject.Next(0, 100)
                                            If ranval < Rprob Then
                                                BinaryMode(current) = 100
                                                LogText2 += "Binary fuel delivery rule roll succesfull. "
                                            Else
                                                LogText2 += "Binary fuel delivery rule roll failed. "
                                                BinaryMode(current) = 0
                                            End If
                                        End If
                                    Else
                                        If BinaryMode(current) = 0 Then
                                            BaseMapID = BaseMapID
                                        End If
                                    End If
                                    If BinaryMode(current) = -1 Then
                                        FuelCount = CInt(Int(Floor(FuelCount * Rprob / 100)))
                                    Else
                                        FuelCount = CInt(Int(Floor(FuelCount * BinaryMode(current) / 100)))
                                    End If
                                Else
                                    FuelCount = CInt(Int(Floor(FuelCount * Rprob / 100)))
                                End If


                                ' Each amount becomes a cumulative share, Ceiling(amount * phase /
                                ' 10), minus what this target or location has already received or
                                ' sent. For example, a need of 95 in phase 3 gives Ceiling(28.5) =
                                ' 29; if 19 was already given, 10 is offered now.
                                If depleteMode = True Then
                                    StartCount = CInt(Ceiling(StartCount * i2 / loopcount)) - supplygiven(current)
                                ElseIf supplySourceMode = True Then
                                    StartCount = CInt(Ceiling(StartCount * i2 / loopcount)) - supplygiven(current)

                                ElseIf buildUpMode = True Then
                                    StartCount = CInt(Ceiling(StartCount * i2 / loopcount)) - supplyout(l)
                                ElseIf evacuateMode = True Then
                                    StartCount = CInt(Ceiling(StartCount * i2 / loopcount)) - supplyout(l)
                                End If

                                If depleteMode = True Then
                                    FuelCount = CInt(Ceiling(FuelCount * i2 / loopcount)) - fuelgiven(current)
                                ElseIf supplySourceMode = True Then
                                    FuelCount = CInt(Ceiling(FuelCount * i2 / loopcount)) - fuelgiven(current)
                                ElseIf buildUpMode = True Then
                                    FuelCount = CInt(Ceiling(FuelCount * i2 / loopcount)) - fuelout(l)
                                ElseIf evacuateMode = True Then
                                    FuelCount = CInt(Ceiling(FuelCount * i2 / loopcount)) - fuelout(l)
                                End If
                                ' ThisSingleSupply and ThisSingleFuel hold the same phase share
                                ' computed from the amounts before percentage scaling. They serve
                                ' as the logged request and, further down, as a cap on the
                                ' delivery.
                                If depleteMode = True Then
                                    ThisSingleSupply = CInt(Ceiling(ThisSingleSupply * i2 / loopcount)) - supplygiven(current)
                                ElseIf supplySourceMode = True Then
                                    ThisSingleSupply = CInt(Ceiling(ThisSingleSupply * i2 / loopcount)) - supplygiven(current)
                                ElseIf buildUpMode = True Then
                                    ThisSingleSupply = CInt(Ceiling(ThisSingleSupply * i2 / loopcount)) - supplyout(l)
                                ElseIf evacuateMode = True Then
                                    ThisSingleSupply = CInt(Ceiling(ThisSingleSupply * i2 / loopcount)) - supplyout(l)
                                End If


                                If depleteMode = True Then
                                    ThisSingleFuel = CInt(Ceiling(ThisSingleFuel * i2 / loopcount)) - fuelgiven(current)
                                ElseIf supplySourceMode = True Then
                                    ThisSingleFuel = CInt(Ceiling(ThisSingleFuel * i2 / loopcount)) - fuelgiven(current)
                                ElseIf buildUpMode = True Then
                                    ThisSingleFuel = CInt(Ceiling(ThisSingleFuel * i2 / loopcount)) - fuelout(l)
                                ElseIf evacuateMode = True Then
                                    ThisSingleFuel = CInt(Ceiling(ThisSingleFuel * i2 / loopcount)) - fuelout(l)
                                End If

                                If ThisSingleSupply > 0 Then
                                    LogText = LogText + "Request is " + ThisSingleSupply.ToString + " supply. "
                                End If
                                If ThisSingleFuel > 0 Then
                                    LogText2 = LogText2 + "Request is " + ThisSingleFuel.ToString + " fuel. "
                                End If

                                ' Negative unit stocks are raised to zero before adding, so a
                                ' delivery never just cancels a debt.
                                If depleteMode = True Or supplySourceMode = True Then
                                    If game.Data.UnitObj(current).Supply < 0 Then
                                        game.Data.UnitObj(current).Supply = 0
                                    End If
                                    If game.Data.UnitObj(current).Fuel < 0 Then
                                        game.Data.UnitObj(current).Fuel = 0
                                    End If
                                End If
                                'added to ensure units do not request/receive more supply/fuel than what is left of the total source/base.
                                If depleteMode = True Or supplySourceMode = True Then
                                    'supply
                                    tempvar = game.Data.LocObj(l).supply + game.Data.LocObj(l).supplyOutUnits
                                    ' The base's total for the turn is its current stock plus what
                                    ' it already sent to units. Each phase may release only the
                                    ' matching cumulative fraction of that total, minus the same
                                    ' fraction of what went out. For example, supply 600 with 400
                                    ' already sent gives 1000. In phase 3 that is 300 - 120 = 180,
                                    ' capped at the stock of 600.
                                    tempvar = CInt(CInt(Ceiling(tempvar * i2 / loopcount)) - game.Data.LocObj(l).supplyOutUnits * i2 / loopcount)
                                    If tempvar > game.Data.LocObj(l).supply Then
                                        tempvar = game.Data.LocObj(l).supply
                                    End If
                                    If tempvar < 0 Then
                                        tempvar = 0
                                    End If
                                    If tempvar < StartCount Then
                                        StartCount = tempvar
                                    End If
                                    'fuel
                                    tempvar = game.Data.LocObj(l).fuel + game.Data.LocObj(l).fuelOutUnits
                                    tempvar = CInt(CInt(Ceiling(tempvar * i2 / loopcount)) - game.Data.LocObj(l).fuelOutUnits * i2 / loopcount)
                                    If tempvar > game.Data.LocObj(l).fuel Then
                                        tempvar = game.Data.LocObj(l).fuel
                                    End If
                                    If tempvar < 0 Then
                                        tempvar = 0
                                    End If
                                    If tempvar < FuelCount Then
                                        FuelCount = tempvar
                                    End If

                                End If

                                ' In build-up the giving side is the source current, so amounts
                                ' are capped at what that source still holds.
                                If buildUpMode = True Then
                                    tempvar2 = game.Data.LocObj(current).supply
                                    If tempvar2 < StartCount Then
                                        StartCount = tempvar2
                                    End If
                                    tempvar2 = game.Data.LocObj(current).fuel
                                    If tempvar2 < FuelCount Then
                                        FuelCount = tempvar2
                                    End If
                                End If

                                ' Earlier subtractions can leave negative values when a target
                                ' already got more than its cumulative share. They are floored at
                                ' zero, which means no delivery in this phase.
                                If StartCount < 0 Then
                                    StartCount = 0
                                End If
                                If FuelCount < 0 Then
                                    FuelCount = 0
                                End If


                                ' Route traffic is RuleVar(33) points per unit of supply
                                ' delivered. When the factor is below 1, the fractional part is
                                ' resolved by a random roll.
                                If StartCount > 0 Or FuelCount > 0 Then
                                    'Calculate path traffic for supply delivered
                                    tempvar = StartCount
                                    tempvar2 = CInt(Floor(tempvar * game.Data.RuleVar(33)))
                                    ' For example, 25 supply with a factor of 0.1 gives Floor(2.5)
                                    ' = 2. Because 25 is more than 2 / 0.1 = 20, the remainder is
                                    ' 5 and the roll runs from 1 to Ceiling(10) = 10. A roll of 5
                                    ' or less adds a third point.
                                    If game.Data.RuleVar(33) < 1 AndAlso tempvar > CInt(tempvar2 / game.Data.RuleVar(33)) Then
                                        tempvar3 = tempvar - CInt(tempvar2 / game.Data.RuleVar(33))
                                        tempvar4 = CInt(Ceiling(1 / game.Data.RuleVar(33)))
                                        If RandyNumber.Next(1, tempvar4 + 1) <= tempvar3 Then
                                            tempvar2 += 1
                                        End If
                                    End If
                                    TempCount = tempvar2
                                    'Calculate path traffic for fuel delivered
                                    tempvar2 = 0
                                    ' Fuel traffic uses RuleVar(488) as its factor when that rule
                                    ' is positive, and otherwise reuses the supply factor, with
                                    ' the same random rounding of the remainder.
                                    If FuelCount > 0 Then
                                        If game.Data.RuleVar(488) > 0 Then
                                            tempvar = FuelCount
                                            tempvar2 = CInt(Floor(tempvar * game.Data.RuleVar(488)))
                                            If game.Data.RuleVar(488) < 1 AndAlso tempvar > CInt(tempvar2 / game.Data.RuleVar(488)) Then
                                                tempvar3 = tempvar - CInt(tempvar2 / game.Data.RuleVar(488))
                                                tempvar4 = CInt(Ceiling(1 / game.Data.RuleVar(488)))
                                                If RandyNumber.Next(1, tempvar4 + 1) <= tempvar3 Then
                                                    tempvar2 += 1
                                                End If
                                            End If
                                        Else
                                            tempvar = FuelCount
                                            tempvar2 = CInt(Floor(tempvar * game.Data.RuleVar(33)))
                                            If game.Data.RuleVar(33) < 1 AndAlso tempvar > CInt(tempvar2 / game.Data.RuleVar(33)) Then
                                                tempvar3 = tempvar - CInt(tempvar2 / game.Data.RuleVar(33))
                                                tempvar4 = CInt(Ceiling(1 / game.Data.RuleVar(33)))
                                                If RandyNumber.Next(1, tempvar4 + 1) <= tempvar3 Then
                                                    tempvar2 += 1
                                                End If
                                            End If
                                        End If
                                    End If


                                    TempCount += tempvar2

                                    ' Traffic has already been computed from the amounts at this
                                    ' point. Only the delivered amounts are then capped at the
                                    ' phase share of the unscaled request.
                                    If StartCount > ThisSingleSupply Then
                                        StartCount = ThisSingleSupply
                                    End If
                                    If FuelCount > ThisSingleFuel Then
                                        FuelCount = ThisSingleFuel
                                    End If
                                    ' The delivered supply is added to the receiver and taken from
                                    ' the giver, and the base's outflow and the running totals are
                                    ' updated. The per-target tracker for the mode (supplygiven or
                                    ' supplyout) is also updated, which keeps the next phase's
                                    ' cumulative share correct.
                                    If StartCount > 0 Then
                                        LogText3 = LogText + StartCount.ToString + " supply has been given "
                                        If depleteMode = True Then
                                            LogText3 = LogText3 + "from supply base " + game.Data.LocObj(l).X.ToString + "," + game.Data.LocObj(l).Y.ToString + ". "
                                            supplygiven(current) += StartCount
                                            game.Data.UnitObj(current).Supply = game.Data.UnitObj(current).Supply + StartCount
                                            game.Data.UnitObj(current).supplyBaseSupplyIn += StartCount
                                            game.Data.LocObj(l).supplyOutUnits += StartCount
                                            game.Data.LocObj(l).supply = game.Data.LocObj(l).supply - StartCount
                                            totalsupply += StartCount

                                            supplybaseout(l) += StartCount
                                            ' In deplete mode the unit's supply route marker is
                                            ' set only from phase 3 on. It takes the first step
                                            ' back from the unit's hex in TempCameFrom, and only
                                            ' if no marker was set earlier this turn.
                                            If i2 > 2 Then
                                                If game.Data.UnitObj(current).supplyX = -1 And game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(current).X, game.Data.UnitObj(current).Y).onmap = True Then
                                                    game.Data.UnitObj(current).supplyX = game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(current).X, game.Data.UnitObj(current).Y).x
                                                    game.Data.UnitObj(current).supplyY = game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(current).X, game.Data.UnitObj(current).Y).y
                                                End If
                                            End If
                                            ' Each delivery is logged with a kind code: 7 for base
                                            ' supply, 1 for source supply, 5 for evacuation and 11
                                            ' for build-up. The log receives the requested phase
                                            ' share, the delivered amount and the target's path
                                            ' cost. The failed-delivery branch below uses the same
                                            ' codes.
                                            AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.UnitObj(current).Historical * 10 + game.Data.UnitObj(current).HistoricalSubPart, 0, 7, i2, ThisSingleSupply, StartCount, game.EditObj.TempValue(0).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y), LogText3)
                                        ElseIf supplySourceMode = True Then
                                            LogText3 = LogText3 + "from supply source " + game.Data.LocObj(l).X.ToString + "," + game.Data.LocObj(l).Y.ToString + ". "
                                            ' In source mode the route marker is recorded in any
                                            ' phase, the first time a delivery reaches the unit.
                                            If game.Data.UnitObj(current).supplyX = -1 And game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(current).X, game.Data.UnitObj(current).Y).onmap = True Then
                                                game.Data.UnitObj(current).supplyX = game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(current).X, game.Data.UnitObj(current).Y).x
                                                game.Data.UnitObj(current).supplyY = game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(current).X, game.Data.UnitObj(current).Y).y
                                            End If

                                            supplygiven(current) += StartCount
                                            totalsupply += StartCount
                                            supplybaseout(l) += StartCount
                                            game.Data.UnitObj(current).Supply = game.Data.UnitObj(current).Supply + StartCount
                                            game.Data.UnitObj(current).SupplyIn += StartCount
                                            game.Data.LocObj(l).supplyOutUnits += StartCount
                                            game.Data.LocObj(l).supply = game.Data.LocObj(l).supply - StartCount
                                            AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.UnitObj(current).Historical * 10 + game.Data.UnitObj(current).HistoricalSubPart, 0, 1, i2, ThisSingleSupply, StartCount, game.EditObj.TempValue(0).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y), LogText3)
                                        ElseIf evacuateMode = True Then
                                            ' In evacuation, supply flows from the active base l
                                            ' into the source current. Both ends count it as
                                            ' evacuated, and supplyout(l) limits later phases.
                                            LogText3 = LogText3 + "from evacuation of supply base " + game.Data.LocObj(l).X.ToString + "," + game.Data.LocObj(l).Y.ToString + ". "
                                            supplyout(l) += StartCount
                                            game.Data.LocObj(current).supply = game.Data.LocObj(current).supply + StartCount
                                            game.Data.LocObj(current).supplyEvacuated += StartCount
                                            game.Data.LocObj(l).supplyEvacuated += StartCount
                                            game.Data.LocObj(l).supply = game.Data.LocObj(l).supply - StartCount
                                            AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.LocObj(current).ID, 0, 5, i2, ThisSingleSupply, StartCount, game.EditObj.TempValue(0).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y), LogText3)
                                            totalsupply += StartCount
                                            supplybaseout(l) += StartCount
                                            supplybasein(current) += StartCount
                                        ElseIf buildUpMode = True Then
                                            LogText3 = LogText3 + "from supply source " + game.Data.LocObj(current).X.ToString + "," + game.Data.LocObj(current).Y.ToString + ". "
                                            supplyout(l) += StartCount
                                            game.Data.LocObj(current).supply = game.Data.LocObj(current).supply - StartCount
                                            game.Data.LocObj(current).supplyOutBases += StartCount
                                            game.Data.LocObj(l).supplyIn += StartCount
                                            game.Data.LocObj(l).supply = game.Data.LocObj(l).supply + StartCount
                                            totalsupply += StartCount
                                            AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.LocObj(current).ID, 0, 11, i2, ThisSingleSupply, StartCount, game.EditObj.TempValue(0).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y), LogText3)
                                            supplybaseout(current) += StartCount
                                            supplybasein(l) += StartCount

                                        End If
                                    End If
                                    ' Fuel is applied in the same way as supply, with log kind
                                    ' codes 8, 2, 6 and 12 in place of 7, 1, 5 and 11.
                                    If FuelCount > 0 Then
                                        LogText4 = LogText2 + FuelCount.ToString + " fuel has been given "
                                        If depleteMode = True Then
                                            LogText4 = LogText4 + "from supply base " + game.Data.LocObj(l).X.ToString + "," + game.Data.LocObj(l).Y.ToString + ". "
                                            fuelgiven(current) += FuelCount
                                            game.Data.UnitObj(current).Fuel = game.Data.UnitObj(current).Fuel + FuelCount
                                            game.Data.UnitObj(current).supplyBaseFuelIn += FuelCount
                                            game.Data.LocObj(l).fuelOutUnits += FuelCount
                                            totalfuel += FuelCount
                                            game.Data.LocObj(l).fuel = game.Data.LocObj(l).fuel - FuelCount
                                            AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.UnitObj(current).Historical * 10 + game.Data.UnitObj(current).HistoricalSubPart, 0, 8, i2, ThisSingleFuel, FuelCount, game.EditObj.TempValue(0).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y), LogText4)
                                            fuelbaseout(l) += FuelCount

                                        ElseIf supplySourceMode = True Then
                                            LogText4 = LogText4 + "from supply source " + game.Data.LocObj(l).X.ToString + "," + game.Data.LocObj(l).Y.ToString + ". "
                                            fuelgiven(current) += FuelCount
                                            game.Data.UnitObj(current).Fuel = game.Data.UnitObj(current).Fuel + FuelCount
                                            game.Data.UnitObj(current).FuelReceived += FuelCount
                                            game.Data.LocObj(l).fuelOutUnits += FuelCount
                                            totalfuel += FuelCount
                                            game.Data.LocObj(l).fuel = game.Data.LocObj(l).fuel - FuelCount
                                            AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.UnitObj(current).Historical * 10 + game.Data.UnitObj(current).HistoricalSubPart, 0, 2, i2, ThisSingleFuel, FuelCount, game.EditObj.TempValue(0).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y), LogText4)
                                            fuelbaseout(l) += FuelCount
                                        ElseIf evacuateMode = True Then
                                            LogText4 = LogText4 + "from evacuation of supply base " + game.Data.LocObj(l).X.ToString + "," + game.Data.LocObj(l).Y.ToString + ". "
                                            fuelout(l) += FuelCount
                                            game.Data.LocObj(current).fuel = game.Data.LocObj(current).fuel + FuelCount
                                            game.Data.LocObj(current).fuelEvacuated += FuelCount
                                            game.Data.LocObj(l).fuelEvacuated += FuelCount
                                            totalfuel += FuelCount
                                            game.Data.LocObj(l).fuel = game.Data.LocObj(l).fuel - FuelCount
                                            AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.LocObj(current).ID, 0, 6, i2, ThisSingleFuel, FuelCount, game.EditObj.TempValue(0).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y), LogText4)
                                            fuelbaseout(l) += FuelCount
                                            fuelbasein(current) += FuelCount

                                        ElseIf buildUpMode = True Then
                                            LogText4 = LogText4 + "from supply source " + game.Data.LocObj(current).X.ToString + "," + game.Data.LocObj(current).Y.ToString + ". "
                                            fuelout(l) += FuelCount
                                            game.Data.LocObj(current).fuel = game.Data.LocObj(current).fuel - FuelCount
                                            game.Data.LocObj(current).fuelOutBases += FuelCount
                                            game.Data.LocObj(l).fuelIn += FuelCount
                                            totalfuel += FuelCount
                                            game.Data.LocObj(l).fuel = game.Data.LocObj(l).fuel + FuelCount
                                            AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.LocObj(current).ID, 0, 12, i2, ThisSingleFuel, FuelCount, game.EditObj.TempValue(0).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y), LogText4)
                                            fuelbaseout(current) += FuelCount
                                            fuelbasein(l) += FuelCount

                                        End If
                                    End If
                                    ' With contested supplies, the traffic points TempCount are
                                    ' walked back along the route from the receiver toward the
                                    ' giver. Each edge crossed adds the points to the leaving
                                    ' hex's side and to the matching side of the next hex.
                                    If contestedSupplies = True And TempCount > 0 Then
                                        If evacuateMode = True Or buildUpMode = True Then
                                            pCurrent.x = game.Data.LocObj(current).X
                                            pCurrent.y = game.Data.LocObj(current).Y
                                        Else
                                            pCurrent.x = game.Data.UnitObj(current).X
                                            pCurrent.y = game.Data.UnitObj(current).Y
                                        End If
                                        Found2 = False
                                        distance = 0
                                        While game.EditObj.TempCameFrom(0).Value(pCurrent.x, pCurrent.y).onmap = True
                                            distance += 1
                                            tempcoord2 = game.EditObj.TempCameFrom(0).Value(pCurrent.x, pCurrent.y)
                                            ' HexFacing is converted to a 0-based side index, and
                                            ' the opposite side is three further on, wrapping at
                                            ' six. For example, side 4 pairs with side 1 on the
                                            ' neighbour.
                                            tempvar = game.HandyFunctionsObj.HexFacing(pCurrent.x, pCurrent.y, 0, tempcoord2.x, tempcoord2.y, 0) - 1
                                            tempvar2 = tempvar + 3
                                            If tempvar2 > 5 Then tempvar2 -= 6
                                            tempvar3 = game.Data.MapObj(0).HexObj(pCurrent.x, pCurrent.y).LISpoints(tempvar)
                                            tempvar4 = game.Data.MapObj(0).HexObj(tempcoord2.x, tempcoord2.y).LISpoints(tempvar2)
                                            ' The side totals before the addition were kept in
                                            ' tempvar3 and tempvar4, so the road checks below can
                                            ' tell whether this delivery crossed a threshold.
                                            game.Data.MapObj(0).HexObj(pCurrent.x, pCurrent.y).LISpoints(tempvar) += TempCount
                                            game.Data.MapObj(0).HexObj(tempcoord2.x, tempcoord2.y).LISpoints(tempvar2) += TempCount

                                            distance = game.Data.MapObj(0).HexObj(pCurrent.x, pCurrent.y).RoadType(tempvar)
                                            If distance > -1 Then
                                                If game.Data.RoadTypeObj(distance).trafficPoints > 0 Then

                                                    ' A road side with positive trafficPoints counts
                                                    ' whole blocks of traffic. If the addition raises
                                                    ' Floor(points / trafficPoints), for example from 18
                                                    ' to 23 with 10 per block (1 to 2), Found2 is set.
                                                    tempvar5 = CInt(Floor(tempvar3 * 1 / game.Data.RoadTypeObj(distance).trafficPoints))
                                                    tempvar6 = CInt(Floor(game.Data.MapObj(0).HexObj(pCurrent.x, pCurrent.y).LISpoints(tempvar) * 1 / game.Data.RoadTypeObj(distance).trafficPoints))
                                                    If tempvar6 > tempvar5 Then
                                                        Found2 = True
                                                    End If
                                                End If
                                            End If
                                            distance = game.Data.MapObj(0).HexObj(tempcoord2.x, tempcoord2.y).RoadType(tempvar2)
                                            If distance > -1 Then
                                                If game.Data.RoadTypeObj(distance).trafficPoints > 0 Then

                                                    tempvar5 = CInt(Floor(tempvar4 * 1 / game.Data.RoadTypeObj(distance).trafficPoints))
                                                    tempvar6 = CInt(Floor(game.Data.MapObj(0).HexObj(tempcoord2.x, tempcoord2.y).LISpoints(tempvar2) * 1 / game.Data.RoadTypeObj(distance).trafficPoints))
                                                    If tempvar6 > tempvar5 Then
                                                        Found2 = True
                                                    End If
                                                End If
                                            End If
                                            pCurrent = game.EditObj.TempCameFrom(0).Value(pCurrent.x, pCurrent.y)
                                            If distance > 999 Then
                                                Exit While
                                            End If


                                        End While
                                        ' Once any crossed threshold is found, pathfinding is
                                        ' rerun from the active location, so later targets in this
                                        ' phase read costs and routes that reflect the new
                                        ' traffic.
                                        If Found2 = True Then
                                            If supplySourceMode Or buildUpMode Or evacuateMode Then
                                                PathList = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, currentspeed, 99, dist, game.Data.LocObj(l).X, game.Data.LocObj(l).Y, game.Data.LocObj(l).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, contestedSupplies, False, 0, 1.0F, 0, 0, False, 0)
                                            Else
                                                PathList = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, currentspeed, 99, dist, game.Data.LocObj(l).X, game.Data.LocObj(l).Y, game.Data.LocObj(l).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, contestedSupplies, True, 0, 1.0F, 0, 0, False, 0)
                                            End If
                                        End If
                                    End If

                                End If


                            Else
                                ' Unreachable targets receive nothing. For each positive request,
                                ' the full phase amount is logged with "Nothing delivered" under
                                ' the same kind code a delivery would use. This repeats in every
                                ' phase.
                                current = simplelist2.Id(l2)
                                If depleteMode = True Then
                                    StartCount = supplyMaxNeed(current)
                                ElseIf supplySourceMode = True Then
                                    StartCount = supplyMaxNeed(current)
                                ElseIf buildUpMode = True Then

                                    StartCount = supplyReq(l)
                                ElseIf evacuateMode = True Then

                                    StartCount = supplyReq(l)
                                End If
                                If current = 124 Then current = current
                                If depleteMode = True Then
                                    FuelCount = fuelMaxNeed(current)
                                ElseIf supplySourceMode = True Then
                                    FuelCount = fuelMaxNeed(current)
                                ElseIf buildUpMode = True Then
                                    FuelCount = fuelReq(l)
                                ElseIf evacuateMode = True Then
                                    FuelCount = fuelReq(l)

                                End If

                                ThisSingleSupply = StartCount
                                ThisSingleFuel = FuelCount
                                LogText += "Nothing delivered. "
                                LogText2 += "Nothing delivered. "
                                If ThisSingleFuel > 0 Then
                                    If depleteMode = True Then
                                        AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.UnitObj(current).Historical * 10 + game.Data.UnitObj(current).HistoricalSubPart, 0, 8, i2, ThisSingleFuel, FuelCount, game.EditObj.TempValue(0).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y), LogText2)
                                    ElseIf supplySourceMode = True Then
                                        AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.UnitObj(current).Historical * 10 + game.Data.UnitObj(current).HistoricalSubPart, 0, 2, i2, ThisSingleFuel, FuelCount, game.EditObj.TempValue(0).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y), LogText2)
                                    ElseIf evacuateMode = True Then
                                        AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.LocObj(current).ID, 0, 6, i2, ThisSingleFuel, FuelCount, game.EditObj.TempValue(0).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y), LogText2)
                                    ElseIf buildUpMode = True Then
                                        AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.LocObj(current).ID, 0, 12, i2, ThisSingleFuel, FuelCount, game.EditObj.TempValue(0).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y), LogText2)
                                    End If
                                End If
                                If ThisSingleSupply > 0 Then
                                    If depleteMode = True Then
                                        AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.UnitObj(current).Historical * 10 + game.Data.UnitObj(current).HistoricalSubPart, 0, 7, i2, ThisSingleSupply, StartCount, game.EditObj.TempValue(0).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y), LogText)
                                    ElseIf supplySourceMode = True Then
                                        AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.UnitObj(current).Historical * 10 + game.Data.UnitObj(current).HistoricalSubPart, 0, 1, i2, ThisSingleSupply, StartCount, game.EditObj.TempValue(0).Value(game.Data.UnitObj(simplelist2.Id(l2)).X, game.Data.UnitObj(simplelist2.Id(l2)).Y), LogText)
                                    ElseIf evacuateMode = True Then
                                        AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.LocObj(current).ID, 0, 5, i2, ThisSingleSupply, StartCount, game.EditObj.TempValue(0).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y), LogText)
                                    ElseIf buildUpMode = True Then
                                        AddSupplyLog(0, game.Data.LocObj(l).ID, game.Data.LocObj(current).ID, 0, 11, i2, ThisSingleSupply, StartCount, game.EditObj.TempValue(0).Value(game.Data.LocObj(simplelist2.Id(l2)).X, game.Data.LocObj(simplelist2.Id(l2)).Y), LogText)
                                    End If
                                End If

                            End If

                        Next
                    End If
                    ' After the first active location, request totals are no longer added for the
                    ' rest of this phase, and phase 1 is the only phase that adds them.
                    ApplyPathTraffic1 = True
                End If
            Next
        Next


        ' The statistics pass runs only when both RuleVar(957) and RuleVar(499) are positive.
        ' GetStringListByID turns the id stored in RuleVar(957) into the index of the string list
        ' that receives the rows.
        If game.Data.RuleVar(957) > 0 And game.Data.RuleVar(499) > 0 Then
            unitid = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(957)))
            tempvar = 0
            tempvar2 = 0
            tempvar3 = 0
            tempvar4 = 0

            ' tempvar and tempvar2 sum the positive supply and fuel sent out by every location.
            ' They feed the "All supply source" rows below.
            For l2 = 0 To game.Data.LocCounter


                If supplybaseout(l2) > 0 Then
                    tempvar = tempvar + supplybaseout(l2)
                End If

                If fuelbaseout(l2) > 0 Then
                    tempvar2 = tempvar2 + fuelbaseout(l2)
                End If

                If supplybasein(l2) > 0 Then
                    tempvar3 = tempvar3 + supplybasein(l2)
                End If
                If fuelbasein(l2) > 0 Then
                    tempvar4 = tempvar4 + fuelbasein(l2)
                End If

                ' Each owned supply source adds one supply row and one fuel row per call, labelled
                ' by destination: units in source mode, bases in build-up mode. The rows carry the
                ' regime, the round and that source's outflow.
                If game.Data.MapObj(0).HexObj(game.Data.LocObj(l2).X, game.Data.LocObj(l2).Y).Regime = game.Data.Turn Then
                    If game.Data.LocTypeObj(game.Data.LocObj(l2).Type).isSupplySource = True Then


                        If supplySourceMode = True Then
                            game.Data.StringListObj(unitid).AddRowWithData("Supply source " + game.Data.LocObj(l2).X.ToString + "," + game.Data.LocObj(l2).Y.ToString + " : Supply", game.Data.Turn.ToString, "Sent to units", game.Data.Round.ToString, supplybaseout(l2).ToString)
                        End If
                        If buildUpMode = True Then
                            game.Data.StringListObj(unitid).AddRowWithData("Supply source " + game.Data.LocObj(l2).X.ToString + "," + game.Data.LocObj(l2).Y.ToString + " : Supply", game.Data.Turn.ToString, "Sent to supply base", game.Data.Round.ToString, supplybaseout(l2).ToString)
                        End If
                        If supplySourceMode = True Then
                            game.Data.StringListObj(unitid).AddRowWithData("Supply source " + game.Data.LocObj(l2).X.ToString + "," + game.Data.LocObj(l2).Y.ToString + " : Fuel", game.Data.Turn.ToString, "Sent to units", game.Data.Round.ToString, fuelbaseout(l2).ToString)
                        End If
                        If buildUpMode = True Then
                            game.Data.StringListObj(unitid).AddRowWithData("Supply source " + game.Data.LocObj(l2).X.ToString + "," + game.Data.LocObj(l2).Y.ToString + " : Fuel", game.Data.Turn.ToString, "Sent to supply base", game.Data.Round.ToString, fuelbaseout(l2).ToString)
                        End If
                    End If
                End If
            Next

            ' Summary rows depend on the mode. Deplete mode records what units received from
            ' bases. Source mode records requests, receipts and outflow from all sources. Build-up
            ' records outflow to bases, and evacuation adds no summary row.
            If depleteMode = True Then

                game.Data.StringListObj(unitid).AddRowWithData("Unit supply", game.Data.Turn.ToString, "Received from supply base", game.Data.Round.ToString, totalsupply.ToString)

                game.Data.StringListObj(unitid).AddRowWithData("Unit fuel", game.Data.Turn.ToString, "Received from supply base", game.Data.Round.ToString, totalfuel.ToString)

            ElseIf supplySourceMode = True Then

                game.Data.StringListObj(unitid).AddRowWithData("Unit supply", game.Data.Turn.ToString, "Requested", game.Data.Round.ToString, totalsupplyrequested.ToString)
                game.Data.StringListObj(unitid).AddRowWithData("Unit supply", game.Data.Turn.ToString, "Received from supply source", game.Data.Round.ToString, totalsupply.ToString)


                game.Data.StringListObj(unitid).AddRowWithData("Unit fuel", game.Data.Turn.ToString, "Requested", game.Data.Round.ToString, totalfuelrequested.ToString)
                game.Data.StringListObj(unitid).AddRowWithData("Unit fuel", game.Data.Turn.ToString, "Received from supply source", game.Data.Round.ToString, totalfuel.ToString)

                game.Data.StringListObj(unitid).AddRowWithData("All supply source : Supply", game.Data.Turn.ToString, "Sent to units", game.Data.Round.ToString, tempvar.ToString)

                game.Data.StringListObj(unitid).AddRowWithData("All supply source : Fuel", game.Data.Turn.ToString, "Sent to units", game.Data.Round.ToString, tempvar2.ToString)

            ElseIf evacuateMode = True Then

            ElseIf buildUpMode = True Then

                game.Data.StringListObj(unitid).AddRowWithData("All supply source : Supply", game.Data.Turn.ToString, "Sent to supply base", game.Data.Round.ToString, tempvar.ToString)

                game.Data.StringListObj(unitid).AddRowWithData("All supply source : Fuel", game.Data.Turn.ToString, "Sent to supply base", game.Data.Round.ToString, tempvar2.ToString)
            End If

        End If

    End Sub

End Class
