''' <summary>
''' The DC2 AI's turn: PrepareTurn sets the unit powers, settings and full-map matrices;
''' MakeFronts cuts the front line into fronts and gives them their units; PlanStances picks
''' each front's stance by the score of the world simulation (AIWorld); RunFront plans the
''' front's orders with an AITheater and ExecuteMoveList carries them out.
''' </summary>
Partial Public Class DC2AIClass
    ''' <summary>The fronts of the turn being played.</summary>
    Public FrontList As New AIFrontList
    ''' <summary>The air, air transport and engineer (FRONTTYPE_ENGINEER) fronts, one per frontline front they serve (TargetFrontID).</summary>
    Public AirFronts, AirTransportFronts, EngineerFronts As New AIFrontList

    ''' <summary>Plays the turn of the AI regime whose turn it is.</summary>
    Public Sub ExecuteAI()
        game.EditObj.TempAIString = "DC2 AI: preparing"
        PrepareTurn()
        If CustomCalls.CustomRuleInitFrontlines_MLAalreadySet() Then CustomCalls.CustomRuleInitFrontlines_ResetMatrixes()
        MakeFronts()
        game.EditObj.TempAIString = "DC2 AI: planning fronts"
        If CustomCalls.CustomDoStrategicIterations() Then PlanStances()
        For i As Integer = 0 To FrontList.Counter
            game.EditObj.TempAIString = "DC2 AI: front " & (i + 1) & " of " & (FrontList.Counter + 1)
            game.EditObj.AIProgressNow = CInt(100 * i / (FrontList.Counter + 1))
            RunFront(FrontList.Front(i))
        Next
        If VAR_DEBUG_ON Then WriteLog("turn")
    End Sub

    ''' <summary>Unit powers and categories, the settings and the full-map matrices of this turn.</summary>
    Public Sub PrepareTurn()
        If IsNothing(TempHexNeighbour) OrElse TempHexNeighbour.GetUpperBound(0) <> map.MapWidth OrElse TempHexNeighbour.GetUpperBound(1) <> map.MapHeight Then SetTempHexNeighbours()
        game.NewAIObj.MakeTempCategories(False)
        game.NewAIObj.MakeTempMovementTypes(False)
        Dim help As Integer = CustomCalls.CustomHelpCombatModifier(game.Data.RegimeObj(game.Data.Turn).AIHelpCombat, game.Data.Turn)
        Dim perception As Single = If(game.Data.RuleVar(943) > 0, game.Data.RuleVar(943), 1)
        For u As Integer = 0 To game.Data.UnitCounter
            With game.Data.UnitObj(u)
                If .PreDef = -1 And .X > -1 Then
                    .TempUnitPowerAbs = game.HandyFunctionsObj.GetPowerPtsAbsolute(u, True, False)
                    .TempUnitPower = CInt(.TempUnitPowerAbs * game.HandyFunctionsObj.GetAverageRdn(u) / 100)
                    If .Regime = game.Data.Turn Then .TempUnitPower = CInt(.TempUnitPower * CustomCalls.GetUnitPowerModifier(u) * perception * (100 + help) / 100)
                End If
            End With
        Next
        InitVars()
        SetSupplySources()
        Dim owner As AIMatrix = SetOwnerMatrix(0, 0, map.MapWidth, map.MapHeight)
        friendlySupplyMatrixCameFrom = New AICoordinateMatrix(Me, map.MapWidth, map.MapHeight, 0, 0)
        enemySupplyMatrixCameFrom = New AICoordinateMatrix(Me, map.MapWidth, map.MapHeight, 0, 0)
        friendlySupplyMatrix = SupplyMatrix(REGIME_SELF, VAR_SUPPLY_FRIENDLY_MOVETYPE, owner, friendlySupplyMatrixCameFrom)
        enemySupplyMatrix = SupplyMatrix(REGIME_ENEMY, VAR_SUPPLY_ENEMY_MOVETYPE, owner, enemySupplyMatrixCameFrom)
        enemyBoostMatrix = Bottleneck(enemySupplyMatrix, owner, REGIME_ENEMY, Nothing, 0, 1)

        ' Own hexes without own units next to an enemy unit are probably lost next turn.
        probableOwner = owner.Clone
        Dim units As AIMatrix = SetMatrixUnitPower(True, True)
        For x As Integer = 0 To map.MapWidth
            For y As Integer = 0 To map.MapHeight
                If owner.Value(x, y) = REGIME_SELF And units.Value(x, y) = 0 Then
                    For d As Integer = 0 To 5
                        Dim c As Coordinate = TempHexNeighbour(x, y, d)
                        If c.onmap AndAlso owner.Value(c.x, c.y) = REGIME_ENEMY AndAlso units.Value(c.x, c.y) > 0 Then probableOwner.Value(x, y) = REGIME_ENEMY
                    Next
                End If
            Next
        Next
        ' Hexes from own ground: 0 on it, 1 next to it, -1 out of reach.
        friendlyDistance = owner.Clone
        friendlyDistance.SetAllValuesNotValueXTo(0, REGIME_SELF)
        friendlyDistance.SetValueXToValueY(REGIME_SELF, 1)
        friendlyDistance.ExpandAndAddValueForAnyRegime(99, False)
        friendlyDistance.SetAllValuesSubtractWith(1)
        SetFrontMatrices(owner)
        CustomCalls.CustomAfterInitialization()
    End Sub

    ''' <summary>The (at most four) supply sources of every regime: its supply locations with the most VP, else its HQs.</summary>
    Private Sub SetSupplySources()
        Dim rc As Integer = game.Data.RegimeCounter
        ReDim VAR_SUPPLY_ACTIVE(rc, 3), VAR_SUPPLY_X(rc, 3), VAR_SUPPLY_Y(rc, 3)
        For r As Integer = 0 To rc
            Dim list As New SimpleList
            For i As Integer = 0 To game.Data.LocCounter
                Dim l As LocationClass = game.Data.LocObj(i)
                If game.Data.LocTypeObj(l.Type).isSupplySource And map.HexObj(l.X, l.Y).Regime = r Then list.Add(i, map.HexObj(l.X, l.Y).VP, l.X, l.Y)
            Next
            If list.Counter = -1 Then
                For u As Integer = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(u).IsHQ And game.Data.UnitObj(u).Regime = r And game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).X > -1 Then list.Add(u, 0, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y)
                Next
            End If
            list.ReverseSort()
            For a As Integer = 0 To Math.Min(3, list.Counter)
                VAR_SUPPLY_ACTIVE(r, a) = True
                VAR_SUPPLY_X(r, a) = list.Data1(a)
                VAR_SUPPLY_Y(r, a) = list.Data2(a)
            Next
        Next
    End Sub

    ''' <summary>AP cost from the supply sources of side's regimes over the hexes of side (9999 = out of supply).</summary>
    Private Function SupplyMatrix(ByVal side As Integer, ByVal movetype As Integer, ByVal owner As AIMatrix, ByVal camefrom As AICoordinateMatrix) As AIMatrix
        Dim m As New AIMatrix(Me)
        m.SetAllValuesTo(9999)
        For r As Integer = 0 To game.Data.RegimeCounter
            If GetOwnerValue(r) = side Then
                For a As Integer = 0 To 3
                    If VAR_SUPPLY_ACTIVE(r, a) Then m.Value(VAR_SUPPLY_X(r, a), VAR_SUPPLY_Y(r, a)) = 0
                Next
            End If
        Next
        m.ExpandAsSimplifiedSupplyMatrix(movetype, owner, side, camefrom)
        Return m
    End Function

    ''' <summary>
    ''' frontlinesMatrix: 1 on own hexes next to enemy ground. frontMatrix: the front id of own
    ''' hexes: the connected front line cut into pieces of at most VAR_FRONTLINE_MAX_LENGTH hexes,
    ''' each reaching VAR_FRONTLINE_DEPTH hexes back.
    ''' </summary>
    Private Sub SetFrontMatrices(ByVal owner As AIMatrix)
        frontlinesMatrix = New AIMatrix(Me)
        frontMatrix = New AIMatrix(Me)
        For x As Integer = 0 To map.MapWidth
            For y As Integer = 0 To map.MapHeight
                If owner.Value(x, y) = REGIME_SELF Then
                    For d As Integer = 0 To 5
                        Dim c As Coordinate = TempHexNeighbour(x, y, d)
                        If c.onmap AndAlso owner.Value(c.x, c.y) = REGIME_ENEMY Then frontlinesMatrix.Value(x, y) = 1
                    Next
                End If
            Next
        Next
        Dim id, n As Integer
        Dim queue As New Queue(Of Coordinate)
        For x As Integer = 0 To map.MapWidth
            For y As Integer = 0 To map.MapHeight
                If frontlinesMatrix.Value(x, y) = 1 And frontMatrix.Value(x, y) = 0 Then
                    id += 1 : n = 0
                    frontMatrix.Value(x, y) = id
                    queue.Enqueue(New Coordinate(x, y))
                    Do While queue.Count > 0
                        Dim c As Coordinate = queue.Dequeue()
                        n += 1
                        If n > VAR_FRONTLINE_MAX_LENGTH Then id += 1 : n = 1
                        frontMatrix.Value(c.x, c.y) = id
                        For d As Integer = 0 To 5
                            Dim nb As Coordinate = TempHexNeighbour(c.x, c.y, d)
                            If nb.onmap AndAlso frontlinesMatrix.Value(nb.x, nb.y) = 1 AndAlso frontMatrix.Value(nb.x, nb.y) = 0 Then
                                frontMatrix.Value(nb.x, nb.y) = -1
                                queue.Enqueue(nb)
                            End If
                        Next
                    Loop
                End If
            Next
        Next
        frontMatrix.ExpandUniquesValuesForSameRegime(VAR_FRONTLINE_DEPTH - 1, -1, -1)
    End Sub

    ''' <summary>
    ''' One frontline AIFront per front id, the AI regime's units on the map in the front of their
    ''' hex or the nearest one (AIGroup = its id); units farther away (allowed as strategic reserve)
    ''' form a reserve front aimed at the weakest front. Air units (air transports apart) and
    ''' engineers form fronts of their own serving the nearest front. HQs go to the front that
    ''' scores best for them.
    ''' </summary>
    Public Sub MakeFronts()
        FrontList = New AIFrontList
        AirFronts = New AIFrontList : AirTransportFronts = New AIFrontList : EngineerFronts = New AIFrontList
        Dim fronts As Integer = frontMatrix.ReturnHighestValueInMatrix()
        For id As Integer = 1 To fronts
            FrontList.AddFront(New AIFront(Me, id) With {.FrontType = FRONTTYPE_FRONTLINE, .Stance = FRONTSTANCE_HOLD, .StartStance = FRONTSTANCE_HOLD})
        Next
        Dim reserve As New AIFront(Me, fronts + 1) With {.FrontType = FRONTTYPE_RESERVE}
        Dim hqs As New AIUnitList
        Dim reach As Integer = VAR_FRONTLINE_DEPTH * 2 * CustomCalls.CustomStrategicReserveMultiplier()
        For u As Integer = 0 To game.Data.UnitCounter
            Dim un As UnitClass = game.Data.UnitObj(u)
            If un.Regime = game.Data.Turn And un.PreDef = -1 And un.X > -1 And un.Map = 0 And Not un.IsVirtual Then
                Dim land As Boolean = game.HandyFunctionsObj.HasUnitlandSF(u) And un.TempCategory <> 3
                Dim air As Boolean = Not land And game.HandyFunctionsObj.HasUnitAirSF(u)
                Dim dist As Integer
                Dim fid As Integer = NearestFront(un.X, un.Y, dist)
                If land And un.IsHQ Then
                    hqs.add(un.AIid, u)
                ElseIf air Or (land And un.TempCategory = 4) Then
                    If fid > 0 Then KindFront(If(Not air, EngineerFronts, If(game.HandyFunctionsObj.GetUnitCarryCap(u, 2, False) > 0, AirTransportFronts, AirFronts)), fid, fronts).units.add(un.AIid, u)
                ElseIf land Then
                    Dim f As AIFront = If(fid > 0, FrontList.FindFront(fid), Nothing)
                    If IsNothing(f) OrElse (dist > reach And CustomCalls.CustomAllowedAsStrategicReserve(u) * CustomCalls.StrategicReserveModForUnit(u) > 0) Then f = reserve
                    If un.TempCategory = 2 Then f.artUnits.add(un.AIid, u) Else f.units.add(un.AIid, u)
                    un.AIGroup = f.FrontID
                End If
            End If
        Next
        If reserve.units.counter > -1 Or reserve.artUnits.counter > -1 Then FrontList.AddFront(reserve)
        SetFrontStatistics()
        reserve.TargetFrontID = -1
        For i As Integer = 0 To FrontList.Counter
            Dim f As AIFront = FrontList.Front(i)
            If f.FrontType = FRONTTYPE_FRONTLINE AndAlso (reserve.TargetFrontID = -1 OrElse f.UnitCountRatio < FrontList.FindFront(reserve.TargetFrontID).UnitCountRatio) Then reserve.TargetFrontID = f.FrontID
        Next
        CustomCalls.CustomRuleHQtoFrontAssign_CustomScripting_BeforeHqsToFrontAssigns(hqs, FrontList)
        For h As Integer = 0 To hqs.counter
            Dim best As AIFront = reserve
            Dim bestScore As Integer = Integer.MinValue
            For i As Integer = 0 To FrontList.Counter
                Dim f As AIFront = FrontList.Front(i)
                Dim own, total As Integer
                For u As Integer = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(u).HQ = hqs.unr(h) And game.Data.UnitObj(u).PreDef = -1 Then
                        total += 1
                        If f.units.FindUnrSlot(u) > -1 Or f.artUnits.FindUnrSlot(u) > -1 Then own += 1
                    End If
                Next
                Dim s1 As Single = CSng(own / Math.Max(1, total)) * CustomCalls.CustomRuleHQtoFrontAssign_ModifyScore1(frontlinesMatrix, f, hqs.unr(h), -1, f.enemyPower, CInt(f.Strength))
                Dim s2 As Single = CSng(Math.Min(2, 1 / Math.Max(0.1, f.UnitCountRatio)))
                Dim dist As Integer
                NearestFront(game.Data.UnitObj(hqs.unr(h)).X, game.Data.UnitObj(hqs.unr(h)).Y, dist, f.FrontID)
                Dim s3 As Single = CSng(1 / (1 + dist))
                Dim score As Integer = CustomCalls.CustomRuleHQToFrontAssign_SetScore(CInt(100 * s1 + 20 * s2 + 50 * s3), s1, s2, s3)
                If f.FrontType = FRONTTYPE_FRONTLINE And score > bestScore Then best = f : bestScore = score
            Next
            best.orgUnits.add(hqs.AIid(h), hqs.unr(h))
        Next
    End Sub

    ''' <summary>
    ''' The front of list serving front target, made when missing: its id follows the frontline and
    ''' reserve ids, its Coords are the served front's hexes (an engineer front's work area).
    ''' </summary>
    Private Function KindFront(ByVal list As AIFrontList, ByVal target As Integer, ByVal fronts As Integer) As AIFront
        For i As Integer = 0 To list.Counter
            If list.Front(i).TargetFrontID = target Then Return list.Front(i)
        Next
        Dim f As New AIFront(Me, fronts + 2 + AirFronts.Counter + AirTransportFronts.Counter + EngineerFronts.Counter + 3) With {.TargetFrontID = target}
        If list Is EngineerFronts Then f.FrontType = FRONTTYPE_ENGINEER
        For x As Integer = 0 To map.MapWidth
            For y As Integer = 0 To map.MapHeight
                If frontMatrix.Value(x, y) = target Then
                    f.coordCount += 1
                    ReDim Preserve f.Coords(f.coordCount)
                    f.Coords(f.coordCount) = New Coordinate(x, y)
                End If
            Next
        Next
        list.AddFront(f)
        Return f
    End Function

    ''' <summary>The id of the front (only frontid when above -1) with the hex nearest to x,y, and that distance (9999 when none).</summary>
    Private Function NearestFront(ByVal x As Integer, ByVal y As Integer, ByRef dist As Integer, Optional ByVal frontid As Integer = -1) As Integer
        If frontMatrix.Value(x, y) > 0 And (frontid = -1 Or frontMatrix.Value(x, y) = frontid) Then dist = 0 : Return frontMatrix.Value(x, y)
        Dim best As Integer = -1
        dist = 9999
        For tx As Integer = 0 To map.MapWidth
            For ty As Integer = 0 To map.MapHeight
                If frontMatrix.Value(tx, ty) > 0 And (frontid = -1 Or frontMatrix.Value(tx, ty) = frontid) Then
                    Dim d As Integer = game.HandyFunctionsObj.Distance(x, y, 0, tx, ty, 0)
                    If d < dist Then dist = d : best = frontMatrix.Value(tx, ty)
                End If
            Next
        Next
        Return best
    End Function

    ''' <summary>Per front: own power, the enemy power within two hexes of its front line, the ratio and the strength scale (2.5 at even odds, +1.5 per doubling).</summary>
    Private Sub SetFrontStatistics()
        For i As Integer = 0 To FrontList.Counter
            Dim f As AIFront = FrontList.Front(i)
            Dim own As Single
            For Each l As AIUnitList In {f.units, f.artUnits}
                For j As Integer = 0 To l.counter
                    own += game.Data.UnitObj(l.unr(j)).TempUnitPower * CustomCalls.CustomRuleInitFrontlines_UnitRatioWeightModifier(l.unr(j))
                Next
            Next
            f.Strength = own
            f.FrontHexes = 0
            f.enemyPower = 0
            Dim seen As New AIMatrix(Me)
            For x As Integer = 0 To map.MapWidth
                For y As Integer = 0 To map.MapHeight
                    If frontMatrix.Value(x, y) = f.FrontID Then
                        If frontlinesMatrix.Value(x, y) = 1 Then f.FrontHexes += 1
                        If map.HexObj(x, y).Location > -1 AndAlso game.Data.LocTypeObj(game.Data.LocObj(map.HexObj(x, y).Location).Type).isSupplySource Then f.hasSupplySource = True
                    End If
                    If frontlinesMatrix.Value(x, y) = 1 And frontMatrix.Value(x, y) = f.FrontID Then
                        For tx As Integer = Math.Max(0, x - 2) To Math.Min(map.MapWidth, x + 2)
                            For ty As Integer = Math.Max(0, y - 2) To Math.Min(map.MapHeight, y + 2)
                                If seen.Value(tx, ty) = 0 AndAlso game.HandyFunctionsObj.Distance(x, y, 0, tx, ty, 0) <= 2 AndAlso GetOwnerValue(map.HexObj(tx, ty).Regime) = REGIME_ENEMY Then
                                    seen.Value(tx, ty) = 1
                                    For j As Integer = 0 To map.HexObj(tx, ty).UnitCounter
                                        f.enemyPower += game.Data.UnitObj(map.HexObj(tx, ty).UnitList(j)).TempUnitPower
                                    Next
                                End If
                            Next
                        Next
                    End If
                Next
            Next
            f.FrontHexes = Math.Max(1, f.FrontHexes)
            f.UnitCountRatio = CSng(own / Math.Max(1, f.enemyPower))
            f.AverageStrength = CSng(Math.Max(0, Math.Min(6, 2.5 + 1.5 * Math.Log(Math.Max(0.01, f.UnitCountRatio), 2))))
            f.OrigAverageStrength = f.AverageStrength
        Next
    End Sub

    ''' <summary>
    ''' Front by front, tries the stances attack, hold and retreat (the latter unless RuleVar 918
    ''' forbids it) in the world simulation and keeps the one scoring best.
    ''' </summary>
    Public Sub PlanStances()
        Dim iterations As Integer = If(game.Data.RuleVar(931) > 0, CInt(game.Data.RuleVar(931)), 4)
        Dim stances As New List(Of Integer) From {FRONTSTANCE_ATTACK, FRONTSTANCE_HOLD}
        If game.Data.RuleVar(918) <> 1 Then stances.Add(FRONTSTANCE_RETREAT)
        For i As Integer = 0 To FrontList.Counter
            Dim f As AIFront = FrontList.Front(i)
            If f.FrontType = FRONTTYPE_FRONTLINE Then
                Dim best As Integer = f.Stance, bestScore As Integer = Integer.MinValue
                For Each s As Integer In stances
                    f.Stance = s : f.StartStance = s
                    Dim world As New AIWorld(Me, FrontList)
                    world.CellularAutomatonStartXIterations(iterations)
                    Dim score As Integer = world.GetScore("front" & f.FrontID & "_stance" & s, VAR_DEBUG_ON, FrontList, False)
                    If score > bestScore Then bestScore = score : best = s
                Next
                f.Stance = best : f.StartStance = best
            End If
        Next
    End Sub

    ''' <summary>
    ''' Plans and carries out the orders of one front: for a frontline front the attacks (stance
    ''' attack or hold) that score better than making no move, then defence (or fallback when
    ''' retreating) and artillery; then the air, air transport and engineer fronts serving it
    ''' and its HQs, each with its own theater; for the reserve front the move towards its target.
    ''' </summary>
    Public Sub RunFront(ByVal front As AIFront)
        Dim t As New AITheater(Me, front, FrontList)
        Dim used As New SimpleList
        If front.FrontType = FRONTTYPE_RESERVE Then
            If (front.units.counter = -1 And front.artUnits.counter = -1) Or Not CustomCalls.CustomStrategicReserveDelegateToFrontline(23) Then Exit Sub
            t.InitializeReserve()
            t.SetReserveMove()
            ExecuteMoveList(t.MoveList, used)
            Exit Sub
        End If
        If front.units.counter > -1 Or front.artUnits.counter > -1 Then RunLandFront(front, t, used)
        For Each list As AIFrontList In {AirFronts, AirTransportFronts, EngineerFronts}
            For i As Integer = 0 To list.Counter
                If list.Front(i).TargetFrontID = front.FrontID Then RunKindFront(list.Front(i), used)
            Next
        Next
        If front.orgUnits.counter > -1 Then
            t = New AITheater(Me, front, FrontList)
            t.InitializeOrg()
            t.SetOrgMove()
            AddLog("Front " & front.FrontID & " HQs: SetOrgMove, " & (t.MoveList.Counter + 1) & " orders")
            ExecuteMoveList(t.MoveList, used)
        End If
    End Sub

    ''' <summary>The attacks, defence (or fallback) and artillery moves of frontline front front on theater t.</summary>
    Private Sub RunLandFront(ByVal front As AIFront, ByVal t As AITheater, ByVal used As SimpleList)
        Dim pass As New PassHexList, tempPass As New PassHexList, tryPass As New PassHexList
        t.Initialize(1)
        Dim startScore As Integer = t.Score
        Dim tries As Integer
        If front.Stance >= FRONTSTANCE_HOLD And front.units.counter > -1 Then
            Do While tries < 3 * (front.units.counter + 1)
                tries += 1
                t.SetAttackMove(pass, tempPass, tryPass, 0)
                If t.triedX = -1 Then Exit Do
                tryPass.AddCoord(t.triedX, t.triedY, 1)
                If t.MoveList.Counter > -1 Then
                    ' The same theater scored without any move is the baseline an attack must beat.
                    Dim attack As AIMoveList = t.MoveList
                    t.MoveList = New AIMoveList
                    t.Score = startScore
                    t.SetScore(False, False, -2)
                    Dim baseline As Integer = t.Score
                    t.MoveList = attack
                    t.Score = startScore
                    Dim why As String = t.SetScore(VAR_DEBUG_ON, True, t.triedX, t.triedY)
                    AddLog("Front " & front.FrontID & " attack on " & t.GetRealX(t.triedX) & "," & (t.triedY + t.Top) & " scores " & t.Score & " against " & baseline & " without it " & why)
                    If t.Score > baseline Then
                        ExecuteMoveList(t.MoveList, used)
                        t.ImplementMoveList()
                    End If
                End If
            Loop
        End If
        tries = 0
        Do While tries < 3 * (front.units.counter + 1)
            tries += 1
            t.MoveList = New AIMoveList
            Dim before As Integer = pass.counter
            If front.Stance = FRONTSTANCE_RETREAT Then
                t.SetFallbackMove(pass, tempPass, tryPass, 3)
            Else
                t.SetDefendMove(pass, tempPass, tryPass, 0, False, used)
            End If
            If t.MoveList.Counter = -1 And pass.counter = before Then Exit Do
            For i As Integer = 0 To t.MoveList.Counter
                If t.MoveList.Move(i).MoveTo.onmap Then tempPass.AddCoord(t.GetMatrixX(t.MoveList.Move(i).MoveTo.x), t.MoveList.Move(i).MoveTo.y - t.Top, 2)
            Next
            ExecuteMoveList(t.MoveList, used)
            t.ImplementMoveList()
        Loop
        If front.artUnits.counter > -1 Then
            t.MoveList = New AIMoveList
            t.SetDefendArtMove(pass, tempPass, tryPass, 0)
            ExecuteMoveList(t.MoveList, used)
        End If
    End Sub

    ''' <summary>The moves of an air, air transport or engineer front, each by its own theater routines.</summary>
    Private Sub RunKindFront(ByVal kf As AIFront, ByVal used As SimpleList)
        Dim t As New AITheater(Me, kf, FrontList)
        Dim kind As String
        If kf.FrontType = FRONTTYPE_ENGINEER Then
            t.InitializeEngineer()
            t.SetEngineerMove()
            kind = "engineers: SetEngineerMove"
        ElseIf AirTransportFronts.GetFrontNr(kf.FrontID) > -1 Then
            t.InitializeAirTransport()
            t.SetAirTransportMove()
            kind = "air transport: SetAirTransportMove"
        Else
            t.InitializeAir()
            t.SetAirMove()
            kind = "air: SetAirMove"
        End If
        AddLog("Front " & kf.TargetFrontID & " " & kind & ", " & (t.MoveList.Counter + 1) & " orders")
        ExecuteMoveList(t.MoveList, used)
    End Sub

    ''' <summary>
    ''' Turns a plan into unit orders: every unit moves to its MoveTo (then finalTo) through
    ''' ProcessingClass.ExecuteMovement, and an engineer then bridges the side BridgeToo of the hex
    ''' it stands on where the rules let it build; then each attacked hex is fought by the units
    ''' ordered against it: artillery (order 11), air (14) and land units next to it (2). Units
    ''' that acted go into used (by AI id).
    ''' </summary>
    Public Sub ExecuteMoveList(ByVal ml As AIMoveList, ByVal used As SimpleList)
        Dim targets As New List(Of Coordinate)
        For i As Integer = 0 To ml.Counter
            Dim mv As AIMove = ml.Move(i)
            Dim u As Integer = game.HandyFunctionsObj.GetUnitByAIid(mv.UnitAIid)
            If u > -1 AndAlso game.Data.UnitObj(u).Regime = game.Data.Turn Then
                If mv.MoveTo.onmap Then MoveUnitTowards(u, mv.MoveTo.x, mv.MoveTo.y)
                If mv.finalTo.onmap Then MoveUnitTowards(u, mv.finalTo.x, mv.finalTo.y)
                If mv.BridgeToo > -1 AndAlso game.HandyFunctionsObj.CanUnitInfra(u) AndAlso game.HandyFunctionsObj.CanConstructBridge(u, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0, mv.BridgeToo) Then game.ProcessingObj.BuildInfra(u, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0, mv.BridgeToo)
                If mv.AttackOn.onmap AndAlso Not targets.Exists(Function(c) c.x = mv.AttackOn.x And c.y = mv.AttackOn.y) Then targets.Add(mv.AttackOn)
                If used.FindNr(mv.UnitAIid) = -1 Then used.Add(mv.UnitAIid, 1)
            End If
        Next
        For Each target As Coordinate In targets
            For Each orderType As Integer In {11, 14, 2}
                Dim list As New UnitList
                For i As Integer = 0 To ml.Counter
                    Dim mv As AIMove = ml.Move(i)
                    Dim u As Integer = game.HandyFunctionsObj.GetUnitByAIid(mv.UnitAIid)
                    If u > -1 AndAlso mv.AttackOn.onmap AndAlso mv.AttackOn.x = target.x AndAlso mv.AttackOn.y = target.y AndAlso Not list.CheckIfPresent(u) Then
                        Dim kind As Integer = If(mv.IsArt, 11, If(mv.IsAir, 14, 2))
                        If kind = orderType AndAlso game.HandyFunctionsObj.GetLowestAp(u) > 0 AndAlso (kind <> 2 OrElse game.HandyFunctionsObj.Distance(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0, target.x, target.y, 0) = 1) Then list.add(u)
                    End If
                Next
                If list.counter > -1 AndAlso map.HexObj(target.x, target.y).UnitCounter > -1 AndAlso IsEnemyRegime(map.HexObj(target.x, target.y).Regime) Then
                    AddLog("Attack on " & target.x & "," & target.y & " with " & (list.counter + 1) & " units, order " & orderType)
                    game.EditObj.TempUnitList = list
                    game.TempCombat = New CombatClass(game)
                    target.map = 0
                    If game.TempCombat.Init(target, 1, list, orderType, False, False).OK Then
                        game.TempCombat.DoBattle()
                        game.TempCombat.EndBattle()
                    End If
                    game.TempCombat = Nothing
                End If
            Next
        Next
    End Sub

    ''' <summary>Moves unit u to x,y, or, when it cannot get there this turn, to the reachable hex nearest to it; as in the theaters' predictions (f10), an HQ keeps out of hostile-held hexes.</summary>
    Private Sub MoveUnitTowards(ByVal u As Integer, ByVal x As Integer, ByVal y As Integer)
        Dim un As UnitClass = game.Data.UnitObj(u)
        If un.X = x And un.Y = y Then Exit Sub
        game.HandyFunctionsObj.MakeMovePrediction(u, un.X, un.Y, 0, True, , , , , , True)
        Dim tv As MapMatrix2 = game.EditObj.TempValue(0)
        Dim bx As Integer = -1, by As Integer, bd As Integer = 9999
        If tv.Value(x, y) < 9999 Then
            bx = x : by = y
        Else
            For tx As Integer = 0 To map.MapWidth
                For ty As Integer = 0 To map.MapHeight
                    If tv.Value(tx, ty) < 9999 AndAlso map.HexObj(tx, ty).Regime > -1 AndAlso game.HandyFunctionsObj.Distance(tx, ty, 0, x, y, 0) < bd Then
                        bd = game.HandyFunctionsObj.Distance(tx, ty, 0, x, y, 0) : bx = tx : by = ty
                    End If
                Next
            Next
            If bd >= game.HandyFunctionsObj.Distance(un.X, un.Y, 0, x, y, 0) Then Exit Sub
        End If
        If bx > -1 Then
            AddLog("Move " & un.Name & " from " & un.X & "," & un.Y & " to " & bx & "," & by)
            game.ProcessingObj.ExecuteMovement(u, un.X, un.Y, 0, bx, by, 0, False, False)
        End If
    End Sub
End Class
