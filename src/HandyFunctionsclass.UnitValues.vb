''' <summary>
''' Unit values: power, averages over a unit's subformations (SFs), action points, ranges,
''' stacking (frontage), weight and carry capacity, and the unit tests built on them.
''' </summary>
Partial Public Class HandyFunctionsclass

    Private Function SFT(ByVal sf As Integer) As SFTypeClass
        Return game.Data.SFTypeObj(game.Data.SFObj(sf).Type)
    End Function

    ''' <summary>Sum over the unit's SFs (optionally only those passing keep) of value(sf) x Qty.</summary>
    Private Function SumSF(ByVal unr As Integer, ByVal value As Func(Of Integer, Single), Optional ByVal keep As Func(Of Integer, Boolean) = Nothing) As Single
        Dim tot As Single
        Dim u As UnitClass = game.Data.UnitObj(unr)
        For i As Integer = 0 To u.SFCount
            Dim sf As Integer = u.SFList(i)
            If IsNothing(keep) OrElse keep(sf) Then tot += value(sf) * game.Data.SFObj(sf).Qty
        Next
        Return tot
    End Function

    ''' <summary>Average over the unit's SFs of value(sf), weighted by Qty (0 when there are none).</summary>
    Private Function AvgSF(ByVal unr As Integer, ByVal value As Func(Of Integer, Single), Optional ByVal keep As Func(Of Integer, Boolean) = Nothing) As Integer
        Dim qty As Single = SumSF(unr, Function(sf) 1, keep)
        If qty <= 0 Then Return 0
        Return CInt(SumSF(unr, value, keep) / qty)
    End Function

    ''' <summary>Lowest value(sf) over the unit's SFs passing keep; none gives 0.</summary>
    Private Function MinSF(ByVal unr As Integer, ByVal value As Func(Of Integer, Integer), Optional ByVal keep As Func(Of Integer, Boolean) = Nothing) As Integer
        Dim best As Integer = Integer.MaxValue
        Dim u As UnitClass = game.Data.UnitObj(unr)
        For i As Integer = 0 To u.SFCount
            If IsNothing(keep) OrElse keep(u.SFList(i)) Then best = Math.Min(best, value(u.SFList(i)))
        Next
        Return If(best = Integer.MaxValue, 0, best)
    End Function

    Private Function IsAirSF(ByVal sf As Integer) As Boolean
        Return SFT(sf).Theater = 2
    End Function

    '--------------------------------------------------------------------- power

    ''' <summary>Power points (PowerPts x Qty) of the unit; noAir leaves air SFs out, withPassengers adds the units it carries.</summary>
    Public Function GetPowerPtsAbsolute(ByVal unr As Integer, ByVal noAir As Boolean, ByVal withPassengers As Boolean) As Integer
        If unr < 0 Then Return 0
        Dim tot As Integer = CInt(SumSF(unr, Function(sf) SFT(sf).PowerPts, Function(sf) Not (noAir AndAlso IsAirSF(sf))))
        If withPassengers Then
            For i As Integer = 0 To game.Data.UnitObj(unr).PassengerCounter
                tot += GetPowerPtsAbsolute(game.Data.UnitObj(unr).PassengerList(i), noAir, False)
            Next
        End If
        Return tot
    End Function

    Public Function GetPowerPtsAbsoluteForAirOnly(ByVal unr As Integer) As Integer
        Return CInt(SumSF(unr, Function(sf) SFT(sf).PowerPts, AddressOf IsAirSF))
    End Function

    ''' <summary>Power the unit started with, or under RuleVar(884) = 1 that of its historical unit's model.</summary>
    Public Function GetStartPower(ByVal unr As Integer) As Integer
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If game.Data.RuleVar(884) = 1 And u.Historical > -1 And u.HistoricalSubPart > -1 Then
            Dim p As Integer = GetPreDef(game.Data.HistoricalUnitObj(u.Historical).SubParts(u.HistoricalSubPart))
            If p > -1 Then Return GetPowerPtsAbsolute(p, False, True)
        End If
        Return u.StartPower
    End Function

    ''' <summary>Integrity percentage below which the unit can break: 100 minus its average morale.</summary>
    Public Function GetBreakPercent(ByVal unr As Integer) As Integer
        Return Math.Max(0, 100 - GetAverageMor(unr))
    End Function

    ''' <summary>
    ''' Power of unit unr as regime regnr may know it: exact for level-3 recon, own units or
    ''' fullRecon; otherwise rounded to a band whose width shrinks as reconY rises.
    ''' </summary>
    Public Function GetPower(ByVal unr As Integer, ByVal regnr As Integer, ByVal noAir As Boolean, ByVal f3 As Boolean, ByVal withPassengers As Boolean, ByVal reconY As Integer, ByVal fullRecon As Boolean, ByVal f7 As Boolean) As Integer
        Dim p As Integer = GetPowerPtsAbsolute(unr, noAir, withPassengers)
        If fullRecon Or IsAlliedOrSelf(game.Data.UnitObj(unr).Regime, regnr, False) Or reconY = -1 OrElse reconY >= game.Data.RuleVar(56) Then Return p
        Dim band As Integer = Math.Max(1, CInt(p * (1 - Math.Max(0, reconY) / Math.Max(1, game.Data.RuleVar(56))) / 2))
        Return Math.Max(band, CInt(Math.Round(p / band)) * band)
    End Function

    ''' <summary>Power of every unit in hq's chain of command (hq itself not counted).</summary>
    Public Function GetGroupPowerPoints(ByVal hq As Integer) As Integer
        Dim tot As Integer
        For u As Integer = 0 To game.Data.UnitCounter
            If u <> hq AndAlso game.Data.UnitObj(u).PreDef = -1 AndAlso IsUnitInHQChain(u, hq) Then tot += GetPowerPtsAbsolute(u, False, True)
        Next
        Return tot
    End Function

    ''' <summary>How far unit unr's power is from that of predefined unit predef (absolute difference).</summary>
    Public Function PowerPointsDifferent(ByVal unr As Integer, ByVal predef As Integer) As Integer
        If predef < 0 Then Return 9999
        Return Math.Abs(GetPowerPtsAbsolute(unr, False, False) - GetPowerPtsAbsolute(predef, False, False))
    End Function

    '--------------------------------------------------------------------- averages

    Public Function GetAverageRdn(ByVal unr As Integer) As Integer
        Return AvgSF(unr, Function(sf) game.Data.SFObj(sf).Rdn)
    End Function

    Public Function GetAverageXp(ByVal unr As Integer) As Integer
        Return AvgSF(unr, Function(sf) game.Data.SFObj(sf).Xp)
    End Function

    Public Function GetAverageMor(ByVal unr As Integer) As Integer
        Return AvgSF(unr, Function(sf) game.Data.SFObj(sf).Mor)
    End Function

    ''' <summary>Base morale of the unit's people under its regime.</summary>
    Public Function GetAverageBaseMor(ByVal unr As Integer) As Integer
        Dim reg As Integer = game.Data.UnitObj(unr).Regime
        Return AvgSF(unr, Function(sf) game.Data.PeopleObj(game.Data.SFObj(sf).People).BaseMorale(game.Data.RegimeObj(reg).People))
    End Function

    Public Function GetAverageVigor(ByVal unr As Integer) As Integer
        Return AvgSF(unr, Function(sf) game.Data.SFObj(sf).Vigor)
    End Function

    Public Function GetAverageEntrench(ByVal unr As Integer) As Integer
        Return AvgSF(unr, Function(sf) game.Data.SFObj(sf).CurrentEntrench)
    End Function

    ''' <summary>Average entrenchment above what the hex gives anyway (GetMinimumEntrench).</summary>
    Public Function GetAverageEntrenchAboveAuto(ByVal unr As Integer) As Integer
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Return AvgSF(unr, Function(sf) Math.Max(0, game.Data.SFObj(sf).CurrentEntrench - GetMinimumEntrench(u.X, u.Y, u.Map, SFT(sf).UnitGroup)))
    End Function

    ''' <summary>Entrenchment expected next turn: grows by the types' EntrenchPower unless the unit moved (or attacked, when not staying).</summary>
    Public Function GetAverageEntrenchPredict(ByVal unr As Integer, ByVal staying As Boolean) As Integer
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If Not staying Then Return AvgSF(unr, Function(sf) GetMinimumEntrench(u.X, u.Y, u.Map, SFT(sf).UnitGroup))
        Return AvgSF(unr, Function(sf) Math.Min(GetMaximumEntrench(u.X, u.Y, u.Map, SFT(sf).UnitGroup), game.Data.SFObj(sf).CurrentEntrench + SFT(sf).EntrenchPower))
    End Function

    ''' <summary>Average entrenchment of all SFs in hex x,y of map 0.</summary>
    Public Function HexAverageEntrenchment(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim h As HexClass = game.Data.MapObj(0).HexObj(x, y)
        Dim tot As Single, qty As Single
        For i As Integer = 0 To h.UnitCounter
            qty += SumSF(h.UnitList(i), Function(sf) 1)
            tot += SumSF(h.UnitList(i), Function(sf) game.Data.SFObj(sf).CurrentEntrench)
        Next
        Return If(qty > 0, CInt(tot / qty), 0)
    End Function

    ''' <summary>Entrenchment a unit group gets on the hex at once: the landscape's DefBonus for it, plus that of the location's picture landscape.</summary>
    Public Function GetMinimumEntrench(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal group As Integer) As Integer
        Return HexEntrench(x, y, map, group, False)
    End Function

    ''' <summary>Highest entrenchment a unit group can reach on the hex: DefBonusMax, the same way.</summary>
    Public Function GetMaximumEntrench(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal group As Integer) As Integer
        Return HexEntrench(x, y, map, group, True)
    End Function

    Private Function HexEntrench(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal group As Integer, ByVal max As Boolean) As Integer
        If x < 0 Then Return 0
        Dim h As HexClass = game.Data.MapObj(map).HexObj(x, y)
        Dim lt As LandscapeTypeClass = game.Data.LandscapeTypeObj(h.LandscapeType)
        Dim c As Single = If(max, lt.DefBonusMax(group), lt.DefBonus(group))
        If h.Location > -1 Then
            Dim plt As Integer = game.Data.LocTypeObj(game.Data.LocObj(h.Location).Type).PictureLT
            If plt > -1 Then c += If(max, game.Data.LandscapeTypeObj(plt).DefBonusMax(group), game.Data.LandscapeTypeObj(plt).DefBonus(group))
        End If
        Return CInt(Math.Min(9999, c))
    End Function


    Public Function GetAverageAirRdn(ByVal unr As Integer, ByVal f1 As Boolean) As Integer
        Return AvgSF(unr, Function(sf) game.Data.SFObj(sf).Rdn, AddressOf IsAirSF)
    End Function

    Public Function GetLowestAirRdn(ByVal unr As Integer, ByVal f1 As Boolean) As Integer
        Return MinSF(unr, Function(sf) game.Data.SFObj(sf).Rdn, AddressOf IsAirSF)
    End Function

    ''' <summary>Offensive modifier (%) of the unit: its SFs' OffMod, weighted by Qty.</summary>
    Public Function GetAverageOffensiveMod(ByVal unr As Integer) As Integer
        Return AvgSF(unr, Function(sf) game.Data.SFObj(sf).OffMod)
    End Function

    Public Function GetAverageDefensiveMod(ByVal unr As Integer) As Integer
        Return AvgSF(unr, Function(sf) game.Data.SFObj(sf).DefMod)
    End Function

    ''' <summary>
    ''' Supply part of the offensive modifier (%): under the simple supply rules (RuleVar(434))
    ''' the shortfall of the unit's supply consumption below 100 costs as much; with fuel, a fuel
    ''' stock short of the move-and-attack need does too.
    ''' </summary>
    Public Function GetAverageOffensiveMod_SupplyOnly(ByVal unr As Integer, ByVal withSupply As Boolean, ByVal withFuel As Boolean) As Integer
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim m As Integer
        If withSupply AndAlso game.Data.RuleVar(434) > 0 Then m -= Math.Max(0, 100 - u.SupplyConsume)
        If withFuel AndAlso DoesUnitUseFuel(unr) Then
            Dim need As Single = SumSF(unr, Function(sf) SFT(sf).FuelForAttack)
            If need > 0 AndAlso u.Fuel < need Then m -= CInt(100 * (1 - u.Fuel / need))
        End If
        Return Math.Max(-100, m)
    End Function

    Public Function GetAverageDefensiveMod_SupplyOnly(ByVal unr As Integer) As Integer
        If game.Data.RuleVar(434) < 1 Then Return 0
        Return -Math.Max(0, 100 - game.Data.UnitObj(unr).SupplyConsume)
    End Function

    '--------------------------------------------------------------------- AP and speed

    ''' <summary>Lowest AP among the unit's SFs (air SFs left out with noAir).</summary>
    Public Function GetLowestAp(ByVal unr As Integer, Optional ByVal noAir As Boolean = False) As Integer
        Return MinSF(unr, Function(sf) game.Data.SFObj(sf).Ap, Function(sf) Not (noAir AndAlso IsAirSF(sf)))
    End Function

    Public Function GetLowestAirAp(ByVal unr As Integer) As Integer
        Return MinSF(unr, Function(sf) game.Data.SFObj(sf).Ap, AddressOf IsAirSF)
    End Function

    ''' <summary>Lowest AP among SFs that can fire at range range.</summary>
    Public Function GetLowestlandartAp(ByVal unr As Integer, ByVal range As Integer) As Integer
        Return MinSF(unr, Function(sf) game.Data.SFObj(sf).Ap, Function(sf) SFT(sf).ArtRange >= range And SFT(sf).ArtRange > 0 And Not IsAirSF(sf))
    End Function

    ''' <summary>The slowest SF (dearest move type on the RuleVar(38) landscape): its SF type, or the SF itself with returnSF; -1 when none.</summary>
    Public Function GetLowestSpeed(ByVal unr As Integer, Optional ByVal f1 As Integer = -1, Optional ByVal returnSF As Boolean = False) As Integer
        Dim best As Integer = -1, bestCost As Integer = -1
        Dim lt As Integer = CInt(game.Data.RuleVar(38))
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            Dim c As Integer = game.Data.LandscapeTypeObj(lt).MoveCost(SFMoveType(sf))
            If c > bestCost Then bestCost = c : best = sf
        Next
        If best = -1 Or returnSF Then Return best
        Return game.Data.SFObj(best).Type
    End Function

    ''' <summary>Logo for the unit's move type: x = symbol sprite of the slowest SF's type, y = that SF; both -1 when recon is too low or there is none.</summary>
    Public Function GetMoveTypeLogo(ByVal unr As Integer, ByVal recon As Coordinate, ByVal f2 As Boolean) As Coordinate
        Dim c As Coordinate
        c.x = -1 : c.y = -1
        If recon.x < 2 Then Return c
        c.y = GetLowestSpeed(unr, -1, True)
        If c.y > -1 Then c.x = SFT(c.y).SymbolSpriteID : c.onmap = True
        Return c
    End Function

    ''' <summary>An own unit can still move: on the map, not a predefined unit, with AP left (and fuel when it uses fuel).</summary>
    Public Function CanUnitMove(ByVal unr As Integer, ByVal ignoreFuel As Boolean) As Boolean
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.X < 0 Or u.PreDef > -1 Or u.SFCount < 0 Then Return False
        If GetLowestAp(unr, False) <= 0 Then Return False
        Return ignoreFuel OrElse CanUnitMoveFreeCheck(unr, False)
    End Function

    ''' <summary>CanUnitMove including fuel.</summary>
    Public Function CanUnitMove2(ByVal unr As Integer) As Boolean
        Return CanUnitMove(unr, False)
    End Function

    ''' <summary>Fuel check for moving: with ignoreFuel always True; else the fuel stock covers one full move (FuelForMove x Qty).</summary>
    Public Function CanUnitMoveFreeCheck(ByVal unr As Integer, ByVal ignoreFuel As Boolean) As Boolean
        If ignoreFuel Or Not DoesUnitUseFuel(unr) Then Return True
        Return game.Data.UnitObj(unr).Fuel >= SumSF(unr, Function(sf) SFT(sf).FuelForMove)
    End Function

    '--------------------------------------------------------------------- SF kinds and ranges

    Public Function HasUnitAirSF(ByVal unr As Integer, Optional ByVal f1 As Boolean = False, Optional ByVal f2 As Boolean = False, Optional ByVal f3 As Boolean = False) As Boolean
        Return SumSF(unr, Function(sf) 1, AddressOf IsAirSF) > 0
    End Function

    Public Function HasUnitNavySF(ByVal unr As Integer) As Boolean
        Return SumSF(unr, Function(sf) 1, Function(sf) SFT(sf).Theater = 1) > 0
    End Function

    Public Function HasUnitlandSF(ByVal unr As Integer) As Boolean
        Return SumSF(unr, Function(sf) 1, Function(sf) SFT(sf).Theater = 0) > 0
    End Function

    Public Function HasUnitArtSF(ByVal unr As Integer, ByVal data As DataClass) As Boolean
        Return GetMaxArtRange(unr, 0) > 0
    End Function

    ''' <summary>Longest artillery range (ArtRange) among the unit's SFs with at least minAp AP left.</summary>
    Public Function GetMaxArtRange(ByVal unr As Integer, ByVal minAp As Integer) As Integer
        Dim best As Integer
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFObj(sf).Ap >= minAp And Not IsAirSF(sf) Then best = Math.Max(best, SFT(sf).ArtRange)
        Next
        Return best
    End Function

    ''' <summary>Longest direct-fire range (directRange) among the unit's SFs with at least minAp AP left.</summary>
    Public Function GetMaxDirectRange(ByVal unr As Integer, ByVal minAp As Integer) As Integer
        Dim best As Integer
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As Integer = game.Data.UnitObj(unr).SFList(i)
            If game.Data.SFObj(sf).Ap >= minAp Then best = Math.Max(best, SFT(sf).directRange)
        Next
        Return best
    End Function

    Public Function GetUnitBestArtRange(ByVal unr As Integer, ByVal data As DataClass) As Integer
        Return GetMaxArtRange(unr, 0)
    End Function

    ''' <summary>Share (%) of the unit's power that can fire artillery; onlyReady counts only SFs with AP left.</summary>
    Public Function GetArtPercent(ByVal unr As Integer, ByVal onlyReady As Boolean) As Integer
        Dim all As Single = SumSF(unr, Function(sf) SFT(sf).PowerPts)
        If all <= 0 Then Return 0
        Return CInt(100 * SumSF(unr, Function(sf) SFT(sf).PowerPts, Function(sf) SFT(sf).ArtRange > 0 And (Not onlyReady Or game.Data.SFObj(sf).Ap > 0)) / all)
    End Function

    Public Function GetDirectPercent(ByVal unr As Integer, ByVal onlyReady As Boolean) As Integer
        Dim all As Single = SumSF(unr, Function(sf) SFT(sf).PowerPts)
        If all <= 0 Then Return 0
        Return CInt(100 * SumSF(unr, Function(sf) SFT(sf).PowerPts, Function(sf) SFT(sf).directRange > 0 And (Not onlyReady Or game.Data.SFObj(sf).Ap > 0)) / all)
    End Function

    ''' <summary>The unit can shell target: it has artillery in range with AP left and the hex holds a visible enemy (or emptyAllowed).</summary>
    Public Function CanDoArtAttack(ByVal unr As Integer, ByVal target As Coordinate, ByVal emptyAllowed As Boolean) As Boolean
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.X < 0 Or game.Data.RuleVar(953) = 1 Then Return False
        Dim d As Integer = Distance(u.X, u.Y, u.Map, target.x, target.y, u.Map)
        If d < 1 Or GetMaxArtRange(unr, 1) < d Then Return False
        Return emptyAllowed OrElse VisibleEnemyUnitsInHex(target.x, target.y, u.Map, u.Regime, False, False, False)
    End Function

    ''' <summary>The unit can fire directly at target: direct-fire range reaches, the hex is in line of sight (RuleVar(419)) and holds a visible enemy.</summary>
    Public Function CanDoDirectAttack(ByVal unr As Integer, ByVal target As Coordinate, ByVal emptyAllowed As Boolean) As Boolean
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.X < 0 Then Return False
        Dim r As Integer = GetMaxDirectRange(unr, 1)
        Dim d As Integer = Distance(u.X, u.Y, u.Map, target.x, target.y, u.Map)
        If d < 1 Or r < d Then Return False
        If game.Data.RuleVar(419) > 0 Then
            SetTempLos(u.X, u.Y, r, False, True)
            If game.EditObj.TempLos(0).Value(target.x, target.y) <= 0 Then Return False
        End If
        Return emptyAllowed OrElse VisibleEnemyUnitsInHex(target.x, target.y, u.Map, u.Regime, False, False, False)
    End Function

    ''' <summary>
    ''' Whether unit unr may join a land attack on neighbouring hex target: OK with Data = the
    ''' percentage of its power able to attack (SFs with AP left that are not air or navy).
    ''' </summary>
    Public Function CanDoLandAttack2(ByVal unr As Integer, ByVal target As Coordinate) As OrderResult
        Dim r As New OrderResult
        Dim u As UnitClass = game.Data.UnitObj(unr)
        r.OK = False
        If u.X < 0 OrElse HexFacing(u.X, u.Y, u.Map, target.x, target.y, u.Map) < 1 Then Return r
        Dim all As Single = SumSF(unr, Function(sf) SFT(sf).PowerPts)
        Dim able As Single = SumSF(unr, Function(sf) SFT(sf).PowerPts, Function(sf) SFT(sf).Theater = 0 And game.Data.SFObj(sf).Ap > 0)
        If all <= 0 Or able <= 0 Then Return r
        r.OK = True
        r.Data = CInt(100 * able / all)
        Return r
    End Function

    '--------------------------------------------------------------------- stacking

    ''' <summary>Stack points: Frontage x Qty of the unit's SFs.</summary>
    Public Function GetUnitStackPts(ByVal unr As Integer) As Integer
        Return CInt(SumSF(unr, Function(sf) SFT(sf).Frontage))
    End Function

    Public Function GetUnitairStackPts(ByVal unr As Integer) As Integer
        Return CInt(SumSF(unr, Function(sf) SFT(sf).Frontage, AddressOf IsAirSF))
    End Function

    Public Function GetUnitartStackPts(ByVal unr As Integer) As Integer
        Return CInt(SumSF(unr, Function(sf) SFT(sf).Frontage, Function(sf) SFT(sf).ArtRange > 0))
    End Function

    Public Function GetHexStackPts(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        Dim h As HexClass = game.Data.MapObj(map).HexObj(x, y)
        Dim tot As Integer
        For i As Integer = 0 To h.UnitCounter
            tot += GetUnitStackPts(h.UnitList(i))
        Next
        Return tot
    End Function

    ''' <summary>Stack points of regnr's units that plan to be on x,y (TempX/TempY), or stand there now without a plan.</summary>
    Public Function GetHexStackPtsPrognosed(ByVal x As Integer, ByVal y As Integer, ByVal regnr As Integer) As Integer
        Dim tot As Integer
        For i As Integer = 0 To game.Data.UnitCounter
            Dim u As UnitClass = game.Data.UnitObj(i)
            If u.PreDef = -1 And u.Regime = regnr And u.Map = 0 Then
                If (u.TempX = x And u.TempY = y) Or (u.TempX = -1 And u.X = x And u.Y = y) Then tot += GetUnitStackPts(i)
            End If
        Next
        Return tot
    End Function

    ''' <summary>Stack points of the unit's hex as a percentage of the hex stack maximum RuleVar(30).</summary>
    Public Function GetStackPercent(ByVal unr As Integer) As Integer
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.X < 0 Then Return 0
        Return CInt(100 * GetHexStackPts(u.X, u.Y, u.Map) / Math.Max(1, game.Data.RuleVar(30)))
    End Function

    ''' <summary>Frontage that may attack EditObj.TargetX/Y: RuleVar(31) per hex side the attack comes from.</summary>
    Public Function maxAttackStack() As Integer
        Return CInt(game.Data.RuleVar(31)) * Math.Max(1, AttackSides(False))
    End Function

    ''' <summary>As maxAttackStack for the AI's planned attackers (TempX/TempY) when prognosis.</summary>
    Public Function maxAttackStackPrognosis(ByVal prognosis As Boolean) As Integer
        Return CInt(game.Data.RuleVar(31)) * Math.Max(1, AttackSides(prognosis))
    End Function

    ''' <summary>Number of different sides of EditObj.TargetX/Y the units in EditObj.TempUnitList (or, with prognosis, the planned attackers) attack from.</summary>
    Private Function AttackSides(ByVal prognosis As Boolean) As Integer
        Dim sides(6) As Boolean, n As Integer
        Dim tx As Integer = game.EditObj.TargetX, ty As Integer = game.EditObj.TargetY
        If IsNothing(game.EditObj.TempUnitList) Then Return 0
        For i As Integer = 0 To game.EditObj.TempUnitList.counter
            Dim u As UnitClass = game.Data.UnitObj(game.EditObj.TempUnitList.unr(i))
            Dim f As Integer = If(prognosis And u.TempX > -1, HexFacing(tx, ty, 0, u.TempX, u.TempY, 0), HexFacing(tx, ty, 0, u.X, u.Y, 0))
            If f > 0 AndAlso Not sides(f) Then sides(f) = True : n += 1
        Next
        Return n
    End Function

    ''' <summary>Artillery stack points of the units selected to fire (EditObj.TempUnitList).</summary>
    Public Function CurrentAttackStackart() As Integer
        Dim tot As Integer
        If IsNothing(game.EditObj.TempUnitList) Then Return 0
        For i As Integer = 0 To game.EditObj.TempUnitList.counter
            tot += GetUnitartStackPts(game.EditObj.TempUnitList.unr(i))
        Next
        Return tot
    End Function

    ''' <summary>
    ''' Airfield capacity factor for air units at x,y (1 = enough): the location's structural
    ''' points against the air stack points present (plus unr's when it is not there yet).
    ''' </summary>
    Public Function GetAirFieldStackModifier(ByVal x As Integer, ByVal y As Integer, ByVal unr As Integer) As Single
        Dim h As HexClass = game.Data.MapObj(0).HexObj(x, y)
        If Not IsHexAirfield(x, y, 0) Then Return 0
        Dim air As Integer
        For i As Integer = 0 To h.UnitCounter
            air += GetUnitairStackPts(h.UnitList(i))
        Next
        If unr > -1 AndAlso Not (game.Data.UnitObj(unr).X = x And game.Data.UnitObj(unr).Y = y) Then air += GetUnitairStackPts(unr)
        If air <= 0 Then Return 1
        Return CSng(Math.Min(1, game.Data.LocObj(h.Location).StructuralPts / air))
    End Function

    '--------------------------------------------------------------------- weight and carrying

    ''' <summary>Weight of the unit's SFs (Weight x Qty); withPassengers adds the units it carries, noAir leaves air SFs out.</summary>
    Public Function GetUnitWeight(ByVal unr As Integer, ByVal withPassengers As Boolean, ByVal noAir As Boolean) As Integer
        Dim w As Integer = CInt(SumSF(unr, Function(sf) SFT(sf).Weight, Function(sf) Not (noAir AndAlso IsAirSF(sf))))
        If withPassengers Then
            For i As Integer = 0 To game.Data.UnitObj(unr).PassengerCounter
                w += GetUnitWeight(game.Data.UnitObj(unr).PassengerList(i), False, noAir)
            Next
        End If
        Return w
    End Function

    ''' <summary>Weight left to be carried once the unit's own land carry capacity is used (as text).</summary>
    Public Function GetUnitWeightWithoutLandCarryCap(ByVal unr As Integer, ByVal withPassengers As Boolean) As String
        Return Math.Max(0, GetUnitWeight(unr, withPassengers, False) - GetUnitCarryCap(unr, 0, False)).ToString
    End Function

    ''' <summary>Weight of the unit's SFs that are not navy.</summary>
    Public Function GetUnitNonSeaWeight(ByVal unr As Integer, ByVal withPassengers As Boolean) As Integer
        Dim w As Integer = CInt(SumSF(unr, Function(sf) SFT(sf).Weight, Function(sf) SFT(sf).Theater <> 1))
        If withPassengers Then
            For i As Integer = 0 To game.Data.UnitObj(unr).PassengerCounter
                w += GetUnitNonSeaWeight(game.Data.UnitObj(unr).PassengerList(i), False)
            Next
        End If
        Return w
    End Function

    ''' <summary>Weight above the unit's land carry capacity.</summary>
    Public Function GetUnitExcessWeight(ByVal unr As Integer) As Integer
        Return CInt(Val(GetUnitWeightWithoutLandCarryCap(unr, False)))
    End Function

    ''' <summary>Carry capacity of theater theater's SFs (CarryCap x Qty); onlyFree subtracts the weight of the units carried.</summary>
    Public Function GetUnitCarryCap(ByVal unr As Integer, ByVal theater As Integer, ByVal onlyFree As Boolean) As Integer
        Dim c As Integer = CInt(SumSF(unr, Function(sf) SFT(sf).CarryCap, Function(sf) SFT(sf).Theater = theater))
        If onlyFree Then
            For i As Integer = 0 To game.Data.UnitObj(unr).PassengerCounter
                c -= GetUnitWeight(game.Data.UnitObj(unr).PassengerList(i), False, False)
            Next
        End If
        Return c
    End Function

    ''' <summary>Carry capacity of all the unit's SFs of theater theater.</summary>
    Public Function GetCarryCapPts(ByVal unr As Integer, ByVal theater As Integer) As Integer
        Return GetUnitCarryCap(unr, theater, False)
    End Function

    ''' <summary>The unit can carry others: navy or air carry capacity, also when full (what it carries can be unloaded).</summary>
    Public Function CanTransport(ByVal unr As Integer) As Boolean
        Return GetUnitCarryCap(unr, 1, False) > 0 Or GetUnitCarryCap(unr, 2, False) > 0
    End Function

    ''' <summary>People the unit belongs to: that of its largest SF, else its regime's.</summary>
    Public Function GetUnitPeople(ByVal unr As Integer) As Integer
        Dim best As Integer = -1, bestQty As Integer = -1
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim sf As SFClass = game.Data.SFObj(game.Data.UnitObj(unr).SFList(i))
            If sf.Qty > bestQty Then bestQty = sf.Qty : best = sf.People
        Next
        If best = -1 Then best = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).People
        Return best
    End Function

    ''' <summary>Engineering points the unit has saved (its SFs' EP).</summary>
    Public Function GetUnitEP(ByVal unr As Integer) As Integer
        Dim tot As Integer
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            tot += game.Data.SFObj(game.Data.UnitObj(unr).SFList(i)).EP
        Next
        Return tot
    End Function

    ''' <summary>Engineering points an SF earns per turn: its type's EP x Qty.</summary>
    Public Function GetSfEPGrowth(ByVal sf As Integer) As Integer
        Return SFT(sf).EP * game.Data.SFObj(sf).Qty
    End Function

    Public Function GetUnitEPGrowth(ByVal unr As Integer) As Integer
        Dim tot As Integer
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            tot += GetSfEPGrowth(game.Data.UnitObj(unr).SFList(i))
        Next
        Return tot
    End Function

    ''' <summary>Points the unit puts into blowing a bridge: its SFs' BlowBridgePts x Qty, scaled by readiness.</summary>
    Public Function GetBlowBridgePts(ByVal unr As Integer) As Single
        Return SumSF(unr, Function(sf) SFT(sf).BlowBridgePts * game.Data.SFObj(sf).Rdn / 100.0F)
    End Function

    ''' <summary>The unit can build infrastructure: it earns or holds engineering points and building is not disabled (RuleVar(503)).</summary>
    Public Function CanUnitInfra(ByVal unr As Integer) As Boolean
        If game.Data.RuleVar(503) = 1 Then Return False
        Return GetUnitEPGrowth(unr) > 0 Or GetUnitEP(unr) > 0
    End Function
End Class
