''' <summary>
''' The planners of the DC2 AI: each builds one matrix the theaters (AITheater) and the world
''' simulation (AIWorld) read. Window matrices start at Left/Top of the theater and are Width x
''' Height big; owner matrices hold 0 (neutral), REGIME_SELF (own or allied) or REGIME_ENEMY.
''' </summary>
Partial Public Class DC2AIClass

    ''' <summary>The neighbour in direction d of cell x,y of matrix m, in m's cells (onmap False outside m).</summary>
    Public Function MatrixNeighbour(ByVal m As AIMatrix, ByVal x As Integer, ByVal y As Integer, ByVal d As Integer) As Coordinate
        Dim c As Coordinate = TempHexNeighbour(GetRealX(x, m.Left), y + m.Top, d)
        If Not c.onmap Then Return c
        c.x = GetMatrixX(c.x, m.Left)
        c.y -= m.Top
        c.onmap = c.x >= 0 And c.y >= 0 And c.x <= m.Width And c.y <= m.Height
        Return c
    End Function

    ''' <summary>REGIME_SELF for the AI's own or allied regimes, REGIME_ENEMY for regimes at war with it, else 0.</summary>
    Public Function GetOwnerValue(ByVal regnr As Integer) As Integer
        If regnr < 0 Then Return 0
        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, regnr) Then Return REGIME_SELF
        If IsEnemyRegime(regnr) Then Return REGIME_ENEMY
        Return 0
    End Function

    Public Function SetOwnerMatrix(ByVal tleft As Integer, ByVal ttop As Integer, ByVal twidth As Integer, ByVal theight As Integer) As AIMatrix
        Dim m As New AIMatrix(Me, twidth, theight, ttop, tleft)
        For x As Integer = 0 To twidth
            For y As Integer = 0 To theight
                If y + ttop <= map.MapHeight AndAlso GetRealX(x, tleft) <= map.MapWidth Then m.Value(x, y) = GetOwnerValue(map.HexObj(GetRealX(x, tleft), y + ttop).Regime)
            Next
        Next
        Return m
    End Function

    ''' <summary>
    ''' The fronts of frontMatrix inside the theater's window (only front frontid when above -1;
    ''' with useZones also the hexes of the front's defensive zone). intoEnemy carries the ids
    ''' VAR_FRONTLINE_DEPTH hexes into enemy ground, deep (an attack) two hexes further.
    ''' </summary>
    Public Function SetFrontAreaMatrix(ByVal theater As AITheater, ByVal towner As AIMatrix, ByVal frontid As Integer, ByVal useZones As Boolean, ByVal intoEnemy As Boolean, ByVal deep As Boolean) As AIMatrix
        Dim m As New AIMatrix(Me, theater.Width, theater.Height, theater.Top, theater.Left)
        Dim v As Integer
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                v = frontMatrix.Value(GetRealX(x, m.Left), y + m.Top)
                If useZones AndAlso VAR_MATRIX_ZONES.Value(GetRealX(x, m.Left), y + m.Top) + 1000000 = frontid Then v = frontid
                If frontid = -1 Or v = frontid Then m.Value(x, y) = v
            Next
        Next
        If intoEnemy Then
            Dim steps As Integer = VAR_FRONTLINE_DEPTH + If(deep, 2, 0)
            For s As Integer = 1 To steps
                Dim grow As AIMatrix = m.Clone
                For x As Integer = 0 To m.Width
                    For y As Integer = 0 To m.Height
                        If m.Value(x, y) = 0 And towner.Value(x, y) = REGIME_ENEMY Then
                            For d As Integer = 0 To 5
                                Dim c As Coordinate = MatrixNeighbour(m, x, y, d)
                                If c.onmap AndAlso m.Value(c.x, c.y) > 0 Then grow.Value(x, y) = m.Value(c.x, c.y) : Exit For
                            Next
                        End If
                    Next
                Next
                m = grow
            Next
        End If
        Return m
    End Function

    ''' <summary>True when own unit u takes part in the matrix asked for (see SetTroopsAndAPMatrix).</summary>
    Private Function CountsForTroops(ByVal u As Integer, ByVal tfrontList As AIFrontList, ByVal frontid As Integer, ByVal allFriendly As Boolean, ByVal tfrontArea As AIMatrix, ByVal areaFrontid As Integer) As Boolean
        If allFriendly Then Return True
        Dim aiid As Integer = game.Data.UnitObj(u).AIid
        If Not IsNothing(tfrontList) Then
            For f As Integer = 0 To tfrontList.Counter
                If tfrontList.Front(f).units.FindAiIDSlot(aiid) > -1 Or tfrontList.Front(f).artUnits.FindAiIDSlot(aiid) > -1 Then Return True
            Next
        End If
        If frontid > -1 Then
            Dim fr As AIFront = FrontList.FindFront(frontid)
            If Not IsNothing(fr) AndAlso (fr.units.FindAiIDSlot(aiid) > -1 Or fr.artUnits.FindAiIDSlot(aiid) > -1) Then Return True
        End If
        If Not IsNothing(tfrontArea) And areaFrontid > -1 Then
            Dim mx As Integer = GetMatrixX(game.Data.UnitObj(u).X, tfrontArea.Left), my As Integer = game.Data.UnitObj(u).Y - tfrontArea.Top
            If mx >= 0 And my >= 0 And mx <= tfrontArea.Width And my <= tfrontArea.Height AndAlso tfrontArea.Value(mx, my) = areaFrontid And frontid = -1 Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' troops: the power (TempUnitPowerAbs) of the land units on each hex of the window: every
    ''' enemy unit, and the own units of frontList's fronts, of front frontid, standing in
    ''' frontArea's front areaFrontid, or all of them (allFriendly). move: the lowest AP of those
    ''' own units on the hex (currentAP) or a full 100.
    ''' </summary>
    Public Sub SetTroopsAndAPMatrix(ByRef troops As AIMatrix, ByRef move As AIMatrix, ByVal twidth As Integer, ByVal theight As Integer, ByVal tleft As Integer, ByVal ttop As Integer, ByVal tfrontList As AIFrontList, ByVal frontid As Integer, ByVal allFriendly As Boolean, ByVal currentAP As Boolean, ByVal tfrontArea As AIMatrix, ByVal areaFrontid As Integer)
        troops = New AIMatrix(Me, twidth, theight, ttop, tleft)
        move = New AIMatrix(Me, twidth, theight, ttop, tleft)
        For u As Integer = 0 To game.Data.UnitCounter
            Dim un As UnitClass = game.Data.UnitObj(u)
            If un.PreDef = -1 And un.X > -1 And un.Map = 0 AndAlso game.HandyFunctionsObj.HasUnitlandSF(u) Then
                Dim mx As Integer = GetMatrixX(un.X, tleft), my As Integer = un.Y - ttop
                If mx >= 0 And my >= 0 And mx <= twidth And my <= theight Then
                    Dim side As Integer = GetOwnerValue(un.Regime)
                    If side = REGIME_ENEMY Then
                        troops.Value(mx, my) += un.TempUnitPowerAbs
                    ElseIf side = REGIME_SELF AndAlso CountsForTroops(u, tfrontList, frontid, allFriendly, tfrontArea, areaFrontid) Then
                        troops.Value(mx, my) += un.TempUnitPowerAbs
                        Dim ap As Integer = If(currentAP, game.HandyFunctionsObj.GetLowestAp(u), 100)
                        If move.Value(mx, my) = 0 Or ap < move.Value(mx, my) Then move.Value(mx, my) = ap
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>Rescales the own (and with enemyToo the enemy) hexes of troops from absolute power to the units' readiness-weighted TempUnitPower.</summary>
    Public Sub SetTroopsWithOwnTempPower(ByRef troops As AIMatrix, ByVal twidth As Integer, ByVal theight As Integer, ByVal tleft As Integer, ByVal ttop As Integer, ByVal enemyToo As Boolean)
        For x As Integer = 0 To twidth
            For y As Integer = 0 To theight
                Dim h As HexClass = map.HexObj(GetRealX(x, tleft), y + ttop)
                Dim side As Integer = GetOwnerValue(h.Regime)
                If troops.Value(x, y) > 0 And (side = REGIME_SELF Or enemyToo) Then
                    Dim abs, tmp As Integer
                    For i As Integer = 0 To h.UnitCounter
                        abs += game.Data.UnitObj(h.UnitList(i)).TempUnitPowerAbs
                        tmp += game.Data.UnitObj(h.UnitList(i)).TempUnitPower
                    Next
                    If abs > 0 Then troops.Value(x, y) = CInt(troops.Value(x, y) * tmp / abs)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' The enemy power pressing on each own hex of front frontid (any front for -1) in frontline:
    ''' the power of the bordering enemy hexes of enemyTroops, each enemy hex shared out over the
    ''' own front hexes it borders.
    ''' </summary>
    Public Function SetEnemyPressureMatrix(ByVal towner As AIMatrix, ByVal enemyTroops As AIMatrix, ByVal frontline As AIMatrix, ByVal frontid As Integer) As AIMatrix
        Return Pressure(towner, enemyTroops, frontline, frontid, REGIME_SELF, True)
    End Function

    ''' <summary>As SetEnemyPressureMatrix, but every own hex gets the full power of each enemy hex it borders.</summary>
    Public Function SetEnemyPressureFullMatrix(ByVal towner As AIMatrix, ByVal enemyTroops As AIMatrix, ByVal frontline As AIMatrix, ByVal frontid As Integer) As AIMatrix
        Return Pressure(towner, enemyTroops, frontline, frontid, REGIME_SELF, False)
    End Function

    ''' <summary>The own power pressing on each enemy hex (shared out as in SetEnemyPressureMatrix).</summary>
    Public Function SetFriendlyPressureMatrix(ByVal towner As AIMatrix, ByVal troops As AIMatrix) As AIMatrix
        Return Pressure(towner, troops, Nothing, -1, REGIME_ENEMY, True)
    End Function

    Private Function Pressure(ByVal towner As AIMatrix, ByVal troops As AIMatrix, ByVal frontline As AIMatrix, ByVal frontid As Integer, ByVal side As Integer, ByVal share As Boolean) As AIMatrix
        Dim m As New AIMatrix(Me, towner.Width, towner.Height, towner.Top, towner.Left)
        Dim other As Integer = If(side = REGIME_SELF, REGIME_ENEMY, REGIME_SELF)
        Dim targets As New List(Of Coordinate)
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                If towner.Value(x, y) = other And troops.Value(x, y) > 0 Then
                    targets.Clear()
                    For d As Integer = 0 To 5
                        Dim c As Coordinate = MatrixNeighbour(m, x, y, d)
                        If c.onmap AndAlso towner.Value(c.x, c.y) = side AndAlso (IsNothing(frontline) OrElse frontid = -1 OrElse frontline.Value(c.x, c.y) = frontid) Then targets.Add(c)
                    Next
                    For Each c As Coordinate In targets
                        m.Value(c.x, c.y) += If(share, CInt(troops.Value(x, y) / targets.Count), troops.Value(x, y))
                    Next
                End If
            Next
        Next
        Return m
    End Function

    ''' <summary>
    ''' The own power of each own hex of front frontid as a percentage of the enemy pressure on it
    ''' (at most 998); 999 where no enemy presses.
    ''' </summary>
    Public Function SetRatioInPercentage(ByVal troops As AIMatrix, ByVal tpressure As AIMatrix, ByVal frontline As AIMatrix, ByVal frontid As Integer) As AIMatrix
        Dim m As New AIMatrix(Me, troops.Width, troops.Height, troops.Top, troops.Left)
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                If GetOwnerValue(map.HexObj(GetRealX(x, m.Left), y + m.Top).Regime) = REGIME_SELF And (frontid = -1 OrElse frontline.Value(x, y) = frontid) Then
                    m.Value(x, y) = If(tpressure.Value(x, y) > 0, Math.Min(998, CInt(troops.Value(x, y) * 100 / tpressure.Value(x, y))), 999)
                End If
            Next
        Next
        Return m
    End Function

    ''' <summary>The enemy power of each enemy hex as a percentage of the own pressure on it (at most 998); 999 where none presses.</summary>
    Public Function SetRatioForEnemyInPercentage(ByVal troops As AIMatrix, ByVal tpressure As AIMatrix, ByVal towner As AIMatrix) As AIMatrix
        Dim m As New AIMatrix(Me, troops.Width, troops.Height, troops.Top, troops.Left)
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                If towner.Value(x, y) = REGIME_ENEMY Then m.Value(x, y) = If(tpressure.Value(x, y) > 0, Math.Min(998, CInt(troops.Value(x, y) * 100 / tpressure.Value(x, y))), 999)
            Next
        Next
        Return m
    End Function

    ''' <summary>
    ''' Bottlenecks of a supply net: each hex of side in supply hangs on its lowest neighbour
    ''' towards the source; a hex's value is the percentage of the counted hexes (those in mask
    ''' with maskValue, or all) that hang on it. smooth > 0 averages the result over that range.
    ''' </summary>
    Private Function Bottleneck(ByVal supply As AIMatrix, ByVal towner As AIMatrix, ByVal side As Integer, ByVal mask As AIMatrix, ByVal maskValue As Integer, ByVal smooth As Integer) As AIMatrix
        Dim m As New AIMatrix(Me, supply.Width, supply.Height, supply.Top, supply.Left)
        Dim cells As New List(Of Coordinate)
        Dim total As Integer
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                If towner.Value(x, y) = side And supply.Value(x, y) < 9999 Then cells.Add(New Coordinate(x, y))
            Next
        Next
        ' Farthest first, so a hex passes on its own count plus all that hang on it.
        cells.Sort(Function(a, b) supply.Value(b.x, b.y).CompareTo(supply.Value(a.x, a.y)))
        Dim carry As New AIMatrix(Me, m.Width, m.Height, m.Top, m.Left)
        For Each c As Coordinate In cells
            If IsNothing(mask) OrElse mask.Value(c.x, c.y) = maskValue Then carry.Value(c.x, c.y) += 1 : total += 1
            m.Value(c.x, c.y) = carry.Value(c.x, c.y)
            Dim best As Coordinate
            For d As Integer = 0 To 5
                Dim n As Coordinate = MatrixNeighbour(m, c.x, c.y, d)
                If n.onmap AndAlso towner.Value(n.x, n.y) = side AndAlso supply.Value(n.x, n.y) < supply.Value(c.x, c.y) AndAlso (Not best.onmap OrElse supply.Value(n.x, n.y) < supply.Value(best.x, best.y)) Then best = n
            Next
            If best.onmap Then carry.Value(best.x, best.y) += carry.Value(c.x, c.y)
        Next
        For Each c As Coordinate In cells
            m.Value(c.x, c.y) = CInt(100 * m.Value(c.x, c.y) / Math.Max(1, total))
        Next
        If smooth > 0 Then m = m.AverageValuesForSameRegime(smooth, towner, True, side)
        Return m
    End Function

    ''' <summary>Bottlenecks (0-100) of the own supply net tsupply; ownFrontOnly counts only the hexes of front's frontMatrix area.</summary>
    Public Function SetFriendlyBottleNeckMatrix(ByVal front As AIFront, ByVal tsupply As AIMatrix, ByVal towner As AIMatrix, ByVal ownFrontOnly As Boolean, ByVal smooth As Integer) As AIMatrix
        Return Bottleneck(tsupply, towner, REGIME_SELF, If(ownFrontOnly And Not IsNothing(front), WindowOf(frontMatrix, tsupply), Nothing), If(IsNothing(front), 0, front.FrontID), smooth)
    End Function

    ''' <summary>
    ''' Bottlenecks (0-100) of the enemy supply net in front's window; ownFrontOnly counts only the
    ''' enemy hexes in frontArea. Where the ideal enemy supply is much shorter than the actual one
    ''' the route is already cut, so the hex counts half.
    ''' </summary>
    Public Function SetEnemyBottleNeckMatrix_DC4version(ByVal front As AIFront, ByVal tfrontArea As AIMatrix, ByVal tsupply As AIMatrix, ByVal towner As AIMatrix, ByVal ownFrontOnly As Boolean, ByVal smooth As Integer, ByVal tsupplyIdeal As AIMatrix) As AIMatrix
        Dim m As AIMatrix = Bottleneck(tsupply, towner, REGIME_ENEMY, If(ownFrontOnly, tfrontArea, Nothing), front.FrontID, smooth)
        If Not IsNothing(tsupplyIdeal) Then
            For x As Integer = 0 To m.Width
                For y As Integer = 0 To m.Height
                    If tsupplyIdeal.Value(x, y) * 2 < tsupply.Value(x, y) Then m.Value(x, y) = CInt(m.Value(x, y) / 2)
                Next
            Next
        End If
        Return m
    End Function

    ''' <summary>The part of full-map matrix full under the window of matrix win.</summary>
    Public Function WindowOf(ByVal full As AIMatrix, ByVal win As AIMatrix) As AIMatrix
        Dim m As New AIMatrix(Me, win.Width, win.Height, win.Top, win.Left)
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                m.Value(x, y) = full.Value(GetRealX(x, m.Left), y + m.Top)
            Next
        Next
        Return m
    End Function

    ''' <summary>VP of every hex: its own VP plus the AI VP the regime gives it.</summary>
    Public Function SetVPMatrix() As AIMatrix
        Dim m As New AIMatrix(Me)
        For x As Integer = 0 To map.MapWidth
            For y As Integer = 0 To map.MapHeight
                m.Value(x, y) = map.HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn()).AIVP(0).Value(x, y)
                If CustomCalls.HasCustumCalls Then m.Value(x, y) = CInt(m.Value(x, y) * CustomCalls.CustomRuleTheaterModifiers_VpModifier(x, y))
            Next
        Next
        Return m
    End Function

    ''' <summary>The VP of the window of tfrontArea averaged over two hexes, kept on the hexes of front frontid.</summary>
    Public Function SetAveragedVPMatrix(ByVal tfrontArea As AIMatrix, ByVal frontid As Integer) As AIMatrix
        Dim m As AIMatrix = WindowOf(SetVPMatrix(), tfrontArea).AverageValuesForAnyRegime(2)
        m.RemoveValuesByNotMask(tfrontArea, frontid)
        Return m
    End Function

    ''' <summary>
    ''' What taking each enemy hex of the theater's front area is worth: 10, its VP ten times, and
    ''' 5 for each own hex around it (a concentric advance).
    ''' </summary>
    Public Function SetAdvanceMatrix(ByVal theater As AITheater, ByVal tfrontArea As AIMatrix, ByVal towner As AIMatrix) As AIMatrix
        Dim m As New AIMatrix(Me, tfrontArea.Width, tfrontArea.Height, tfrontArea.Top, tfrontArea.Left)
        Dim vp As AIMatrix = WindowOf(SetVPMatrix(), tfrontArea)
        For x As Integer = 0 To m.Width
            For y As Integer = 0 To m.Height
                If towner.Value(x, y) = REGIME_ENEMY And tfrontArea.Value(x, y) = theater.front.FrontID Then
                    m.Value(x, y) = 10 + 10 * Math.Max(0, vp.Value(x, y))
                    For d As Integer = 0 To 5
                        Dim c As Coordinate = MatrixNeighbour(m, x, y, d)
                        If c.onmap AndAlso towner.Value(c.x, c.y) = REGIME_SELF Then m.Value(x, y) += 5
                    Next
                End If
            Next
        Next
        Return m
    End Function

    ''' <summary>The power of the theater's front units that can reach each hex this turn.</summary>
    Public Function SetTroopReach(ByVal theater As AITheater) As AIMatrix
        Dim m As New AIMatrix(Me, theater.Width, theater.Height, theater.Top, theater.Left)
        For i As Integer = 0 To theater.front.units.counter
            Dim u As Integer = game.HandyFunctionsObj.GetUnitByAIid(theater.front.units.AIid(i))
            If u > -1 AndAlso Not IsNothing(theater.MoveCostMove) AndAlso i <= theater.MoveCostMove.GetUpperBound(0) AndAlso Not IsNothing(theater.MoveCostMove(i)) Then
                Dim ap As Integer = game.HandyFunctionsObj.GetLowestAp(u)
                For x As Integer = 0 To m.Width
                    For y As Integer = 0 To m.Height
                        Dim cost As Integer = theater.MoveCostMove(i).Value(x, y)
                        For d As Integer = 0 To 5
                            If Not IsNothing(theater.MoveCostAttack(i, d)) Then cost = Math.Min(cost, theater.MoveCostAttack(i, d).Value(x, y))
                        Next
                        If cost <= ap Then m.Value(x, y) += game.Data.UnitObj(u).TempUnitPowerAbs
                    Next
                Next
            End If
        Next
        Return m
    End Function

    ''' <summary>
    ''' How well unit unr's subformations fight the units on hex x,y: their attack against the
    ''' defenders' unit groups over their average attack, weighted by quantity (0.25 to 2).
    ''' </summary>
    Public Function GetCombatMatrixModifierVersusHex(ByVal unr As Integer, ByVal x As Integer, ByVal y As Integer) As Single
        Dim d As DataClass = game.Data
        Dim vs, avg As Double
        Dim h As HexClass = map.HexObj(x, y)
        For i As Integer = 0 To d.UnitObj(unr).SFCount
            Dim sf As SFClass = d.SFObj(d.UnitObj(unr).SFList(i))
            Dim t As SFTypeClass = d.SFTypeObj(sf.Type)
            For j As Integer = 0 To h.UnitCounter
                Dim e As UnitClass = d.UnitObj(h.UnitList(j))
                For k As Integer = 0 To e.SFCount
                    Dim esf As SFClass = d.SFObj(e.SFList(k))
                    vs += sf.Qty * esf.Qty * t.AttackPower(d.SFTypeObj(esf.Type).UnitGroup)
                    avg += sf.Qty * esf.Qty * t.AttackPower.Average()
                Next
            Next
        Next
        If avg <= 0 Then Return 1
        Return CSng(Math.Max(0.25, Math.Min(2, vs / avg)))
    End Function

    ''' <summary>The power of the units on every hex: own units, and with withEnemy enemy units too; noAir leaves air out.</summary>
    Public Function SetMatrixUnitPower(ByVal withEnemy As Boolean, ByVal noAir As Boolean) As AIMatrix
        Dim m As New AIMatrix(Me)
        For u As Integer = 0 To game.Data.UnitCounter
            Dim un As UnitClass = game.Data.UnitObj(u)
            If un.PreDef = -1 And un.X > -1 And un.Map = 0 AndAlso (GetOwnerValue(un.Regime) = REGIME_SELF Or (withEnemy And GetOwnerValue(un.Regime) = REGIME_ENEMY)) Then
                m.Value(un.X, un.Y) += game.HandyFunctionsObj.GetPowerPtsAbsolute(u, noAir, False)
            End If
        Next
        Return m
    End Function

    ''' <summary>
    ''' Moves a newly placed HQ hq and the units placed with it (its subordinates on its hex) to
    ''' the own, supplied hex just behind the front line of the front with the least own power per
    ''' front line hex. fronts, frontlines and supply are the AI's full-map matrices (built here if
    ''' this turn has none yet), owner holds 1 on own hexes and power the own power per hex.
    ''' </summary>
    Public Sub MetaRelocations(ByVal fronts As AIMatrix, ByVal owner As AIMatrix, ByVal power As AIMatrix, ByVal frontlines As AIMatrix, ByVal supply As AIMatrix, ByVal hq As Integer)
        If IsNothing(fronts) Or IsNothing(frontlines) Or IsNothing(supply) Then
            PrepareTurn()
            fronts = frontMatrix : frontlines = frontlinesMatrix : supply = friendlySupplyMatrix
        End If
        Dim hexes As New SimpleList, frontPower As New SimpleList
        For x As Integer = 0 To map.MapWidth
            For y As Integer = 0 To map.MapHeight
                If frontlines.Value(x, y) = 1 And fronts.Value(x, y) > 0 Then hexes.AddWeight(fronts.Value(x, y), 1)
                If fronts.Value(x, y) > 0 Then frontPower.AddWeight(fronts.Value(x, y), power.Value(x, y))
            Next
        Next
        Dim bestFront, bestScore As Integer
        bestFront = -1
        For i As Integer = 0 To hexes.Counter
            Dim score As Integer = CInt(frontPower.FindWeight(hexes.Id(i)) / hexes.Weight(i))
            If bestFront = -1 Or score < bestScore Then bestFront = hexes.Id(i) : bestScore = score
        Next
        If bestFront = -1 Then Exit Sub
        Dim target As Coordinate
        For x As Integer = 0 To map.MapWidth
            For y As Integer = 0 To map.MapHeight
                If fronts.Value(x, y) = bestFront And owner.Value(x, y) = 1 And frontlines.Value(x, y) <> 1 And supply.Value(x, y) < VAR_SUPPLY_MAXIMUM_RANGE Then
                    If Not target.onmap OrElse supply.Value(x, y) < supply.Value(target.x, target.y) Then target = New Coordinate(x, y) With {.onmap = True}
                End If
            Next
        Next
        If Not target.onmap Then Exit Sub
        Dim hx As Integer = game.Data.UnitObj(hq).X, hy As Integer = game.Data.UnitObj(hq).Y
        For u As Integer = game.Data.UnitCounter To 0 Step -1
            If u = hq OrElse (game.Data.UnitObj(u).HQ = hq And game.Data.UnitObj(u).X = hx And game.Data.UnitObj(u).Y = hy) Then
                map.HexObj(hx, hy).RemoveUnitFromList(u)
                game.Data.UnitObj(u).X = target.x
                game.Data.UnitObj(u).Y = target.y
                map.HexObj(target.x, target.y).AddUnitToList(u)
            End If
        Next
    End Sub
End Class
