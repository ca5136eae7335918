''' <summary>
''' Regime relations (RegimeRel: 0 war, 1 peace, 2 alliance; UberRegime folds vassals), recon,
''' zone of control and fog of war. A unit spreads its recon and ZOC up to 4 hexes with the
''' distance modifiers RuleVar(11..14) and RuleVar(21..24).
''' </summary>
Partial Public Class HandyFunctionsclass

    '--------------------------------------------------------------------- relations

    ''' <summary>Same regime, allied, or one the vassal of the other. With sharedReconOnly allies count only when RuleVar(328) shares recon.</summary>
    Public Function IsAlliedOrSelf(ByVal r1 As Integer, ByVal r2 As Integer, Optional ByVal sharedReconOnly As Boolean = False) As Boolean
        If r1 = -1 Or r2 = -1 Then Return False
        If r1 = r2 OrElse GetRegime(r1) = GetRegime(r2) Then Return True
        If sharedReconOnly And game.Data.RuleVar(328) < 1 Then Return False
        Return game.Data.RegimeObj(r1).RegimeRel(r2) = 2
    End Function

    ''' <summary>Two different regimes at war.</summary>
    Public Function IsHostileNotSelf(ByVal r1 As Integer, ByVal r2 As Integer) As Boolean
        If r1 = -1 Or r2 = -1 Or r1 = r2 Then Return False
        Return game.Data.RegimeObj(r1).RegimeRel(r2) = 0
    End Function

    ''' <summary>As IsHostileNotSelf after folding vassals into their uber regimes.</summary>
    Public Function IsHostileNotSelf2(ByVal r1 As Integer, ByVal r2 As Integer) As Boolean
        Return IsHostileNotSelf(GetRegime(r1), GetRegime(r2))
    End Function

    ''' <summary>Unowned, or two different regimes at peace.</summary>
    Public Function IsNeutral(ByVal r1 As Integer, ByVal r2 As Integer) As Boolean
        If r1 = -1 Or r2 = -1 Then Return True
        If r1 = r2 Then Return False
        Return game.Data.RegimeObj(r1).RegimeRel(r2) = 1
    End Function

    Public Function IsASleep(ByVal regnr As Integer) As Boolean
        If regnr < 0 Then Return False
        Return game.Data.RegimeObj(regnr).Sleep
    End Function

    Public Function IsSleeping(ByVal regnr As Integer) As Boolean
        Return IsASleep(regnr)
    End Function

    '--------------------------------------------------------------------- unit recon, hide, ZOC

    ''' <summary>Recon points of unit unr's SFs of theater kind (0 land, 1 navy, 2 air), each ReconPts x Qty; withTerrain adds the type's ExtraRecon for the unit's landscape.</summary>
    Public Function GetUnitRecon(ByVal unr As Integer, ByVal kind As Integer, ByVal withTerrain As Boolean) As Integer
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim lt As Integer = -1
        If u.X > -1 Then lt = game.Data.MapObj(u.Map).HexObj(u.X, u.Y).LandscapeType
        Dim tot As Integer
        For i As Integer = 0 To u.SFCount
            Dim sf As SFClass = game.Data.SFObj(u.SFList(i))
            Dim t As SFTypeClass = game.Data.SFTypeObj(sf.Type)
            If t.Theater = kind Then
                Dim r As Integer = t.ReconPts
                If withTerrain And lt > -1 Then r += t.ExtraRecon(lt)
                tot += r * sf.Qty
            End If
        Next
        Return tot
    End Function

    Private Function UnitReconPts(ByVal unr As Integer) As Integer
        Return GetUnitRecon(unr, 0, True) + GetUnitRecon(unr, 1, True) + GetUnitRecon(unr, 2, True)
    End Function

    ''' <summary>Hide points of a unit: its hex's landscape HidePts plus its SFs' HidePts averaged over Qty.</summary>
    Private Function UnitHidePts(ByVal unr As Integer) As Integer
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim tot As Integer, qty As Integer
        For i As Integer = 0 To u.SFCount
            Dim sf As SFClass = game.Data.SFObj(u.SFList(i))
            tot += game.Data.SFTypeObj(sf.Type).HidePts * sf.Qty
            qty += sf.Qty
        Next
        Dim h As Integer = If(qty > 0, tot \ qty, 0)
        If u.X > -1 Then h += game.Data.LandscapeTypeObj(game.Data.MapObj(u.Map).HexObj(u.X, u.Y).LandscapeType).HidePts
        Return h
    End Function

    ''' <summary>ZOC points of a unit: the power points of its land SFs.</summary>
    Public Function GetUnitZOC(ByVal unr As Integer) As Integer
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim tot As Integer
        For i As Integer = 0 To u.SFCount
            Dim sf As SFClass = game.Data.SFObj(u.SFList(i))
            If game.Data.SFTypeObj(sf.Type).Theater = 0 Then tot += game.Data.SFTypeObj(sf.Type).PowerPts * sf.Qty
        Next
        Return tot
    End Function

    ''' <summary>Calls act(hx, hy, modifier) for every hex within 4 of x,y with the distance modifier from RuleVar(baseRule + distance) (1 on the hex itself).</summary>
    Public Sub ForHexesAround(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal baseRule As Integer, ByVal act As Action(Of Integer, Integer, Single))
        Dim m As MapClass = game.Data.MapObj(map)
        For hx As Integer = x - 4 To x + 4
            Dim rx As Integer = hx
            If m.MapLoop Then rx = (hx + m.MapWidth + 1) Mod (m.MapWidth + 1)
            If rx >= 0 And rx <= m.MapWidth Then
                For hy As Integer = Math.Max(0, y - 5) To Math.Min(m.MapHeight, y + 5)
                    Dim d As Integer = Distance(x, y, map, rx, hy, map)
                    If d <= 4 Then
                        Dim md As Single = If(d = 0, 1.0F, game.Data.RuleVar(baseRule + d))
                        If md > 0 Then act(rx, hy, md)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>Raises regnr's recon around x,y to what unit unr sees from there (recon is the highest seen this turn), sharing it with allies under RuleVar(328); a hex seen (RuleVar(8)) is no longer shrouded.</summary>
    Public Sub SetOnlyReconAround(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, ByVal unr As Integer)
        Dim pts As Integer = UnitReconPts(unr)
        ForHexesAround(x, y, map, 10, Sub(hx, hy, md)
                                          Dim h As HexClass = game.Data.MapObj(map).HexObj(hx, hy)
                                          Dim v As Integer = CInt(pts * md)
                                          For r As Integer = 0 To game.Data.RegimeCounter
                                              If IsAlliedOrSelf(r, regnr, r <> regnr) AndAlso h.ReconPts(r) < v Then
                                                  h.ReconPts(r) = v
                                                  If r = game.Data.Turn And h.MaxRecon < v Then h.MaxRecon = v
                                                  If v >= game.Data.RuleVar(8) Then h.FogObj(r) = 1 : h.SeenBy(r) = 1 : h.Shroude(r) = 1
                                              End If
                                          Next
                                      End Sub)
    End Sub

    ''' <summary>Adds unit unr's ZOC around x,y to regnr's ZOC points.</summary>
    Public Sub SetOnlyZOCAround(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, ByVal unr As Integer)
        Dim pts As Integer = GetUnitZOC(unr)
        ForHexesAround(x, y, map, 20, Sub(hx, hy, md) game.Data.MapObj(map).HexObj(hx, hy).ZocPts(regnr) += CInt(pts * md))
    End Sub

    ''' <summary>Takes ZOC of pts spread from x,y off regnr's ZOC points (not below 0).</summary>
    Public Sub RemoveZOCPts(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal pts As Integer, ByVal regnr As Integer)
        ForHexesAround(x, y, map, 20, Sub(hx, hy, md)
                                          Dim h As HexClass = game.Data.MapObj(map).HexObj(hx, hy)
                                          h.ZocPts(regnr) = Math.Max(0, h.ZocPts(regnr) - CInt(pts * md))
                                      End Sub)
    End Sub

    ''' <summary>Rebuilds regnr's ZOC points from all its placed units.</summary>
    Private Sub RebuildZOC(ByVal regnr As Integer)
        For m As Integer = 0 To game.Data.MapCounter
            For x As Integer = 0 To game.Data.MapObj(m).MapWidth
                For y As Integer = 0 To game.Data.MapObj(m).MapHeight
                    game.Data.MapObj(m).HexObj(x, y).ZocPts(regnr) = 0
                Next
            Next
        Next
        For u As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = regnr And game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).PreDef = -1 Then
                SetOnlyZOCAround(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, game.Data.UnitObj(u).Map, regnr, u)
            End If
        Next
    End Sub

    ''' <summary>
    ''' After unit unr of regnr left xold,yold (-1 = was not placed) for xnew,ynew (-1 = removed):
    ''' its ZOC follows it, and it sees around its new hex (what was seen stays seen this turn).
    ''' </summary>
    Public Sub SetHexReconAndZOCUnitMoves(ByVal xold As Integer, ByVal yold As Integer, ByVal mapold As Integer, ByVal xnew As Integer, ByVal ynew As Integer, ByVal mapnew As Integer, ByVal regnr As Integer, ByVal unr As Integer, ByVal f8 As Boolean, ByVal f9 As Boolean, ByVal f10 As Boolean, ByVal i11 As Integer)
        If regnr < 0 Then Exit Sub
        RebuildZOC(regnr)
        If xnew > -1 Then SetOnlyReconAround(xnew, ynew, mapnew, regnr, unr)
    End Sub

    ''' <summary>Refreshes regnr's ZOC and the recon of its units within 4 hexes of x,y.</summary>
    Public Sub SetHexReconAndZOCAround(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer)
        If regnr < 0 Then Exit Sub
        RebuildZOC(regnr)
        For u As Integer = 0 To game.Data.UnitCounter
            Dim uo As UnitClass = game.Data.UnitObj(u)
            If uo.Regime = regnr And uo.X > -1 And uo.PreDef = -1 And uo.Map = map AndAlso Distance(x, y, map, uo.X, uo.Y, map) <= 4 Then SetOnlyReconAround(uo.X, uo.Y, map, regnr, u)
        Next
    End Sub

    ''' <summary>Recon on a hex as it counts: 999 marks full recon, nothing is below 0.</summary>
    Public Function GetEffectiveRecon(ByVal pts As Integer) As Integer
        Return Math.Max(0, Math.Min(999, pts))
    End Function

    ''' <summary>
    ''' What regnr knows of unit unr: x = level (0 unseen, 1 seen, 2 partial info from RuleVar(55),
    ''' 3 full info from RuleVar(56)), y = the hex recon of regnr minus the unit's hide points.
    ''' Own and allied units, no fog of war and round 0 give level 3.
    ''' </summary>
    Public Function GetReconMinusHide(ByVal unr As Integer, ByVal regnr As Integer, Optional ByVal forMovement As Boolean = False) As Coordinate
        Dim c As Coordinate
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If IsAlliedOrSelf(u.Regime, regnr, False) Or game.Data.FOWOn = False Or game.Data.Round = 0 Or u.X < 0 Then
            c.x = 3 : c.y = 999 : c.onmap = True
            Return c
        End If
        Dim h As HexClass = game.Data.MapObj(u.Map).HexObj(u.X, u.Y)
        Dim rec As Integer = h.ReconPts(regnr)
        If regnr = game.Data.Turn Then rec = Math.Max(rec, h.MaxRecon)
        c.y = GetEffectiveRecon(rec) - UnitHidePts(unr)
        If c.y >= game.Data.RuleVar(56) Then
            c.x = 3
        ElseIf c.y >= game.Data.RuleVar(55) Then
            c.x = 2
        ElseIf c.y >= game.Data.RuleVar(8) Then
            c.x = 1
        End If
        c.onmap = c.x > 0
        Return c
    End Function

    Public Function CanWeSeeUnit(ByVal unr As Integer, ByVal regnr As Integer) As Integer
        Return GetReconMinusHide(unr, regnr, False).x
    End Function

    ''' <summary>True when x,y holds a unit hostile to regnr that regnr can see (any hostile unit with ignoreFOW).</summary>
    Public Function VisibleEnemyUnitsInHex(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, ByVal ignoreFOW As Boolean, ByVal f5 As Boolean, ByVal f6 As Boolean) As Boolean
        Dim h As HexClass = game.Data.MapObj(map).HexObj(x, y)
        For i As Integer = 0 To h.UnitCounter
            Dim u As Integer = h.UnitList(i)
            If IsHostileNotSelf(regnr, game.Data.UnitObj(u).Regime) AndAlso (ignoreFOW OrElse CanWeSeeUnit(u, regnr) > 0) Then Return True
        Next
        Return False
    End Function

    Public Function VisibleEnemyUnitsInOrAroundHEx(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal regnr As Integer, ByVal ignoreFOW As Boolean, ByVal f5 As Boolean) As Boolean
        If VisibleEnemyUnitsInHex(x, y, map, regnr, ignoreFOW, f5, False) Then Return True
        For d As Integer = 1 To 6
            Dim n As Coordinate = HexNeighbour(x, y, map, d)
            If n.onmap AndAlso VisibleEnemyUnitsInHex(n.x, n.y, map, regnr, ignoreFOW, f5, False) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Stack points of unit unr as regnr sees them: 0 when it has no more than a glimpse.</summary>
    Public Function GetStackWithFOW(ByVal unr As Integer, ByVal regnr As Integer) As Integer
        If CanWeSeeUnit(unr, regnr) < 2 Then Return 0
        Return GetUnitStackPts(unr)
    End Function

    ''' <summary>
    ''' Fuzzy ownership (RuleVar(455)): with apply, every hex's Regime becomes the owner regnr last
    ''' saw there when regnr does not see it now, the real owner being kept in TempOwner; without
    ''' apply the real owners are put back.
    ''' </summary>
    Public Sub MakeFuzzyOwner(ByVal apply As Boolean, ByVal f1 As Boolean, ByVal regnr As Integer)
        For m As Integer = 0 To game.Data.MapCounter
            For x As Integer = 0 To game.Data.MapObj(m).MapWidth
                For y As Integer = 0 To game.Data.MapObj(m).MapHeight
                    Dim h As HexClass = game.Data.MapObj(m).HexObj(x, y)
                    If apply Then
                        h.TempOwner = h.Regime
                        If Not IsAlliedOrSelf(h.Regime, regnr, False) AndAlso h.ReconPts(regnr) < game.Data.RuleVar(8) AndAlso h.get_LastReg(regnr) > -1 Then h.Regime = h.get_LastReg(regnr)
                    Else
                        h.Regime = h.TempOwner
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Line of sight from x,y within range into TempLos(0): 100 on the hex itself, divided by
    ''' RuleVar(420) for the first hex and RuleVar(421) for each further hex (range capped by
    ''' RuleVar(422)). A hex on the line higher than both ends blocks the view: strict makes that
    ''' hex 0, otherwise half; TempObstruct(0) marks such hexes with 1.
    ''' </summary>
    Public Sub SetTempLos(ByVal x As Integer, ByVal y As Integer, ByVal range As Integer, ByVal f3 As Boolean, ByVal strict As Boolean)
        Dim m As MapClass = game.Data.MapObj(0)
        If IsNothing(game.EditObj.TempLos) OrElse IsNothing(game.EditObj.TempLos(0)) OrElse game.EditObj.TempLos(0).Value.GetUpperBound(0) <> m.MapWidth Then RedimTempLosValue(0)
        If IsNothing(game.EditObj.TempObstruct) OrElse IsNothing(game.EditObj.TempObstruct(0)) OrElse game.EditObj.TempObstruct(0).Value.GetUpperBound(0) <> m.MapWidth Then RedimTempObstructValue(0)
        Dim los As MapMatrix2 = game.EditObj.TempLos(0), obs As MapMatrix2 = game.EditObj.TempObstruct(0)
        For i As Integer = 0 To m.MapWidth
            For j As Integer = 0 To m.MapHeight
                los.Value(i, j) = 0 : obs.Value(i, j) = 0
            Next
        Next
        Dim maxr As Integer = range
        If game.Data.RuleVar(422) > 0 Then maxr = Math.Min(range, CInt(game.Data.RuleVar(422)))
        Dim h0 As Integer = m.HexObj(x, y).HeightLevel
        For i As Integer = Math.Max(0, x - maxr) To Math.Min(m.MapWidth, x + maxr)
            For j As Integer = Math.Max(0, y - maxr - 1) To Math.Min(m.MapHeight, y + maxr + 1)
                Dim d As Integer = Distance(x, y, 0, i, j, 0)
                If d <= maxr Then
                    Dim v As Double = 100
                    If d >= 1 Then v /= Math.Max(1, game.Data.RuleVar(420))
                    If d >= 2 Then v /= Math.Pow(Math.Max(1, game.Data.RuleVar(421)), d - 1)
                    For s As Integer = 1 To d - 1
                        Dim px As Integer = CInt(Math.Round(x + (i - x) * s / d)), py As Integer = CInt(Math.Round(y + (j - y) * s / d))
                        If m.HexObj(px, py).HeightLevel > Math.Max(h0, m.HexObj(i, j).HeightLevel) Then
                            obs.Value(i, j) = 1
                            v = If(strict, 0, v / 2)
                        End If
                    Next
                    los.Value(i, j) = CInt(v)
                End If
            Next
        Next
    End Sub
End Class
