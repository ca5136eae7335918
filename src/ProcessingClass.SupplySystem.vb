' Moves supply points down the current regime's HQ hierarchy each turn and then optionally hands
' out fuel from a regime pool. DoSupplySystem ranks HQs by depth in HQChain, then walks from the
' deepest level up so each HQ's shortfall (SupplyRequest) is known before its parent totals
' demand. A second walk from level 0 down has each HQ ship its stock to its subordinates along a
' trace held in EditObj.TempValue and TempCameFrom, scaled by shortage, distance and losses.
' AddTraceOffset shifts that trace by a sub-HQ's own distance so chained hops add up. Delivered
' versus requested amounts become LastSupplyPercent, which then scales the fuel share.
Option Strict Off
Option Explicit On

Partial Public Class ProcessingClass

    ''' <summary>
    ''' Calls SetCapForUnit for every unit index from 0 to UnitCounter that belongs to the regime
    ''' whose turn it is and has PreDef equal to -1.
    ''' </summary>
    Public Sub SetCapForUnitS()
        'Set cap for all my units

        For a = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(a).Regime = game.Data.Turn And game.Data.UnitObj(a).PreDef = -1 Then
                game.HandyFunctionsObj.SetCapForUnit(a)
            End If

        Next a

    End Sub
    ''' <summary>
    ''' Runs in a fixed order: reset per-unit counters, rank HQs, compute shortfalls bottom-up,
    ''' deliver top-down, derive LastSupplyPercent, then share fuel. The delivery phase depends on
    ''' SupplyRequest from the bottom-up phase, and fuel depends on LastSupplyPercent, so the phases
    ''' cannot be reordered.
    ''' </summary>
    Public Sub DoSupplySystem()
        'Calculates use of supply points.

        Dim i As Integer
        Dim accum As Integer
        Dim subUnit As Integer
        Dim x As Integer
        Dim y As Integer
        Dim sbrid As Integer
        Dim sPenality As Single
        Dim PenaltyBestHQ As Integer
        Dim Map As Integer
        Dim MapX As Integer
        Dim MapY As Integer
        Dim unitno As Integer
        Dim apList As CoordList
        Dim changed As Integer
        Dim SupplySent As Integer
        Dim HQChain() As Integer
        ' Per-unit scratch arrays indexed by unit number (upper bound UnitCounter).
        ' RequestedSupply holds what each unit asked for in the bottom-up phase, ConsumedFuel sums
        ' the supply actually delivered after losses, and UnitChain keeps the trace cost at which
        ' a unit was reached so its own shipments can start from that distance.
        Dim RequestedSupply(game.Data.UnitCounter) As Integer
        Dim ConsumedFuel(game.Data.UnitCounter) As Integer
        Dim UnitChain(game.Data.UnitCounter) As Integer
        Dim maxPercent As Integer
        Dim CurPrcent As Integer
        Dim oosPenalty As Integer
        Dim UnitOutOfSupplyMove As Integer
        Dim TrafficCost As Integer
        Dim Counter As Integer
        Dim BesMoveForthList As SimpleList
        Dim buildDays As Integer
        Dim TrueSupply As Integer
        Dim SupplyAvailable As Integer
        Dim MyCoord As Coordinate
        Dim TargetCoord As Coordinate
        Dim MyPath As CoordList
        Dim TargetFacing As Integer
        Dim FromFacing As Integer
        Dim fromLIS As Integer
        Dim ToLIS As Integer
        Dim FromTraffic As Integer
        Dim MaxTraffic As Integer
        Dim SupplyRequest() As Integer
        Dim ro As Integer
        Dim CanMove As Boolean
        Dim ExpandingMove As Boolean
        Dim priCount As Integer
        Dim ObjLoc As Integer
        Dim SupplyNeedPriority As Integer
        Dim FuelRatio As Single
        Dim FuelToSend As Integer
        Dim TempResult As Object
        ' With no units there is nothing to rank or supply, so the method stops before any ReDim
        ' or loop.
        If game.Data.UnitCounter < 0 Then Exit Sub
        ReDim HQChain(game.Data.UnitCounter)
        ReDim SupplyRequest(game.Data.UnitCounter)
        Dim DoNewMethod As Boolean = False
        ' DoNewMethod is passed to every MakeMovePrediction2 call and also turns on the per-edge
        ' LISpoints traffic bookkeeping after each delivery.
        If game.Data.RuleVar(459) > 0 And game.Data.Product >= 6 Then
            DoNewMethod = True
        End If

        ' ObjLoc starts at -1 so the first pass of the ranking loop runs at level 0.
        ObjLoc = -1
        'Initiate 
        For i = 0 To game.Data.UnitCounter
            HQChain(i) = -1
            UnitChain(i) = 0
            SupplyRequest(i) = 0
            ' With RuleVar(322) equal to 1, Reserve is cleared for every unit, whatever its
            ' regime, so the later Supply minus Reserve sees the whole stock.
            If game.Data.RuleVar(322) = 1 Then
                game.Data.UnitObj(i).Reserve = 0
            End If
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                game.Data.UnitObj(i).SupplyInReq = 0
                game.Data.UnitObj(i).FuelRequested = 0
            End If

            ' For the current regime's units with PreDef -1, units that are not given have
            ' SupplyConsume cleared only when RuleVar(434) is below 1. Given units instead have
            ' SupplyIn and FuelRequested zeroed.
            If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then
                If game.Data.UnitObj(i).UnitIsGiven = False Then
                    If game.Data.RuleVar(434) < 1 Then
                        game.Data.UnitObj(i).SupplyConsume = 0
                    End If
                Else
                    game.Data.UnitObj(i).SupplyIn = 0
                    game.Data.UnitObj(i).FuelRequested = 0
                End If
            End If
        Next i

        ' Assigns HQ depth levels one pass at a time. Pass 0 gives 0 to HQs with no parent, and
        ' pass n gives n to any unranked HQ whose parent got n-1. The loop ends on the first pass
        ' that ranks nothing. HQs whose parent never receives a level keep -1 and are skipped by
        ' both supply phases. Example: A has no parent, B reports to A and C reports to B, so A=0,
        ' B=1, C=2, and pass 3 changes nothing.
        Do
            changed = 0
            ObjLoc = ObjLoc + 1
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).UnitIsGiven = False And game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).IsHQ = True And game.Data.UnitObj(i).PreDef <= -1 Then
                    If ObjLoc = 0 Then
                        If game.Data.UnitObj(i).HQ = -1 Then
                            HQChain(i) = 0
                            changed = 1
                        End If
                    Else
                        If game.Data.UnitObj(i).UnitIsGiven = False And game.Data.UnitObj(i).HQ > -1 And HQChain(i) = -1 And game.Data.UnitObj(i).PreDef <= -1 Then
                            'Award higher number to subordinate If game.Data.UnitObj(i).HQ is given a better number
                            ro = game.Data.UnitObj(i).HQ
                            ' A parent's level is always set on an earlier pass, so matching
                            ' exactly ObjLoc-1 gives each HQ one more than its parent.
                            If HQChain(ro) = ObjLoc - 1 Then
                                changed = 1
                                HQChain(i) = ObjLoc
                            End If
                        End If
                    End If
                End If
            Next i
        Loop While changed > 0
        ' The loop always ends one pass past the deepest level it ranked, so stepping back gives
        ' the deepest level. In the A/B/C example, ObjLoc goes from 3 to 2.
        ObjLoc = ObjLoc - 1
        ' With RuleVar(887) equal to 1, only level 0 is processed. Those top HQs then reach every
        ' unit in their chain through IsUnitInHQChain instead of only direct subordinates.
        TempResult = ObjLoc
        If game.Data.RuleVar(887) = 1 Then
            TempResult = 0
        End If
        ' Bottom-up pass from the deepest level to 0. A sub-HQ's SupplyRequest must exist before
        ' its parent reads it in the loop below.
        For i = TempResult To 0 Step -1
            For j = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(j).UnitIsGiven = False And game.Data.UnitObj(j).Regime = game.Data.Turn And game.Data.UnitObj(j).IsHQ = True And game.Data.UnitObj(j).PreDef <= -1 Then
                    If HQChain(j) = i Then
                        ' Lets the Windows Forms message loop run between HQs so the UI stays
                        ' responsive during this long calculation.
                        System.Windows.Forms.Application.DoEvents()
                        'Get avalable supply points in HQ
                        accum = game.Data.UnitObj(j).Supply - game.Data.UnitObj(j).Reserve
                        ' accum is the HQ's Supply minus its Reserve, floored at 0, and subUnit
                        ' collects the demand placed on this HQ.
                        subUnit = 0
                        If accum < 0 Then
                            accum = 0
                        End If
                        ' Subordinate units of this regime with PreDef of -1 or less add their
                        ' UnitSupplyNeed, and so do subordinate HQs when RuleVar(887) is 1 or
                        ' more. Otherwise a subordinate HQ adds its own shortfall already computed
                        ' in SupplyRequest. Units off the map (X of -1) are counted here, unlike
                        ' in the delivery phase.
                        For y = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(y).UnitIsGiven = False And game.Data.UnitObj(y).Regime = game.Data.Turn Then
                                If game.Data.UnitObj(y).HQ = j Or (game.Data.RuleVar(887) = 1 And game.HandyFunctionsObj.IsUnitInHQChain(y, j)) Then
                                    If game.Data.UnitObj(y).PreDef <= -1 Then
                                        If game.Data.UnitObj(y).IsHQ = False Or game.Data.RuleVar(887) >= 1 Then
                                            sbrid = game.HandyFunctionsObj.UnitSupplyNeed(y, True, True)
                                            subUnit = subUnit + sbrid
                                            RequestedSupply(y) = sbrid
                                            game.Data.UnitObj(y).SupplyInReq = sbrid
                                        Else
                                            subUnit = subUnit + SupplyRequest(y)
                                            RequestedSupply(y) = SupplyRequest(y)
                                        End If
                                    End If
                                End If
                            End If
                        Next y

                        ' The percentage that scales subordinate demand comes from
                        ' GetAggregatedSupplyRequest under RuleVar(887) 1, and from the HQ's
                        ' SOSupReqPercent otherwise.
                        If game.Data.RuleVar(887) = 1 Then
                            PenaltyBestHQ = game.HandyFunctionsObj.GetAggregatedSupplyRequest(j, -1)
                        Else
                            PenaltyBestHQ = game.Data.UnitObj(j).SOSupReqPercent
                        End If
                        ' Only HQs that have a parent scale their subordinates' demand. For
                        ' example, 400 points at 50 percent becomes 200. Top HQs pass the full
                        ' total on.
                        If game.Data.UnitObj(j).HQ <> -1 Then
                            subUnit = CInt(subUnit * (PenaltyBestHQ / 100))
                        End If
                        ' The HQ's own need is added after the scaling, so it always counts in
                        ' full.
                        subUnit = subUnit + game.HandyFunctionsObj.UnitSupplyNeed(j, False, True)

                        ' A negative balance becomes the HQ's shortfall that its parent must
                        ' cover. For example, accum 150 against demand 230 gives SupplyRequest 80.
                        ' A surplus gives 0.
                        x = accum - subUnit
                        If x < 0 Then
                            SupplyRequest(j) = -x
                        Else
                            SupplyRequest(j) = 0
                        End If
                        game.Data.UnitObj(j).SupplyInReq = SupplyRequest(j)
                    End If
                End If
            Next j
        Next i
        ' Top-down delivery from level 0 to the deepest level. A parent ships to its sub-HQs
        ' before those sub-HQs ship onward, so they pass on what they just received.
        For i = 0 To TempResult
            For j = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(j).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(j).IsHQ = True Then
                        If i = HQChain(j) Then
                            'Get avalable supply points in HQ
                            accum = game.Data.UnitObj(j).Supply
                            subUnit = game.HandyFunctionsObj.UnitSupplyNeed(j, False, True)
                            If accum < 0 Then
                                accum = 0
                            End If
                            'Send supply to Subs
                            BesMoveForthList = New SimpleList()

                            For y = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(y).UnitIsGiven = False And game.Data.UnitObj(y).X > -1 And game.Data.UnitObj(y).PreDef <= -1 Then
                                    If game.Data.UnitObj(y).Regime = game.Data.Turn Then
                                        If game.Data.UnitObj(y).HQ = j Or (game.Data.RuleVar(887) = 1 And game.HandyFunctionsObj.IsUnitInHQChain(y, j)) Then
                                            If game.Data.UnitObj(y).IsHQ = False Or game.Data.RuleVar(887) >= 1 Then
                                                sbrid = game.HandyFunctionsObj.UnitSupplyNeed(y, True, True)
                                                subUnit = subUnit + sbrid
                                            ElseIf game.Data.UnitObj(y).IsHQ = True Then
                                                subUnit = subUnit + SupplyRequest(y)
                                            End If
                                        End If
                                    End If
                                End If
                            Next y
                            ' SupplyReq records only what the subordinates asked for, so the HQ's
                            ' own need is taken back out.
                            game.Data.UnitObj(j).SupplyReq = subUnit - game.HandyFunctionsObj.UnitSupplyNeed(j, False, True)

                            ' When demand exceeds stock, every recipient gets the same fraction.
                            ' For example, 300 available against 400 demanded gives 0.75. subUnit
                            ' can only exceed accum (which is at least 0) when it is positive, so
                            ' the division never divides by zero.
                            If subUnit > accum Then
                                'not enough supply in HQ. Get a %
                                sPenality = CSng(accum / subUnit)
                            Else
                                sPenality = 1
                            End If
                            For y = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(y).UnitIsGiven = False And game.Data.UnitObj(y).X > -1 And game.Data.UnitObj(y).PreDef <= -1 Then
                                    If game.Data.UnitObj(y).Regime = game.Data.Turn Then
                                        If game.Data.UnitObj(y).HQ = j Or (game.Data.RuleVar(887) = 1 And game.HandyFunctionsObj.IsUnitInHQChain(y, j)) Then
                                            sbrid = 0
                                            'Get the corrected supply for next turn
                                            If game.Data.UnitObj(y).IsHQ = False Or game.Data.RuleVar(887) = 1 Then
                                                sbrid = game.HandyFunctionsObj.UnitSupplyNeed(y, True, True)
                                            ElseIf game.Data.UnitObj(y).IsHQ = True Then
                                                sbrid = sbrid + SupplyRequest(y)
                                            End If
                                            ' The share is truncated, so 45 points at 0.75 becomes
                                            ' 33. Data1 holds the amount to send, and Data2 later
                                            ' marks recipients out of reach with 1.
                                            sbrid = CInt(Int(sbrid * sPenality))
                                            BesMoveForthList.Add(y, 0, sbrid, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                End If
                            Next y
                            If BesMoveForthList.Counter > -1 Then
                                If game.Data.UnitObj(j).X > -1 Then
                                    ' TrafficCost comes from RuleVar(99). RuleVar(3) is passed as
                                    ' the trace limit and is reused below as the reach cutoff.
                                    TrafficCost = CInt(game.Data.RuleVar(99))
                                    ' When RuleVar(455) is above 0, hex ownership is computed once
                                    ' with MakeFuzzyOwner(True, ...) and copied into TempValue2.
                                    ' The owner is then recomputed with False before tracing. The
                                    ' blockade check below compares trace hexes against this
                                    ' snapshot.
                                    If game.Data.RuleVar(455) > 0 Then
                                        game.HandyFunctionsObj.MakeFuzzyOwner(True, False, game.Data.Turn)
                                        For MapX = 0 To game.Data.MapObj(Map).MapWidth
                                            For MapY = 0 To game.Data.MapObj(Map).MapHeight
                                                game.EditObj.TempValue2(Map).Value(MapX, MapY) = game.Data.MapObj(0).HexObj(MapX, MapY).Regime
                                            Next MapY
                                        Next MapX
                                        game.HandyFunctionsObj.MakeFuzzyOwner(False, False, game.Data.Turn)
                                    End If
                                    'Get units return supply trace
                                    MyPath = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, TrafficCost, 99, CInt(game.Data.RuleVar(3)), game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, game.Data.UnitObj(j).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, DoNewMethod, False, 0, 1.0!, 0, 0, False, 0)

                                    ' After MakeMovePrediction2 traces out from the HQ's hex, the
                                    ' code reads the cost at each hex from EditObj.TempValue and
                                    ' steps back toward the HQ through TempCameFrom. If this HQ
                                    ' was itself reached at cost UnitChain(j), that cost is added
                                    ' to every hex so distance counts from the upper HQ. For
                                    ' example, 20 plus a local cost of 30 is checked as 50.
                                    If UnitChain(j) > 0 Then AddTraceOffset(UnitChain(j))
                                    For counter = 0 To BesMoveForthList.Counter
                                        ' Recipients whose hex cost exceeds RuleVar(3) get Data2 =
                                        ' 1 and receive nothing in this pass.
                                        If game.EditObj.TempValue(game.Data.UnitObj(BesMoveForthList.Id(counter)).Map).Value(game.Data.UnitObj(BesMoveForthList.Id(counter)).X, game.Data.UnitObj(BesMoveForthList.Id(counter)).Y) > game.Data.RuleVar(3) Then
                                            BesMoveForthList.Data2(counter) = 1
                                        Else
                                            BesMoveForthList.Data2(counter) = 0
                                        End If
                                    Next counter
                                    For counter = 0 To BesMoveForthList.Counter
                                        ' For each reachable recipient, the path back toward the
                                        ' HQ is collected in apList, starting at the hex next to
                                        ' the recipient. It is then scanned from the HQ end. The
                                        ' first hex not owned by this regime in the snapshot gets
                                        ' FuzzyBlock = 1, ownership and the trace are rebuilt, and
                                        ' the walk repeats. Once no such hex remains, the
                                        ' recipient is checked against the range again.
                                        If game.Data.RuleVar(455) > 0 Then
                                            If BesMoveForthList.Data2(counter) = 0 Then
                                                CanMove = True
                                                buildDays = 0
                                                Do While CanMove = True
                                                    buildDays = buildDays + 1
                                                    CanMove = False
                                                    apList = New CoordList()
                                                    MyCoord.x = game.Data.UnitObj(BesMoveForthList.Id(counter)).X
                                                    MyCoord.y = game.Data.UnitObj(BesMoveForthList.Id(counter)).Y
                                                    MyCoord.onmap = True
                                                    Do While MyCoord.onmap = True
                                                        MyCoord = game.EditObj.TempCameFrom(0).Value(MyCoord.x, MyCoord.y)
                                                        If MyCoord.onmap = True Then
                                                            apList.AddCoord(MyCoord.x, MyCoord.y, 0)
                                                        End If
                                                    Loop
                                                    If apList.counter > -1 Then
                                                        CanMove = False
                                                        For MapY = apList.counter To 0 Step -1
                                                            If game.EditObj.TempValue2(Map).Value(apList.coord(MapY).x, apList.coord(MapY).y) <> game.Data.Turn Then
                                                                'Do something to stop block
                                                                game.Data.MapObj(0).HexObj(apList.coord(MapY).x, apList.coord(MapY).y).FuzzyBlock = 1
                                                                game.HandyFunctionsObj.MakeFuzzyOwner(False, False, game.Data.Turn)
                                                                MyPath = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, TrafficCost, 99, CInt(game.Data.RuleVar(3)), game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, game.Data.UnitObj(j).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, DoNewMethod, False, 0, 1.0!, 0, 0, False, 0)
                                                                If UnitChain(j) > 0 Then AddTraceOffset(UnitChain(j))
                                                                CanMove = True
                                                                Exit For
                                                            End If
                                                        Next MapY
                                                    End If
                                                    If CanMove = False Then
                                                        If game.EditObj.TempValue(game.Data.UnitObj(BesMoveForthList.Id(counter)).Map).Value(game.Data.UnitObj(BesMoveForthList.Id(counter)).X, game.Data.UnitObj(BesMoveForthList.Id(counter)).Y) > game.Data.RuleVar(3) Then
                                                            BesMoveForthList.Data2(counter) = 1
                                                        End If
                                                    End If
                                                    ' Limits the rebuild loop to 999 rounds. A recipient
                                                    ' still being rerouted after that is treated as out
                                                    ' of reach.
                                                    If buildDays > 999 Then
                                                        CanMove = False
                                                        BesMoveForthList.Data2(counter) = 1
                                                    End If
                                                Loop
                                            End If
                                        End If
                                        ' Only recipients still marked reachable get a delivery.
                                        ' unitno is the recipient and TrueSupply is its scaled
                                        ' share from Data1.
                                        If BesMoveForthList.Data2(counter) = 0 Then
                                            unitno = BesMoveForthList.Id(counter)
                                            sbrid = BesMoveForthList.Data1(counter)
                                            TrueSupply = sbrid
                                            ' The cap drops with trace cost. Above RuleVar(51) it
                                            ' is 75 percent, above RuleVar(52) 50, and above
                                            ' RuleVar(53) 25. Each later check overrides the
                                            ' earlier one, so the last threshold exceeded decides.
                                            maxPercent = 100
                                            If game.EditObj.TempValue(game.Data.UnitObj(BesMoveForthList.Id(counter)).Map).Value(game.Data.UnitObj(BesMoveForthList.Id(counter)).X, game.Data.UnitObj(BesMoveForthList.Id(counter)).Y) > game.Data.RuleVar(51) Then
                                                maxPercent = 75
                                            End If
                                            If game.EditObj.TempValue(game.Data.UnitObj(BesMoveForthList.Id(counter)).Map).Value(game.Data.UnitObj(BesMoveForthList.Id(counter)).X, game.Data.UnitObj(BesMoveForthList.Id(counter)).Y) > game.Data.RuleVar(52) Then
                                                maxPercent = 50
                                            End If
                                            If game.EditObj.TempValue(game.Data.UnitObj(BesMoveForthList.Id(counter)).Map).Value(game.Data.UnitObj(BesMoveForthList.Id(counter)).X, game.Data.UnitObj(BesMoveForthList.Id(counter)).Y) > game.Data.RuleVar(53) Then
                                                maxPercent = 25
                                            End If
                                            ' Under RuleVar(434), a recipient whose
                                            ' SOSupReqPercent fits within the cap gets 100
                                            ' percent. Otherwise the cap is divided by that
                                            ' percentage: cap 50 with SOSupReqPercent 80 gives
                                            ' floor(5000/80) = 62. A zero percentage always takes
                                            ' the first branch, so it is never a divisor.
                                            If game.Data.RuleVar(434) > 0 Then
                                                If game.Data.UnitObj(unitno).SOSupReqPercent <= maxPercent Then
                                                    maxPercent = 100
                                                Else
                                                    maxPercent = CInt(Math.Floor(CDbl(100 * maxPercent) / CDbl(game.Data.UnitObj(unitno).SOSupReqPercent)))
                                                End If
                                            End If
                                            ' For example, TrueSupply 33 at 62 percent gives
                                            ' floor(2046/100) = 20. SupplySent is what leaves the
                                            ' HQ, before any loss on the way.
                                            sbrid = CInt(Int(Math.Floor(CDbl(TrueSupply * maxPercent) / 100)))
                                            SupplySent = sbrid
                                            ' GetAntiSupply gives the percentage lost between HQ
                                            ' and recipient. The truncated loss is removed from
                                            ' the delivery, added to the regime's SASSupplyLost,
                                            ' and passed to SetAntiSupplyKills. For example, 20 at
                                            ' 15 percent loses 3 and delivers 17.
                                            CurPrcent = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, game.Data.UnitObj(j).Map, game.Data.UnitObj(unitno).X, game.Data.UnitObj(unitno).Y, game.Data.UnitObj(unitno).Map)
                                            UnitOutOfSupplyMove = CInt(Int(sbrid * (CurPrcent / 100)))
                                            sbrid = sbrid - UnitOutOfSupplyMove
                                            game.Data.RegimeObj(game.Data.Turn).SASSupplyLost += UnitOutOfSupplyMove
                                            game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, game.Data.UnitObj(j).Map, game.Data.UnitObj(unitno).X, game.Data.UnitObj(unitno).Y, game.Data.UnitObj(unitno).Map, UnitOutOfSupplyMove, 0, 0)

                                            ' For human regimes under RuleVar(324) 1, the
                                            ' recipient's trace cost is kept so that, if it is an
                                            ' HQ, its own shipments at the next level start from
                                            ' this distance.
                                            If game.Data.RuleVar(324) = 1 And game.Data.RegimeObj(game.Data.Turn).AI = False Then
                                                UnitChain(unitno) = game.EditObj.TempValue(game.Data.UnitObj(unitno).Map).Value(game.Data.UnitObj(unitno).X, game.Data.UnitObj(unitno).Y)
                                            End If
                                            If game.Data.UnitObj(unitno).Supply < 0 Then
                                                game.Data.UnitObj(unitno).Supply = 0
                                            End If
                                            ' Delivered supply first covers the recipient's own
                                            ' need plus its own SupplyRequest and goes into
                                            ' Supply. Only the excess goes to StockpileCurrent,
                                            ' capped by GetMaxStockpile. For example, 17 delivered
                                            ' against 12 needed adds 12 to Supply and 5 to the
                                            ' stockpile. Against a need of 20, all 17 go to
                                            ' Supply.
                                            SupplyAvailable = CInt(Math.Max(sbrid - (game.HandyFunctionsObj.UnitSupplyNeed(unitno, True, False) + SupplyRequest(unitno)), 0))
                                            oosPenalty = sbrid - SupplyAvailable
                                            game.Data.UnitObj(unitno).Supply = game.Data.UnitObj(unitno).Supply + oosPenalty
                                            game.Data.UnitObj(unitno).StockpileCurrent += SupplyAvailable
                                            If game.Data.UnitObj(unitno).StockpileCurrent > game.HandyFunctionsObj.GetMaxStockpile(unitno) Then
                                                game.Data.UnitObj(unitno).StockpileCurrent = game.HandyFunctionsObj.GetMaxStockpile(unitno)
                                            End If
                                            ' ConsumedFuel sums post-loss deliveries per unit and
                                            ' is set against RequestedSupply to form
                                            ' LastSupplyPercent.
                                            ConsumedFuel(unitno) = ConsumedFuel(unitno) + sbrid
                                            game.Data.UnitObj(unitno).SupplyLost += UnitOutOfSupplyMove
                                            game.Data.UnitObj(unitno).SupplyIn += sbrid
                                            ' The HQ is charged SupplySent, the amount before
                                            ' losses, while the recipient's SupplyIn gets only
                                            ' what arrived.
                                            game.Data.UnitObj(j).SupplyOut += SupplySent
                                            BesMoveForthList.Data1(counter) = BesMoveForthList.Data1(counter) - sbrid
                                            game.Data.UnitObj(j).Supply = game.Data.UnitObj(j).Supply - SupplySent
                                            ' Walks the trace back from the recipient to the HQ
                                            ' and adds SupplySent to LISpoints on both sides of
                                            ' each hex edge crossed. If a road's traffic band,
                                            ' floor(LISpoints / trafficPoints), rises on any edge,
                                            ' the trace is rebuilt so later recipients see the
                                            ' extra load. For example, trafficPoints 100 with 180
                                            ' rising to 210 moves from band 1 to band 2.
                                            If DoNewMethod = True Then
                                                TargetCoord.x = game.Data.UnitObj(unitno).X
                                                TargetCoord.y = game.Data.UnitObj(unitno).Y
                                                ExpandingMove = False
                                                priCount = 0
                                                Do While game.EditObj.TempCameFrom(0).Value(TargetCoord.x, TargetCoord.y).onmap = True
                                                    priCount += 1
                                                    MyCoord = game.EditObj.TempCameFrom(0).Value(TargetCoord.x, TargetCoord.y)
                                                    ' HexFacing's result minus 1 is used as the facing
                                                    ' index into LISpoints on this side. The
                                                    ' neighbouring hex uses the opposite side, three
                                                    ' facings on modulo 6: facing 4 pairs with 1.
                                                    FromFacing = game.HandyFunctionsObj.HexFacing(TargetCoord.x, TargetCoord.y, 0, MyCoord.x, MyCoord.y, 0) - 1
                                                    TargetFacing = FromFacing + 3
                                                    If TargetFacing > 5 Then
                                                        TargetFacing = TargetFacing - 6
                                                    End If
                                                    fromLIS = game.Data.MapObj(0).HexObj(TargetCoord.x, TargetCoord.y).LISpoints(FromFacing)
                                                    ToLIS = game.Data.MapObj(0).HexObj(MyCoord.x, MyCoord.y).LISpoints(TargetFacing)
                                                    game.Data.MapObj(0).HexObj(TargetCoord.x, TargetCoord.y).LISpoints(FromFacing) += SupplySent
                                                    game.Data.MapObj(0).HexObj(MyCoord.x, MyCoord.y).LISpoints(TargetFacing) += SupplySent
                                                    ' A road type of -1 is skipped, and so is a road
                                                    ' with trafficPoints of 0 or less, so such edges
                                                    ' never trigger a rebuild.
                                                    priCount = game.Data.MapObj(0).HexObj(TargetCoord.x, TargetCoord.y).RoadType(FromFacing)
                                                    If priCount > -1 Then
                                                        If game.Data.RoadTypeObj(priCount).trafficPoints > 0 Then
                                                            MaxTraffic = CInt(Math.Floor(CDbl(fromLIS * 1) / CDbl(game.Data.RoadTypeObj(priCount).trafficPoints)))
                                                            FromTraffic = CInt(Math.Floor(CDbl(game.Data.MapObj(0).HexObj(TargetCoord.x, TargetCoord.y).LISpoints(FromFacing) * 1) / CDbl(game.Data.RoadTypeObj(priCount).trafficPoints)))
                                                            If FromTraffic > MaxTraffic Then
                                                                ExpandingMove = True
                                                            End If
                                                        End If
                                                    End If
                                                    priCount = game.Data.MapObj(0).HexObj(MyCoord.x, MyCoord.y).RoadType(TargetFacing)
                                                    If priCount > -1 Then
                                                        If game.Data.RoadTypeObj(priCount).trafficPoints > 0 Then
                                                            MaxTraffic = CInt(Math.Floor(CDbl(ToLIS * 1) / CDbl(game.Data.RoadTypeObj(priCount).trafficPoints)))
                                                            FromTraffic = CInt(Math.Floor(CDbl(game.Data.MapObj(0).HexObj(MyCoord.x, MyCoord.y).LISpoints(TargetFacing) * 1) / CDbl(game.Data.RoadTypeObj(priCount).trafficPoints)))
                                                            If FromTraffic > MaxTraffic Then
                                                                ExpandingMove = True
                                                            End If
                                                        End If
                                                    End If
                                                    TargetCoord = game.EditObj.TempCameFrom(0).Value(TargetCoord.x, TargetCoord.y)
                                                    If priCount > 999 Then
                                                        Exit Do
                                                    End If
                                                Loop
                                                ' Rebuilds the trace from the HQ with the same
                                                ' arguments and reapplies this HQ's UnitChain
                                                ' offset, so the remaining recipients use updated
                                                ' costs.
                                                If ExpandingMove = True Then
                                                    MyPath = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, TrafficCost, 99, CInt(game.Data.RuleVar(3)), game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, game.Data.UnitObj(j).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, DoNewMethod, False, 0, 1.0!, 0, 0, False, 0)
                                                    If UnitChain(j) > 0 Then AddTraceOffset(UnitChain(j))
                                                End If
                                            End If
                                        End If
                                    Next counter
                                End If


                            End If
                        End If
                    End If
                End If
            Next j
        Next i

        ' LastSupplyPercent is delivered over requested, times 100, truncated. For example, 17 of
        ' 20 gives 85. Units with no positive request get -1, which excludes them from fuel below.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                If Not RequestedSupply(i) <= 0 Then
                    game.Data.UnitObj(i).LastSupplyPercent = CInt(Int(CDbl(ConsumedFuel(i)) / CDbl(RequestedSupply(i)) * 100))
                Else
                    game.Data.UnitObj(i).LastSupplyPercent = -1
                End If

            End If
        Next i

        'Fuel WorkOut
        If game.Data.RuleVar(435) > 0 Then
            ' When RuleVar(435) is above 0, it names the regime slot that holds the fuel pool.
            ' SupplyNeedPriority sums each eligible unit's gap between UnitMaximumFuelReserve and
            ' its current Fuel, counting only positive gaps.
            SupplyNeedPriority = 0
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then
                    x = game.HandyFunctionsObj.UnitMaximumFuelReserve(i)
                    If x > 0 Then
                        y = x - game.Data.UnitObj(i).Fuel
                        If y > 0 Then
                            SupplyNeedPriority += y
                        End If
                    End If
                End If
            Next i
            If SupplyNeedPriority > 0 Then
                'Fuel request
                FuelRatio = 0
                ' FuelRatio is the pool divided by the total gap, capped at 1. For example, a pool
                ' of 500 against a gap of 2000 gives 0.25. An empty or negative pool gives 0, so
                ' nothing is sent.
                If game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(435))) > 0 Then
                    FuelRatio = CSng(CDbl(game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(435)))) / CDbl(SupplyNeedPriority))
                Else
                    FuelRatio = 0
                End If
                If FuelRatio > 1 Then
                    FuelRatio = 1
                End If

                For i = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then
                        game.Data.UnitObj(i).FuelRequested = 0
                        game.Data.UnitObj(i).FuelReceived = 0
                        x = game.HandyFunctionsObj.UnitMaximumFuelReserve(i)
                        y = Math.Max(0, x - game.Data.UnitObj(i).Fuel)
                        game.Data.UnitObj(i).FuelRequested = y
                        ' Fuel sent is floor(gap × FuelRatio × LastSupplyPercent / 100). For
                        ' example, a gap of 200 at 0.25 and 85 percent gives floor(42.5) = 42. The
                        ' amount is added to the unit and taken from the regime slot.
                        If y > 0 And game.Data.UnitObj(i).LastSupplyPercent > 0 Then
                            FuelToSend = CInt(Math.Floor(y * FuelRatio * game.Data.UnitObj(i).LastSupplyPercent / 100.0!))
                            game.Data.UnitObj(i).FuelReceived = FuelToSend
                            game.Data.UnitObj(i).Fuel += FuelToSend
                            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(435))) -= FuelToSend
                        End If
                    End If
                Next i
            End If


        End If

    End Sub
    ''' <summary>
    ''' Adds offset to every TempValue cell on every map, not only the cells on the trace, so all
    ''' later range and percentage checks compare costs that include the upper HQ's distance.
    ''' </summary>
    Private Sub AddTraceOffset(ByVal offset As Integer)
        Dim m As Integer
        Dim mx As Integer
        Dim my As Integer
        For m = 0 To game.Data.MapCounter
            For mx = 0 To game.Data.MapObj(m).MapWidth
                For my = 0 To game.Data.MapObj(m).MapHeight
                    game.EditObj.TempValue(m).Value(mx, my) = game.EditObj.TempValue(m).Value(mx, my) + offset
                Next my
            Next mx
        Next m
    End Sub
    ''' <summary>
    ''' Writes one supply log row to the string list whose ID is held in RuleVar(499). The row holds
    ''' the turn, then the arguments as text, with a blank column between delivered and ap and blank
    ''' columns after texty.
    ''' </summary>
    Public Sub AddSupplyLog(ByVal fromUnitId As Integer, ByVal fromLocId As Integer, ByVal tooUnitId As Integer, ByVal tooLocId As Integer, ByVal type As Integer, ByVal phase As Integer, ByVal request As Integer, ByVal delivered As Integer, ByVal ap As Integer, ByVal texty As String)
        Dim idscore As Integer
        ' A RuleVar(499) value below 1 turns logging off.
        If game.Data.RuleVar(499) < 1 Then Exit Sub
        idscore = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(499)))
        If idscore = -1 Then Exit Sub 'Stringlist not found
        game.Data.StringListObj(idscore).AddRowWithData(game.Data.Turn.ToString(), fromUnitId.ToString(), fromLocId.ToString(), tooUnitId.ToString(), tooLocId.ToString(), type.ToString(), phase.ToString(), request.ToString(), delivered.ToString(), "", ap.ToString(), texty, "", "", "", "", "", "", "", "", "")
    End Sub


End Class
