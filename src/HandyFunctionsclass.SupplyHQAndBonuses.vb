''' <summary>
''' Supply, fuel and stockpiles; HQ chains, HQ power and staff; attack bonuses (concentric and
''' divisional).
''' </summary>
Partial Public Class HandyFunctionsclass

    '--------------------------------------------------------------------- supply and fuel

    ''' <summary>Supply an SF uses per turn: BasicSupplyNeed x Qty.</summary>
    Public Function SFSupplyUse(ByVal sf As Integer) As Integer
        Return SFT(sf).BasicSupplyNeed * game.Data.SFObj(sf).Qty
    End Function

    ''' <summary>Supply the unit uses per turn at pct% consumption (-1 = its SupplyConsume); withPassengers adds the units it carries.</summary>
    Public Function UnitSupplyUse(ByVal unr As Integer, Optional ByVal withPassengers As Boolean = False, Optional ByVal pct As Integer = -1) As Integer
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If pct = -1 Then pct = If(game.Data.RuleVar(434) > 0, u.SupplyConsume, 100)
        Dim tot As Single = SumSF(unr, Function(sf) SFT(sf).BasicSupplyNeed)
        tot = tot * pct / 100
        If withPassengers Then
            For i As Integer = 0 To u.PassengerCounter
                tot += UnitSupplyUse(u.PassengerList(i), False, pct)
            Next
        End If
        Return CInt(tot)
    End Function

    ''' <summary>Supply the unit can keep in store: SupplyCarry x Qty, at pct% when given.</summary>
    Public Function UnitSupplyStore(ByVal unr As Integer, Optional ByVal pct As Integer = -1) As Integer
        Dim s As Single = SumSF(unr, Function(sf) SFT(sf).SupplyCarry)
        If pct > -1 Then s = s * pct / 100
        Return CInt(s)
    End Function

    ''' <summary>Supply the unit should hold (store plus a turn's use); minusCurrent subtracts what it has (not below 0).</summary>
    Public Function UnitSupplyNeed(ByVal unr As Integer, ByVal minusCurrent As Boolean, ByVal withPassengers As Boolean) As Integer
        Dim n As Integer = UnitSupplyStore(unr) + UnitSupplyUse(unr, withPassengers)
        If minusCurrent Then n -= game.Data.UnitObj(unr).Supply
        Return Math.Max(0, n)
    End Function

    ''' <summary>Supply an HQ holds beyond its own use, which it can pass on.</summary>
    Public Function GetRealHQSupplyPts(ByVal unr As Integer) As Integer
        Return Math.Max(0, game.Data.UnitObj(unr).Supply - UnitSupplyUse(unr, False))
    End Function

    Public Function UnitMaximumFuelReserve(ByVal unr As Integer) As Integer
        Return CInt(SumSF(unr, Function(sf) SFT(sf).FuelCarry))
    End Function

    Public Function DoesUnitUseFuel(ByVal unr As Integer) As Boolean
        Return SumSF(unr, Function(sf) SFT(sf).FuelForMove + SFT(sf).FuelForAttack) > 0
    End Function

    ''' <summary>Fuel a move costing apCost AP burns, as ExecuteMovement burns it: for each SF with FuelForMove above 0 and a fuel slot (FuelRegimeVar > -1), FuelForMove x (apCost / 10), at least FuelForMove, x Qty; none for 0 AP.</summary>
    Public Function UnitFuelPrognosis(ByVal unr As Integer, ByVal apCost As Integer) As Integer
        Return CInt(SumSF(unr, Function(sf) If(apCost > 0, Math.Max(SFT(sf).FuelForMove, CInt(SFT(sf).FuelForMove * (apCost / 10))), 0), Function(sf) SFT(sf).FuelForMove > 0 And SFT(sf).FuelRegimeVar > -1))
    End Function

    Public Function GetStockpileUsePerRound(ByVal unr As Integer) As Integer
        Return CInt(SumSF(unr, Function(sf) SFT(sf).StockpileUsedPerRound))
    End Function

    Public Function GetMaxStockpile(ByVal unr As Integer) As Integer
        Return CInt(SumSF(unr, Function(sf) SFT(sf).StockpileMax))
    End Function

    ''' <summary>
    ''' RuleVar(949): the regime slot fuel is drawn from at x,y is the value of the hex lib var
    ''' "oil" + RuleVar(949) when that is above 0, else slot.
    ''' </summary>
    Public Function GetFuelSlot949(ByVal slot As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
        Dim lv As Integer = game.Data.FindLibVar("oil" & Trim(Str(CInt(game.Data.RuleVar(949)))), "")
        If lv > -1 AndAlso x > -1 Then
            Dim v As Integer = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(lv)
            If v > 0 Then Return v
        End If
        Return slot
    End Function

    ''' <summary>A unit's supply (or replacement) request percentage as its HQ chain limits it: pct (or its own setting when -1) times each HQ's setting.</summary>
    Private Function AggregatedRequest(ByVal unr As Integer, ByVal pct As Integer, ByVal replacement As Boolean) As Integer
        Dim own As Integer = If(pct > -1, pct, If(replacement, game.Data.UnitObj(unr).SOReplacementPercent, game.Data.UnitObj(unr).SOSupReqPercent))
        If replacement And (own = 0 Or own = 999) Then Return own
        Dim f As Double = own
        Dim hq As Integer = game.Data.UnitObj(unr).HQ, steps As Integer
        Do While hq > -1 And steps < 50
            Dim p As Integer = If(replacement, game.Data.UnitObj(hq).SOReplacementPercent, game.Data.UnitObj(hq).SOSupReqPercent)
            If p > 0 And p <> 999 Then f = f * p / 100
            hq = game.Data.UnitObj(hq).HQ
            steps += 1
        Loop
        Return CInt(f)
    End Function

    Public Function GetAggregatedSupplyRequest(ByVal unr As Integer, ByVal pct As Integer) As Integer
        Return AggregatedRequest(unr, pct, False)
    End Function

    ''' <summary>As GetAggregatedSupplyRequest for replacements; 0 (disband) and 999 (priority) of the unit itself pass unchanged.</summary>
    Public Function GetAggregatedReplacementRequest(ByVal unr As Integer, ByVal pct As Integer) As Integer
        Return AggregatedRequest(unr, pct, True)
    End Function

    ''' <summary>
    ''' Anti-supply on the way from x1,y1 to x2,y2, as the percentage of a transfer lost (max 100):
    ''' on each hex of the straight line, the anti-supply points hostile regimes put on the hex
    ''' plus those of hostile units whose AntiSupplyRange reaches it. killer gets the regime
    ''' contributing most.
    ''' </summary>
    Private Function AntiSupplyOnRoute(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, ByRef killer As Integer) As Integer
        killer = -1
        If x1 < 0 Or x2 < 0 Then Return 0
        Dim owner As Integer = game.Data.MapObj(map1).HexObj(x1, y1).Regime
        Dim per(game.Data.RegimeCounter) As Single
        Dim d As Integer = Math.Max(1, Distance(x1, y1, map1, x2, y2, map2))
        For s As Integer = 0 To d
            Dim px As Integer = CInt(Math.Round(x1 + (x2 - x1) * s / d)), py As Integer = CInt(Math.Round(y1 + (y2 - y1) * s / d))
            Dim h As HexClass = game.Data.MapObj(map1).HexObj(px, py)
            For r As Integer = 0 To game.Data.RegimeCounter
                If IsHostileNotSelf(owner, r) Then per(r) += h.DammagePerRegime(r)
            Next
        Next
        For u As Integer = 0 To game.Data.UnitCounter
            Dim uo As UnitClass = game.Data.UnitObj(u)
            If uo.X > -1 AndAlso uo.PreDef = -1 AndAlso uo.Map = map1 AndAlso IsHostileNotSelf(owner, uo.Regime) Then
                Dim best As Integer = 9999
                For s As Integer = 0 To d
                    best = Math.Min(best, Distance(uo.X, uo.Y, map1, CInt(Math.Round(x1 + (x2 - x1) * s / d)), CInt(Math.Round(y1 + (y2 - y1) * s / d)), map1))
                Next
                per(uo.Regime) += SumSF(u, Function(sf) SFT(sf).AntiSupply, Function(sf) SFT(sf).AntiSupplyRange >= best)
            End If
        Next
        Dim tot As Single
        For r As Integer = 0 To game.Data.RegimeCounter
            tot += per(r)
            If per(r) > 0 AndAlso (killer = -1 OrElse per(r) > per(killer)) Then killer = r
        Next
        Return CInt(Math.Min(100, tot))
    End Function

    Public Function GetAntiSupply(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer) As Integer
        Dim killer As Integer
        Return AntiSupplyOnRoute(x1, y1, map1, x2, y2, map2, killer)
    End Function

    ''' <summary>Books a transfer's losses to anti-supply: supply lost/killed on the target hex and the regimes, or qty of SF type sfType in the loss/kill statistics of this round.</summary>
    Public Sub SetAntiSupplyKills(ByVal x1 As Integer, ByVal y1 As Integer, ByVal map1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal map2 As Integer, ByVal supplyLost As Integer, ByVal sfType As Integer, ByVal qtyLost As Integer)
        Dim killer As Integer
        AntiSupplyOnRoute(x1, y1, map1, x2, y2, map2, killer)
        Dim owner As Integer = game.Data.MapObj(map1).HexObj(x1, y1).Regime
        Dim h As HexClass = game.Data.MapObj(map2).HexObj(x2, y2)
        If supplyLost > 0 Then
            If owner > -1 Then h.SupplyLost(owner) += supplyLost : game.Data.RegimeObj(owner).SASSupplyLost += supplyLost
            If killer > -1 Then h.SupplyKilled(killer) += supplyLost : game.Data.RegimeObj(killer).SASSupplyKilled += supplyLost
        End If
        If qtyLost > 0 And sfType > -1 Then
            If owner > -1 Then game.Data.RegimeObj(owner).SLoss(sfType, game.Data.Round) += qtyLost
            If killer > -1 Then game.Data.RegimeObj(killer).SKills(sfType, game.Data.Round) += qtyLost
        End If
    End Sub

    ''' <summary>Marks in TempValue(map) the air supply range from x,y: the RuleVar(857) move type up to RuleVar(858) AP.</summary>
    Public Sub AirSupplyNeeded(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer)
        MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(857)), 2, CInt(game.Data.RuleVar(858)), x, y, map)
    End Sub

    ''' <summary>The supply layer for unit unr: EditObj.TempSup holds the supply trace cost from the unit's HQ (or the unit itself), TempSupCameFrom the way back.</summary>
    Public Sub MakeSupplyLayer(ByVal unr As Integer, Optional ByVal f1 As Boolean = False)
        Dim src As Integer = unr
        If game.Data.UnitObj(unr).HQ > -1 Then src = game.Data.UnitObj(unr).HQ
        Dim sources As New List(Of Integer)
        sources.Add(src)
        SupplyLayerFrom(game.Data.UnitObj(src).Regime, sources)
    End Sub

    ''' <summary>The regime's supply layer: EditObj.TempSup gets, per hex, the cheapest supply trace cost from any of its HQs (or from x,y when given), TempSupCameFrom the way back to it.</summary>
    Public Sub MakeSupplyLayer3(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal f3 As Boolean, ByVal f4 As Boolean)
        Dim sources As New List(Of Integer)
        If x = -1 Then
            For u As Integer = 0 To game.Data.UnitCounter
                Dim uo As UnitClass = game.Data.UnitObj(u)
                If uo.Regime = game.Data.Turn And uo.IsHQ And uo.PreDef = -1 And uo.X > -1 Then sources.Add(u)
            Next
        End If
        SupplyLayerFrom(game.Data.Turn, sources, x, y, map)
    End Sub

    ''' <summary>Fills TempSup/TempSupCameFrom with the cheapest supply traces from the units in sources (or from hex x,y); TempValue and TempCameFrom are left as they were.</summary>
    Private Sub SupplyLayerFrom(ByVal regnr As Integer, ByVal sources As List(Of Integer), Optional ByVal x As Integer = -1, Optional ByVal y As Integer = -1, Optional ByVal map As Integer = 0)
        EnsureTempMatrices()
        Dim keepV(game.Data.MapCounter) As MapMatrix2, keepC(game.Data.MapCounter) As MapMatrix2Coordinate
        ReDim game.EditObj.TempSup(game.Data.MapCounter), game.EditObj.TempSupCameFrom(game.Data.MapCounter)
        Dim blank() As MapMatrix2 = NewMatrices(9999)
        For m As Integer = 0 To game.Data.MapCounter
            keepV(m) = game.EditObj.TempValue(m).Clone
            keepC(m) = game.EditObj.TempCameFrom(m).Clone
            game.EditObj.TempSup(m) = blank(m)
            game.EditObj.TempSupCameFrom(m) = New MapMatrix2Coordinate(game.Data.MapObj(m).MapWidth, game.Data.MapObj(m).MapHeight)
        Next
        If x > -1 Then sources.Add(-1)
        For Each s As Integer In sources
            Dim sx As Integer = x, sy As Integer = y, sm As Integer = map
            If s > -1 Then sx = game.Data.UnitObj(s).X : sy = game.Data.UnitObj(s).Y : sm = game.Data.UnitObj(s).Map
            If sx > -1 Then
                MakeMovePrediction2(regnr, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), sx, sy, sm, True, True, False, True)
                For i As Integer = 0 To game.Data.MapObj(sm).MapWidth
                    For j As Integer = 0 To game.Data.MapObj(sm).MapHeight
                        If game.EditObj.TempValue(sm).Value(i, j) < game.EditObj.TempSup(sm).Value(i, j) Then
                            game.EditObj.TempSup(sm).Value(i, j) = game.EditObj.TempValue(sm).Value(i, j)
                            game.EditObj.TempSupCameFrom(sm).Value(i, j) = game.EditObj.TempCameFrom(sm).Value(i, j)
                        End If
                    Next
                Next
            End If
        Next
        For m As Integer = 0 To game.Data.MapCounter
            game.EditObj.TempValue(m) = keepV(m)
            game.EditObj.TempCameFrom(m) = keepC(m)
        Next
    End Sub

    '--------------------------------------------------------------------- HQ chain and staff

    ''' <summary>True when hq stands above unr in its chain of command (at most RuleVar(304) levels when set).</summary>
    Public Function IsUnitInHQChain(ByVal unr As Integer, ByVal hq As Integer) As Boolean
        If unr < 0 Or hq < 0 Then Return False
        Dim maxSteps As Integer = If(game.Data.RuleVar(304) > 0, CInt(game.Data.RuleVar(304)), 50)
        Dim cur As Integer = game.Data.UnitObj(unr).HQ
        For s As Integer = 1 To maxSteps
            If cur = -1 Then Return False
            If cur = hq Then Return True
            cur = game.Data.UnitObj(cur).HQ
        Next
        Return False
    End Function

    ''' <summary>HQ power (%) for unit unr under its HQ: 100 within RuleVar(73) hexes, then RuleVar(74) less per hex; 0 without HQ. prognosis uses planned positions (TempX/TempY).</summary>
    Public Function Gethqpow(ByVal unr As Integer, ByVal prognosis As Boolean) As Integer
        Return Gethqpowifhqis(unr, game.Data.UnitObj(unr).HQ, prognosis)
    End Function

    Public Function Gethqpowifhqis(ByVal unr As Integer, ByVal hq As Integer, ByVal prognosis As Boolean) As Integer
        If hq < 0 Then Return 0
        Dim u As UnitClass = game.Data.UnitObj(unr), h As UnitClass = game.Data.UnitObj(hq)
        Dim ux As Integer = u.X, uy As Integer = u.Y, hx As Integer = h.X, hy As Integer = h.Y
        If prognosis Then
            If u.TempX > -1 Then ux = u.TempX : uy = u.TempY
            If h.TempX > -1 Then hx = h.TempX : hy = h.TempY
        End If
        If ux < 0 Or hx < 0 Then Return 0
        Dim free As Single = game.Data.RuleVar(73)
        If game.Data.RegimeObj(u.Regime).AI And game.Data.RuleVar(987) > 0 Then free = game.Data.RuleVar(987)
        Dim d As Integer = Distance(ux, uy, u.Map, hx, hy, h.Map)
        Return CInt(Math.Max(0, 100 - Math.Max(0, d - free) * game.Data.RuleVar(74)))
    End Function

    ''' <summary>Staff points of a unit: StaffPts x Qty.</summary>
    Public Function GetStaffPoints(ByVal unr As Integer) As Integer
        Return CInt(SumSF(unr, Function(sf) SFT(sf).StaffPts))
    End Function

    ''' <summary>Staff points an HQ needs: the power of the units directly under it.</summary>
    Public Function GetStaffNeeded(ByVal hq As Integer) As Integer
        Dim tot As Integer
        For u As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).HQ = hq And u <> hq And game.Data.UnitObj(u).PreDef = -1 Then tot += GetPowerPtsAbsolute(u, False, True)
        Next
        Return tot
    End Function

    ''' <summary>Staff coverage of an HQ in %: (staff points + extraStaff) over (staff needed + extraNeed).</summary>
    Public Function GetStaffPercent(ByVal hq As Integer, ByVal f1 As Boolean, ByVal extraStaff As Integer, ByVal extraNeed As Integer) As Integer
        If hq < 0 Then Return 0
        Dim need As Integer = GetStaffNeeded(hq) + extraNeed
        If need <= 0 Then Return 100
        Return CInt(100 * (GetStaffPoints(hq) + extraStaff) / need)
    End Function

    ''' <summary>
    ''' Staff bonus factor of an HQ (0.3 = +30%): staff points weighted by Xp and the types'
    ''' StaffCombatMod (or StaffMoraleMod), raised by the officer's CombatMod (MoraleMod) scaled to
    ''' his StaffSize, plus RuleVar(140) (141) scaled by staff coverage.
    ''' </summary>
    Private Function StaffMod(ByVal hq As Integer, ByVal morale As Boolean) As Single
        If hq < 0 Then Return 0
        Dim staff As Single = GetStaffPoints(hq)
        Dim need As Single = Math.Max(1, GetStaffNeeded(hq))
        Dim cover As Single = Math.Min(1, staff / need)
        Dim bonus As Single
        If staff > 0 Then bonus = SumSF(hq, Function(sf) SFT(sf).StaffPts * (game.Data.SFObj(sf).Xp / 100.0F) * If(morale, SFT(sf).StaffMoraleMod, SFT(sf).StaffCombatMod) * cover) / staff
        Dim his As Integer = game.Data.UnitObj(hq).Historical
        If his > -1 AndAlso game.Data.HistoricalUnitObj(his).StaffSize > 0 AndAlso (game.Data.HistoricalUnitObj(his).Type < 6 Or game.Data.RuleVar(927) = 0) Then
            Dim o As Single = If(morale, game.Data.HistoricalUnitObj(his).MoraleMod, game.Data.HistoricalUnitObj(his).CombatMod)
            o *= Math.Min(1, game.Data.HistoricalUnitObj(his).StaffSize / need)
            bonus *= (100 + o) / 100
        End If
        Return bonus + If(morale, game.Data.RuleVar(141), game.Data.RuleVar(140)) * cover
    End Function

    Public Function GetStaffCombatMod(ByVal hq As Integer) As Single
        Return StaffMod(hq, False)
    End Function

    Public Function GetStaffMoraleMod(ByVal hq As Integer) As Single
        Return StaffMod(hq, True)
    End Function

    ''' <summary>Combat bonus (%) an HQ gives at full HQ power: its staff combat factor at capped coverage.</summary>
    Public Function GetRealHqCombatImprovementPercentage(ByVal hq As Integer) As Integer
        If hq < 0 Then Return 0
        If game.Data.RuleVar(927) = 1 AndAlso game.Data.UnitObj(hq).Historical > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(hq).Historical).Type <> 5 Then Return 0
        Return CInt(100 * GetStaffCombatMod(hq))
    End Function

    ''' <summary>Combat bonus (%) unit unr gets from its HQ, scaled by HQ power.</summary>
    Public Function GetCombatImprovePercent(ByVal unr As Integer) As Integer
        Return CInt(GetRealHqCombatImprovementPercentage(game.Data.UnitObj(unr).HQ) * Gethqpow(unr, False) / 100)
    End Function

    ''' <summary>PP a change of HQ costs: RuleVar(904) per unit moved (all units of its historical unit with wholeUnit); free for a unit without HQ.</summary>
    Public Function ExtraHQSwitchPPCost(ByVal unr As Integer, Optional ByVal wholeUnit As Boolean = False) As Integer
        If game.Data.UnitObj(unr).HQ = -1 Then Return 0
        Dim n As Integer = 1
        If wholeUnit AndAlso game.Data.UnitObj(unr).Historical > -1 Then n = Math.Max(1, GetHistoricalsSubUnitCount(game.Data.UnitObj(unr).Historical))
        Return CInt(n * game.Data.RuleVar(904))
    End Function

    ''' <summary>Weight of unit unr in HQ hq's command after joining it: its power (amount) or that as a % of the HQ's group power with it.</summary>
    Public Function AddUnitToHQIsHowMuchPercentage(ByVal hq As Integer, ByVal unr As Integer, ByVal amount As Boolean) As Integer
        Dim p As Integer = GetPowerPtsAbsolute(unr, False, True)
        If amount Then Return p
        Return CInt(100 * p / Math.Max(1, GetGroupPowerPoints(hq) + p))
    End Function

    ''' <summary>
    ''' Front zones (RuleVar(983)): a unit is in its correct zone when x,y lies in the same zone
    ''' (area slot RuleVar(964)) as its commanding HQ of historical type RuleVar(984).
    ''' </summary>
    Public Function CheckIfInCorrectFrontzone(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As Boolean
        If game.Data.RuleVar(983) < 1 Or x < 0 Then Return True
        Dim hq As Integer = game.Data.UnitObj(unr).HQ, steps As Integer
        Do While hq > -1 And steps < 50
            Dim his As Integer = game.Data.UnitObj(hq).Historical
            If his > -1 AndAlso game.Data.HistoricalUnitObj(his).Type = CInt(game.Data.RuleVar(984)) Then Exit Do
            hq = game.Data.UnitObj(hq).HQ
            steps += 1
        Loop
        If hq < 0 OrElse game.Data.UnitObj(hq).X < 0 Then Return True
        Dim slot As Integer = CInt(game.Data.RuleVar(964))
        Return game.Data.MapObj(0).HexObj(x, y).AreaCode(slot) = game.Data.MapObj(0).HexObj(game.Data.UnitObj(hq).X, game.Data.UnitObj(hq).Y).AreaCode(slot)
    End Function

    '--------------------------------------------------------------------- attack bonuses

    ''' <summary>Concentric bonus for n attack sides: RuleVar(130 + n) from 2 sides up (0 below).</summary>
    Private Function ConcentricFor(ByVal n As Integer) As Single
        If n < 2 Then Return 1
        Return 1 + game.Data.RuleVar(130 + Math.Min(n, 6))
    End Function

    ''' <summary>Concentric multiplier for an attack from the sides marked (data above 0) in sides.</summary>
    Public Function GetConcentricBonus(ByVal sides As Neighbours, ByVal f1 As Boolean, ByVal f2 As Boolean) As Single
        Dim n As Integer
        For i As Integer = 0 To 5
            If sides.data(i) > 0 Then n += 1
        Next
        Return ConcentricFor(n)
    End Function

    ''' <summary>Concentric multiplier for the attack of EditObj.TempUnitList on EditObj.TargetX/Y.</summary>
    Public Function GetConcentricBonus2() As Single
        Return ConcentricFor(AttackSides(False))
    End Function

    Public Function GetConcentricBonus2Prognosis(ByVal prognosis As Boolean, ByVal f1 As Boolean) As Single
        Return ConcentricFor(AttackSides(prognosis))
    End Function

    ''' <summary>Divisional bonus (%) for n units of one historical unit attacking together: RuleVar(142 + n - 1) steps.</summary>
    Private Function DivBonusFor(ByVal n As Integer) As Integer
        If n < 2 Then Return 0
        Return Math.Max(0, CInt(game.Data.RuleVar(142 + Math.Min(n - 1, 4))))
    End Function

    ''' <summary>Divisional bonus for the attack of EditObj.TempUnitList on x,y: the largest group of units of one historical unit taking part.</summary>
    Public Function GetDivBonusForAttack(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        Dim cnt As New Dictionary(Of Integer, Integer), best As Integer
        If IsNothing(game.EditObj.TempUnitList) Then Return 0
        For i As Integer = 0 To game.EditObj.TempUnitList.counter
            Dim his As Integer = game.Data.UnitObj(game.EditObj.TempUnitList.unr(i)).Historical
            If his > -1 Then
                cnt(his) = If(cnt.ContainsKey(his), cnt(his), 0) + 1
                best = Math.Max(best, cnt(his))
            End If
        Next
        Return DivBonusFor(best)
    End Function

    ''' <summary>As GetDivBonusForAttack for the turn regime's units planned (TempX/TempY) next to x,y.</summary>
    Public Function GetDivBonusForAttackPrognosis(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim cnt As New Dictionary(Of Integer, Integer), best As Integer
        For i As Integer = 0 To game.Data.UnitCounter
            Dim u As UnitClass = game.Data.UnitObj(i)
            If u.PreDef = -1 And u.Regime = game.Data.Turn And u.Historical > -1 AndAlso u.TempX > -1 AndAlso HexFacing(x, y, 0, u.TempX, u.TempY, 0) > 0 Then
                cnt(u.Historical) = If(cnt.ContainsKey(u.Historical), cnt(u.Historical), 0) + 1
                best = Math.Max(best, cnt(u.Historical))
            End If
        Next
        Return DivBonusFor(best)
    End Function

    ''' <summary>Divisional bonus unit unr can expect when its whole historical unit attacks with it.</summary>
    Public Function GetDivBonusPrognosis(ByVal unr As Integer) As Integer
        Return DivBonusFor(GetHistoricalsSubUnitCount(game.Data.UnitObj(unr).Historical))
    End Function
End Class
