''' <summary>
''' Movement: step costs from landscape, road, river, height and rule variables, and the
''' predictions (a Dijkstra over those costs) that fill EditObj.TempValue(map) with the cost to
''' reach each hex (9999 = not reached) and EditObj.TempCameFrom(map) with the hex it was reached
''' from (onmap False at the start hex).
''' </summary>
Partial Public Class HandyFunctionsclass

    ''' <summary>The move type an SF moves with: its own when set, else its type's.</summary>
    Private Function SFMoveType(ByVal sf As Integer) As Integer
        If game.Data.SFObj(sf).MoveType > -1 Then Return game.Data.SFObj(sf).MoveType
        Return game.Data.SFTypeObj(game.Data.SFObj(sf).Type).MoveType
    End Function

    ''' <summary>
    ''' AP cost for move type mt to step from fx,fy over side dir (1..6) into tx,ty, without
    ''' regime rules. -1 when the step is impossible.
    ''' </summary>
    Public Function TerrainStepCost(ByVal mt As Integer, ByVal fx As Integer, ByVal fy As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal map As Integer, ByVal dir As Integer) As Integer
        Dim hf As HexClass = game.Data.MapObj(map).HexObj(fx, fy)
        Dim ht As HexClass = game.Data.MapObj(map).HexObj(tx, ty)
        Dim cost As Integer = game.Data.LandscapeTypeObj(ht.LandscapeType).MoveCost(mt)
        Dim onRoad As Boolean = False
        Dim road As Integer = hf.RoadType(dir - 1)
        If road > -1 Then
            Dim o As Integer = game.Data.RoadTypeObj(road).MoveCostOverrule(mt)
            If o >= 0 And o < 999 And o < cost Then cost = o : onRoad = True
        End If
        Dim riv As Integer = hf.RiverType(dir - 1)
        If riv > -1 AndAlso Not hf.Bridge(dir - 1) AndAlso Not (onRoad And game.Data.RuleVar(452) = 1) Then
            cost += game.Data.RiverTypeObj(riv).MovePenalty(mt)
        End If
        If cost >= 999 Then Return -1
        If game.Data.MoveTypePenalty(mt) > 0 Then cost = CInt(cost * game.Data.MoveTypePenalty(mt) / 100)
        Dim climb As Integer = ht.HeightLevel - hf.HeightLevel
        If climb > 0 Then
            Dim hr As Single = If(onRoad, game.Data.RuleVar(427), game.Data.RuleVar(426))
            If hr > 0 Then cost += CInt(cost * climb * hr / 100)
        End If
        Return cost
    End Function

    ''' <summary>True when a unit hostile to regnr stands on x,y or next to it.</summary>
    Public Function InHostileZOC(ByVal regnr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        If regnr < 0 Then Return False
        For d As Integer = 0 To 6
            Dim c As Coordinate
            If d = 0 Then
                c.x = x : c.y = y : c.onmap = True
            Else
                c = HexNeighbour(x, y, map, d)
            End If
            If c.onmap Then
                Dim h As HexClass = game.Data.MapObj(map).HexObj(c.x, c.y)
                For i As Integer = 0 To h.UnitCounter
                    If IsHostileNotSelf(regnr, game.Data.UnitObj(h.UnitList(i)).Regime) Then Return True
                Next
            End If
        Next
        Return False
    End Function

    ''' <summary>With use, the test that a hex can be left: it must not be in hostile ZOC of regnr.</summary>
    Private Function ZocLeave(ByVal use As Boolean, ByVal regnr As Integer, ByVal map As Integer) As Func(Of Integer, Integer, Boolean)
        If Not use Then Return Nothing
        Return Function(cx As Integer, cy As Integer) Not InHostileZOC(regnr, cx, cy, map)
    End Function

    Public Function HasHostileUnits(ByVal regnr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim h As HexClass = game.Data.MapObj(map).HexObj(x, y)
        For i As Integer = 0 To h.UnitCounter
            If IsHostileNotSelf(regnr, game.Data.UnitObj(h.UnitList(i)).Regime) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Step cost for a regime: terrain cost of the move type, plus the hex's APPenalty for the
    ''' regime (set at its turn start by InitialAPPenalty) and RuleVar(323) into hostile ZOC
    ''' (doubled over a river). -1 when impossible, or into hostile units when those block.
    ''' </summary>
    Private Function RegimeStepCost(ByVal regnr As Integer, ByVal mt As Integer, ByVal fx As Integer, ByVal fy As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal map As Integer, ByVal dir As Integer, ByVal moveRedux As Integer, ByVal unitsBlock As Boolean, ByVal zocCosts As Boolean) As Integer
        Dim cost As Integer = TerrainStepCost(mt, fx, fy, tx, ty, map, dir)
        If cost < 0 Then Return -1
        If moveRedux > 0 Then cost = CInt(cost * (100 - Math.Min(100, moveRedux)) / 100)
        Dim ht As HexClass = game.Data.MapObj(map).HexObj(tx, ty)
        If regnr > -1 Then
            If unitsBlock AndAlso HasHostileUnits(regnr, tx, ty, map) Then Return -1
            cost += ht.APPenalty(regnr)
            If zocCosts AndAlso game.Data.RuleVar(323) > 0 AndAlso InHostileZOC(regnr, tx, ty, map) Then
                Dim pen As Integer = CInt(game.Data.RuleVar(323))
                If game.Data.MapObj(map).HexObj(fx, fy).RiverType(dir - 1) > -1 Then pen *= 2
                cost += pen
            End If
        End If
        Return cost
    End Function

    ''' <summary>Step cost for a whole unit: the dearest of its SFs' move types. -1 when any SF cannot make it.</summary>
    Public Function UnitStepCost(ByVal unr As Integer, ByVal fx As Integer, ByVal fy As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal map As Integer, ByVal dir As Integer, ByVal zocCosts As Boolean, Optional ByVal unitsBlock As Boolean = True) As Integer
        Dim worst As Integer = -1
        Dim u As UnitClass = game.Data.UnitObj(unr)
        For i As Integer = 0 To u.SFCount
            Dim sf As Integer = u.SFList(i)
            Dim c As Integer = RegimeStepCost(u.Regime, SFMoveType(sf), fx, fy, tx, ty, map, dir, game.Data.SFTypeObj(game.Data.SFObj(sf).Type).MoveRedux, unitsBlock, zocCosts)
            If c < 0 Then Return -1
            If c > worst Then worst = c
        Next
        Return worst
    End Function

    ''' <summary>
    ''' Dijkstra from x,y over map. stepCost(fx,fy,tx,ty,dir) gives a step's cost or -1. Hexes
    ''' costing more than maxCost or lying further than maxHexes steps are not reached. mayLeave
    ''' (optional) says whether a reached hex can be moved on from. Stops early once target is
    ''' settled. Returns the start hex followed by every reached hex (data1 = cost).
    ''' </summary>
    Private Function Predict(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal maxCost As Integer, ByVal maxHexes As Integer, ByVal stepCost As Func(Of Integer, Integer, Integer, Integer, Integer, Integer), Optional ByVal mayLeave As Func(Of Integer, Integer, Boolean) = Nothing, Optional ByVal targetX As Integer = -1, Optional ByVal targetY As Integer = -1) As CoordList
        EnsureTempMatrices()
        Dim m As MapClass = game.Data.MapObj(map)
        Dim h As Integer = m.MapHeight + 1
        Dim tv As MapMatrix2 = game.EditObj.TempValue(map)
        Dim cf As MapMatrix2Coordinate = game.EditObj.TempCameFrom(map)
        Dim blank As Coordinate
        For i As Integer = 0 To m.MapWidth
            For j As Integer = 0 To m.MapHeight
                tv.Value(i, j) = 9999
                cf.Value(i, j) = blank
            Next
        Next
        Dim result As New CoordList
        result.AddCoord(x, y, map)
        tv.Value(x, y) = 0
        Dim open As New SortedSet(Of Long)
        open.Add(CLng(x) * h + y)
        Do While open.Count > 0
            Dim key As Long = open.Min
            open.Remove(key)
            Dim idx As Integer = CInt(key And &HFFFFFFFL)
            Dim cx As Integer = idx \ h, cy As Integer = idx Mod h
            Dim cur As Integer = tv.Value(cx, cy)
            If cx = targetX And cy = targetY Then Exit Do
            If Not (cx = x And cy = y) Then result.AddCoord(cx, cy, map, cur)
            If Not IsNothing(mayLeave) AndAlso Not (cx = x And cy = y) AndAlso Not mayLeave(cx, cy) Then Continue Do
            For d As Integer = 1 To 6
                Dim n As Coordinate = HexNeighbour(cx, cy, map, d)
                If n.onmap Then
                    Dim c As Integer = stepCost(cx, cy, n.x, n.y, d)
                    If c >= 0 AndAlso cur + c <= maxCost AndAlso cur + c < tv.Value(n.x, n.y) AndAlso (maxHexes >= 9999 OrElse Distance(x, y, map, n.x, n.y, map) <= maxHexes) Then
                        If tv.Value(n.x, n.y) < 9999 Then open.Remove((CLng(tv.Value(n.x, n.y)) << 28) Or (CLng(n.x) * h + n.y))
                        tv.Value(n.x, n.y) = cur + c
                        Dim back As Coordinate
                        back.x = cx : back.y = cy : back.map = map : back.onmap = True
                        cf.Value(n.x, n.y) = back
                        open.Add((CLng(cur + c) << 28) Or (CLng(n.x) * h + n.y))
                    End If
                End If
            Next
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Movement range of unit unr from x,y: each step costs the dearest SF move type, hostile
    ''' units block, and with useZOC a hex in hostile ZOC ends the move; with f10 (the new-look
    ''' map's and the DC2 AI's moves) an HQ keeps out of hostile-held hexes. The budget is the
    ''' lowest AP plus extraAP (apOverride replaces it when above -1). TempValueSpecial2 gets the
    ''' fuel each reached hex costs (FillTempFuel).
    ''' </summary>
    Public Function MakeMovePrediction(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal useZOC As Boolean, Optional ByVal f5 As Boolean = False, Optional ByVal f6 As Boolean = False, Optional ByVal f7 As Boolean = False, Optional ByVal f8 As Boolean = False, Optional ByVal extraAP As Integer = 0, Optional ByVal f10 As Boolean = False, Optional ByVal f11 As Boolean = False, Optional ByVal f12 As Boolean = False, Optional ByVal f13 As Boolean = False, Optional ByVal f14 As Boolean = False, Optional ByVal f15 As Boolean = False, Optional ByVal f16 As Boolean = False, Optional ByVal apOverride As Integer = -1, Optional ByVal f18 As Boolean = False, Optional ByVal f19 As Boolean = False) As CoordList
        Dim budget As Integer = If(apOverride > -1, apOverride, GetLowestAp(unr, False) + extraAP)
        Dim reg As Integer = game.Data.UnitObj(unr).Regime
        Dim hqOut As Boolean = f10 And game.Data.UnitObj(unr).IsHQ
        Dim result As CoordList = Predict(x, y, map, budget, 9999, Function(fx, fy, tx, ty, d) If(hqOut AndAlso IsHostileNotSelf(reg, game.Data.MapObj(map).HexObj(tx, ty).Regime), -1, UnitStepCost(unr, fx, fy, tx, ty, map, d, useZOC)),
                       ZocLeave(useZOC, reg, map))
        FillTempAttack(unr, map, budget, useZOC, hqOut)
        FillTempFuel(unr, map, result)
        Return result
    End Function

    ''' <summary>As MakeMovePrediction (without fuel), with the hexes marked in blocked not enterable and maxCost capping the budget.</summary>
    Public Function MakeMovePrediction3(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal useZOC As Boolean, ByVal f5 As Boolean, ByVal f6 As Boolean, ByVal f7 As Boolean, ByVal f8 As Boolean, ByVal extraAP As Integer, ByVal f10 As Boolean, ByVal f11 As Boolean, ByVal f12 As Boolean, ByVal f13 As Boolean, ByVal f14 As Boolean, ByVal f15 As Boolean, ByVal f16 As Boolean, ByVal apOverride As Integer, ByVal role As Integer, ByVal blocked As MapMatrix2Boolean, ByVal maxCost As Integer, ByVal extraCost As MapMatrix2) As CoordList
        Dim budget As Integer = Math.Min(maxCost, If(apOverride > -1, apOverride, GetLowestAp(unr, False) + extraAP))
        Dim reg As Integer = game.Data.UnitObj(unr).Regime
        Dim result As CoordList = Predict(x, y, map, budget, 9999, Function(fx, fy, tx, ty, d)
                                                     If Not IsNothing(blocked) AndAlso blocked.Value(tx, ty) Then Return -1
                                                     If f10 AndAlso game.Data.UnitObj(unr).IsHQ AndAlso IsHostileNotSelf(reg, game.Data.MapObj(map).HexObj(tx, ty).Regime) Then Return -1
                                                     Dim c As Integer = UnitStepCost(unr, fx, fy, tx, ty, map, d, useZOC)
                                                     If c >= 0 AndAlso Not IsNothing(extraCost) Then c += extraCost.Value(tx, ty)
                                                     Return c
                                                 End Function, ZocLeave(useZOC, reg, map))
        FillTempAttack(unr, map, budget, useZOC, f10 AndAlso game.Data.UnitObj(unr).IsHQ)
        Return result
    End Function

    ''' <summary>
    ''' After a prediction for unr: TempValueSpecial2(map) gets the fuel a move to each reached hex
    ''' burns, as ExecuteMovement burns it: every SF with FuelForMove above 0 and a fuel slot
    ''' (FuelRegimeVar > -1) (also of transported units; not a theater 2 SF in a unit with navy)
    ''' takes FuelForMove per 10 of its own AP costs along the path (theater 2 at half), at least
    ''' FuelForMove, times its Qty. None to the free-combat hex.
    ''' </summary>
    Private Sub FillTempFuel(ByVal unr As Integer, ByVal map As Integer, ByVal reached As CoordList)
        RedimTempValueSpecial2(0)
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim sfs As New List(Of Integer)
        For t As Integer = -1 To u.TransportCounter
            Dim tu As Integer = If(t = -1, unr, u.TransportList(t))
            For i As Integer = 0 To game.Data.UnitObj(tu).SFCount
                Dim st As SFTypeClass = game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(tu).SFList(i)).Type)
                If st.FuelForMove > 0 And st.FuelRegimeVar > -1 And Not (st.Theater = 2 AndAlso HasUnitNavySF(tu)) Then sfs.Add(game.Data.UnitObj(tu).SFList(i))
            Next
        Next
        If sfs.Count = 0 Then Exit Sub
        Dim w(sfs.Count - 1, game.Data.MapObj(map).MapWidth, game.Data.MapObj(map).MapHeight) As Integer
        ' Reached hexes come in the order they were settled, so a hex's came-from is done before it.
        For i As Integer = 1 To reached.counter
            Dim c As Coordinate = reached.coord(i)
            Dim p As Coordinate = game.EditObj.TempCameFrom(map).Value(c.x, c.y)
            Dim fuel As Integer = 0
            For s As Integer = 0 To sfs.Count - 1
                Dim st As SFTypeClass = game.Data.SFTypeObj(game.Data.SFObj(sfs(s)).Type)
                Dim sc As Integer = RegimeTraceCost(u.Regime, st.MoveType, p.x, p.y, c.x, c.y, map, HexFacing(p.x, p.y, map, c.x, c.y, map), False, False, True, st.MoveRedux, 1.0F)
                If st.Theater = 2 Then sc = CInt(sc / 2)
                If sc < 0 Or sc > 4000 Then sc = 0
                w(s, c.x, c.y) = w(s, p.x, p.y) + sc
                Dim re As Integer = CInt(st.FuelForMove * (w(s, c.x, c.y) / 10))
                If st.FuelForMove > re And w(s, c.x, c.y) > 0 Then re = st.FuelForMove
                fuel += re * game.Data.SFObj(sfs(s)).Qty
            Next
            If Not (u.FreeCombatX = c.x And u.FreeCombatY = c.y) Then game.EditObj.TempValueSpecial2(map).Value(c.x, c.y) = fuel
        Next
    End Sub

    ''' <summary>
    ''' After a prediction for unr: TempAttack(map).Value(x,y,s) is set on each hex with hostile
    ''' units whose neighbour in direction s+1 was reached with AP left; TempValue there becomes
    ''' the cheapest cost via such a neighbour (its cost plus the step in) and TempCameFrom that neighbour,
    ''' except for an HQ kept out of hostile-held hexes (hqOut), whose prediction does not reach them.
    ''' </summary>
    Private Sub FillTempAttack(ByVal unr As Integer, ByVal map As Integer, ByVal budget As Integer, ByVal useZOC As Boolean, ByVal hqOut As Boolean)
        RedimTempAttack(False)
        Dim reg As Integer = game.Data.UnitObj(unr).Regime
        Dim tv As MapMatrix2 = game.EditObj.TempValue(map)
        For x As Integer = 0 To game.Data.MapObj(map).MapWidth
            For y As Integer = 0 To game.Data.MapObj(map).MapHeight
                If HasHostileUnits(reg, x, y, map) Then
                    For s As Integer = 0 To 5
                        Dim n As Coordinate = HexNeighbour(x, y, map, s + 1)
                        If n.onmap AndAlso tv.Value(n.x, n.y) < budget AndAlso Not HasHostileUnits(reg, n.x, n.y, map) Then
                            Dim c As Integer = UnitStepCost(unr, n.x, n.y, x, y, map, (s + 3) Mod 6 + 1, useZOC, False)
                            If c >= 0 Then
                                game.EditObj.TempAttack(map).Value(x, y, s) = True
                                If Not hqOut AndAlso tv.Value(n.x, n.y) + c < tv.Value(x, y) Then tv.Value(x, y) = tv.Value(n.x, n.y) + c : game.EditObj.TempCameFrom(map).Value(x, y) = n
                            End If
                        End If
                    Next
                End If
            Next
        Next
    End Sub

    ''' <summary>One prediction per unit of the group moving with unr (same hex, or same historical unit per RuleVar(954)); a hex counts as reached with its dearest cost.</summary>
    Public Function MakeMovePredictionGroup(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal useZOC As Boolean, ByVal f5 As Boolean, ByVal f6 As Boolean, ByVal f7 As Boolean, ByVal f8 As Boolean, ByVal extraAP As Integer, ByVal f10 As Boolean, ByVal f11 As Boolean, ByVal f12 As Boolean, ByVal f13 As Boolean, ByVal f14 As Boolean, ByVal f15 As Boolean, ByVal f16 As Boolean, ByVal apOverride As Integer) As CoordList
        Dim m As MapClass = game.Data.MapObj(map)
        Dim worst(m.MapWidth, m.MapHeight) As Integer
        Dim group As New List(Of Integer)
        For i As Integer = 0 To game.Data.UnitCounter
            Dim u As UnitClass = game.Data.UnitObj(i)
            If u.PreDef = -1 And u.Regime = game.Data.UnitObj(unr).Regime And u.Map = map Then
                If i = unr OrElse (game.Data.RuleVar(954) = 1 And u.X = x And u.Y = y) OrElse (game.Data.RuleVar(954) <> 1 And u.Historical > -1 And u.Historical = game.Data.UnitObj(unr).Historical) Then group.Add(i)
            End If
        Next
        For Each g As Integer In group
            MakeMovePrediction(g, game.Data.UnitObj(g).X, game.Data.UnitObj(g).Y, map, useZOC, , , , , extraAP, f10, , , , , , , apOverride)
            For i As Integer = 0 To m.MapWidth
                For j As Integer = 0 To m.MapHeight
                    worst(i, j) = Math.Max(worst(i, j), game.EditObj.TempValue(map).Value(i, j))
                Next
            Next
        Next
        ' The last prediction was for a group member; redo unr's own so TempCameFrom is its path.
        MakeMovePrediction(unr, x, y, map, useZOC, , , , , extraAP, f10, , , , , , , apOverride)
        Dim result As New CoordList
        result.AddCoord(x, y, map)
        For i As Integer = 0 To m.MapWidth
            For j As Integer = 0 To m.MapHeight
                game.EditObj.TempValue(map).Value(i, j) = worst(i, j)
                If worst(i, j) < 9999 And Not (i = x And j = y) Then result.AddCoord(i, j, map, worst(i, j))
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Regime-wide trace (supply, transfer, move matrices) for move type movetype from x,y up to
    ''' maxCost AP. noEnemyHex: hostile-held hexes cannot be entered; enemyZOC: a hex in hostile
    ''' ZOC can be entered but not left; noNeutralHex: only own and allied hexes; noEnemyUnits:
    ''' hexes with hostile units cannot be entered. Stops at targetX,targetY when given, keeps
    ''' within maxHexes steps and multiplies step costs by costMultiplier.
    ''' </summary>
    Public Function MakeMovePrediction2(ByVal regnr As Integer, ByVal movetype As Integer, ByVal traceType As Integer, ByVal maxCost As Integer, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer,
                                        Optional ByVal noEnemyHex As Boolean = False, Optional ByVal enemyZOC As Boolean = False, Optional ByVal noNeutralHex As Boolean = False, Optional ByVal noEnemyUnits As Boolean = False,
                                        Optional ByVal f11 As Boolean = False, Optional ByVal f12 As Boolean = False, Optional ByVal f13 As Boolean = False, Optional ByVal f14 As Boolean = False, Optional ByVal f15 As Boolean = False, Optional ByVal f16 As Boolean = False, Optional ByVal f17 As Boolean = False,
                                        Optional ByVal moveRedux As Integer = 0, Optional ByVal f19 As Boolean = False, Optional ByVal f20 As Boolean = False, Optional ByVal f21 As Boolean = False, Optional ByVal f22 As Boolean = False,
                                        Optional ByVal i23 As Integer = -1, Optional ByVal targetX As Integer = -1, Optional ByVal targetY As Integer = -1, Optional ByVal targetMap As Integer = -1, Optional ByVal i27 As Integer = 0,
                                        Optional ByVal maxHexes As Integer = 9999, Optional ByVal sfType As Integer = -1, Optional ByVal qty As Integer = 0,
                                        Optional ByVal f31 As Boolean = False, Optional ByVal f32 As Boolean = False, Optional ByVal f33 As Boolean = False, Optional ByVal f34 As Boolean = False, Optional ByVal f35 As Boolean = False,
                                        Optional ByVal i36 As Integer = 0, Optional ByVal costMultiplier As Single = 1.0F, Optional ByVal i38 As Integer = 0, Optional ByVal i39 As Integer = 0, Optional ByVal f40 As Boolean = False, Optional ByVal i41 As Integer = 0) As CoordList
        Return Predict(x, y, map, maxCost, maxHexes, Function(fx, fy, tx, ty, d) RegimeTraceCost(regnr, movetype, fx, fy, tx, ty, map, d, noEnemyHex, noNeutralHex, noEnemyUnits, moveRedux, costMultiplier),
                       ZocLeave(enemyZOC, regnr, map), targetX, targetY)
    End Function

    Private Function RegimeTraceCost(ByVal regnr As Integer, ByVal mt As Integer, ByVal fx As Integer, ByVal fy As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal map As Integer, ByVal d As Integer, ByVal noEnemyHex As Boolean, ByVal noNeutralHex As Boolean, ByVal noEnemyUnits As Boolean, ByVal moveRedux As Integer, ByVal costMultiplier As Single) As Integer
        Dim owner As Integer = game.Data.MapObj(map).HexObj(tx, ty).Regime
        If noEnemyHex AndAlso IsHostileNotSelf(regnr, owner) Then Return -1
        If noNeutralHex AndAlso Not IsAlliedOrSelf(regnr, owner, False) Then Return -1
        Dim c As Integer = RegimeStepCost(regnr, mt, fx, fy, tx, ty, map, d, moveRedux, noEnemyUnits, False)
        If c < 0 Then Return -1
        Return CInt(c * costMultiplier)
    End Function

    ''' <summary>Logistics (LIS) trace from an SHQ: the supply move type through own and allied hexes, not into hostile units, up to maxAP.</summary>
    Public Function MakeMovePredictionLIS(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal movetype As Integer, ByVal f4 As Boolean, ByVal f5 As Boolean, ByVal useAir As Boolean, ByVal i7 As Integer, ByVal maxAP As Integer, ByVal f9 As Boolean, ByVal f10 As Boolean) As CoordList
        If movetype = -1 Then movetype = CInt(game.Data.RuleVar(99))
        Return MakeMovePrediction2(game.Data.Turn, movetype, 99, maxAP, x, y, map, True, True, True, True)
    End Function

    ''' <summary>Cost matrix towards xtar,ytar for auto-moving units: 1 + the land-transfer AP cost from the target, 0 where it cannot be reached.</summary>
    Public Function AutoMoveLongRangeMatrix(ByVal xtar As Integer, ByVal ytar As Integer, ByVal w As Integer, ByVal h As Integer) As AIMatrix
        Dim keepV As MapMatrix2 = game.EditObj.TempValue(0).Clone
        Dim keepC As MapMatrix2Coordinate = game.EditObj.TempCameFrom(0).Clone
        MakeMovePrediction2(game.Data.Turn, CInt(game.Data.RuleVar(0)), 0, 999999, xtar, ytar, 0, True, False, False, True)
        Dim mat As New AIMatrix
        For i As Integer = 0 To w
            For j As Integer = 0 To h
                If game.EditObj.TempValue(0).Value(i, j) < 9999 Then mat.Value(i, j) = game.EditObj.TempValue(0).Value(i, j) + 1
            Next
        Next
        game.EditObj.TempValue(0) = keepV
        game.EditObj.TempCameFrom(0) = keepC
        Return mat
    End Function

    ''' <summary>AP cost (in x) for unit unr to step from fx,fy into the neighbouring tx,ty (also to attack hostile units there); 9999 when it cannot.</summary>
    Public Function MoveApCostPreview(ByVal unr As Integer, ByVal ux As Integer, ByVal uy As Integer, ByVal fx As Integer, ByVal fy As Integer, ByVal fmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal tmap As Integer, Optional ByVal useZOC As Boolean = True, Optional ByVal f10 As Boolean = False, Optional ByVal f11 As Boolean = False, Optional ByVal f12 As Boolean = False, Optional ByVal f13 As Boolean = False, Optional ByVal f14 As Boolean = False, Optional ByVal f15 As Boolean = False, Optional ByVal f16 As Boolean = False, Optional ByVal i17 As Integer = -1, Optional ByVal i18 As Integer = 0, Optional ByVal i19 As Integer = 0, Optional ByVal f20 As Boolean = False, Optional ByVal i21 As Integer = 0, Optional ByVal i22 As Integer = -1, Optional ByVal f23 As Boolean = False) As Coordinate
        Dim r As Coordinate
        r.x = 9999
        Dim d As Integer = HexFacing(fx, fy, fmap, tx, ty, tmap)
        If d > 0 Then
            Dim c As Integer = UnitStepCost(unr, fx, fy, tx, ty, fmap, d, useZOC, False)
            If c >= 0 Then r.x = c : r.onmap = True
        End If
        Return r
    End Function

    ''' <summary>AP cost (in x) for move type movetype of regnr to step from fx,fy into the neighbouring tx,ty; 9999 when it cannot.</summary>
    Public Function MoveApCostPreview2(ByVal x1 As Integer, ByVal y1 As Integer, ByVal regnr As Integer, ByVal movetype As Integer, ByVal theater As Integer, ByVal fx As Integer, ByVal fy As Integer, ByVal fmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal tmap As Integer,
                                       ByVal noEnemyHex As Boolean, ByVal f12 As Boolean, ByVal f13 As Boolean, ByVal f14 As Boolean, ByVal f15 As Boolean, ByVal f16 As Boolean, ByVal f17 As Boolean, ByVal f18 As Boolean, ByVal f19 As Boolean, ByVal moveRedux As Integer,
                                       ByVal f21 As Boolean, ByVal f22 As Boolean, ByVal f23 As Boolean, ByVal f24 As Boolean, ByVal i25 As Integer, ByVal i26 As Integer, ByVal i27 As Integer, ByVal i28 As Integer, ByVal i29 As Integer, ByVal i30 As Integer,
                                       ByVal f31 As Boolean, ByVal f32 As Boolean, ByVal f33 As Boolean, ByVal f34 As Boolean, ByVal i35 As Integer, ByVal costMultiplier As Single, ByVal i37 As Integer, ByVal i38 As Integer) As Coordinate
        Dim r As Coordinate
        r.x = 9999
        Dim d As Integer = HexFacing(fx, fy, fmap, tx, ty, tmap)
        If d > 0 Then
            Dim c As Integer = RegimeTraceCost(regnr, movetype, fx, fy, tx, ty, fmap, d, noEnemyHex, False, True, moveRedux, costMultiplier)
            If c >= 0 Then r.x = c : r.onmap = True
        End If
        Return r
    End Function

    ''' <summary>AP cost for unit unr to step from fx,fy into the neighbouring tx,ty (9999 when it cannot).</summary>
    Public Function MoveApCostPreview3(ByVal unr As Integer, ByVal fx As Integer, ByVal fy As Integer, ByVal fmap As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal tmap As Integer, ByVal useZOC As Boolean, ByVal f8 As Boolean, ByVal f9 As Boolean, ByVal f10 As Boolean, ByVal f11 As Boolean, ByVal f12 As Boolean, ByVal f13 As Boolean, ByVal f14 As Boolean, ByVal i15 As Integer, ByVal i16 As Integer, ByVal blocked As MapMatrix2Boolean, ByVal maxCost As Integer, ByVal extraCost As MapMatrix2) As Integer
        If Not IsNothing(blocked) AndAlso blocked.Value(tx, ty) Then Return 9999
        Dim c As Integer = MoveApCostPreview(unr, fx, fy, fx, fy, fmap, tx, ty, tmap, useZOC).x
        If c < 9999 AndAlso Not IsNothing(extraCost) Then c += extraCost.Value(tx, ty)
        Return Math.Min(c, 9999)
    End Function

    ''' <summary>Cheapest cost for the supply move type (RuleVar(99)) to enter x,y from any neighbour; 9999 when none.</summary>
    Public Function HexLowestRulevar99moveCost(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        Dim best As Integer = 9999
        For d As Integer = 1 To 6
            Dim n As Coordinate = HexNeighbour(x, y, map, d)
            If n.onmap Then
                Dim c As Integer = TerrainStepCost(CInt(game.Data.RuleVar(99)), n.x, n.y, x, y, map, HexFacing(n.x, n.y, map, x, y, map))
                If c >= 0 And c < best Then best = c
            End If
        Next
        Return best
    End Function

    '--------------------------------------------------------------------- hex features

    Public Function HasHexRoad(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Return HexRoadCount(x, y, map) > 0
    End Function

    Public Function HexRoadCount(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        Dim n As Integer
        For s As Integer = 0 To 5
            If game.Data.MapObj(map).HexObj(x, y).RoadType(s) > -1 Then n += 1
        Next
        Return n
    End Function

    Public Function HasHexBridge(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        For s As Integer = 0 To 5
            If game.Data.MapObj(map).HexObj(x, y).Bridge(s) Then Return True
        Next
        Return False
    End Function

    ''' <summary>A road crossing a river side with no bridge there.</summary>
    Public Function HasHexBrokenBridge(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim h As HexClass = game.Data.MapObj(map).HexObj(x, y)
        For s As Integer = 0 To 5
            If h.RoadType(s) > -1 And h.RiverType(s) > -1 And Not h.Bridge(s) Then Return True
        Next
        Return False
    End Function

    Public Function IsHexPort(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim l As Integer = game.Data.MapObj(map).HexObj(x, y).Location
        Return l > -1 AndAlso game.Data.LocTypeObj(game.Data.LocObj(l).Type).IsPort
    End Function

    Public Function IsHexAirfield(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        Dim l As Integer = game.Data.MapObj(map).HexObj(x, y).Location
        Return l > -1 AndAlso (game.Data.LocTypeObj(game.Data.LocObj(l).Type).IsAirfield Or game.Data.LocObj(l).isAirfield)
    End Function

    Public Function IsHexNextToSea(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        For d As Integer = 1 To 6
            Dim n As Coordinate = HexNeighbour(x, y, map, d)
            If n.onmap AndAlso game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(n.x, n.y).LandscapeType).IsSea Then Return True
        Next
        Return False
    End Function

    Public Function HasHexNavyUnit(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim h As HexClass = game.Data.MapObj(0).HexObj(x, y)
        For i As Integer = 0 To h.UnitCounter
            If HasUnitNavySF(h.UnitList(i)) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Move type of unit unr: that of its slowest SF on the RuleVar(38) reference landscape.</summary>
    Public Function GetMoveType(ByVal unr As Integer) As Integer
        Dim best As Integer = -1, bestCost As Integer = -1
        Dim lt As Integer = CInt(game.Data.RuleVar(38))
        For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
            Dim mt As Integer = SFMoveType(game.Data.UnitObj(unr).SFList(i))
            If game.Data.LandscapeTypeObj(lt).MoveCost(mt) > bestCost Then bestCost = game.Data.LandscapeTypeObj(lt).MoveCost(mt) : best = mt
        Next
        Return best
    End Function
End Class
