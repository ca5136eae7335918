Partial Public Class ProcessingClass

    ''' <summary>A copy of a per-round statistic with rows 0..rows and a column for every round so far.</summary>
    Private Function Grown(ByVal a(,) As Integer, ByVal rows As Integer) As Integer(,)
        Dim b(rows, game.Data.Round + 1) As Integer
        For i As Integer = 0 To Math.Min(rows, a.GetUpperBound(0))
            For t As Integer = 0 To Math.Min(game.Data.Round + 1, a.GetUpperBound(1))
                b(i, t) = a(i, t)
            Next
        Next
        Return b
    End Function

    ''' <summary>
    ''' Ends the turn of the regime whose turn it is and hands over to the next regime that is not
    ''' asleep; passing the last regime starts a new Round. The new regime's turn then starts with
    ''' the turn phases: movement penalties, conquest and recon, production, supply, AP, morale,
    ''' entrenchment, training, reinforcement, hand cards, auto events and auto-move. DidMove and the combat
    ''' counters are cleared only after GainApReserveRules and ApToSf have read them. The messages
    ''' the ending regime was shown are done with; what arrives for it later shows at its next login.
    ''' </summary>
    Public Sub EndTurn()
        Dim r As Integer
        Dim startTurn As Integer = game.Data.Turn
        game.Data.InTurn = False
        game.Data.RegimeObj(startTurn).MessCounter = -1
        HistoryStart(startTurn)
        CheckForWinner()
        Do
            game.Data.Turn += 1
            If game.Data.Turn > game.Data.RegimeCounter Then
                game.Data.Turn = 0
                game.Data.Round += 1
                ' The statistics are kept per round, so each regime gets a column for it (and a row for
                ' each troop and item type added before the game started).
                For r = 0 To game.Data.RegimeCounter
                    With game.Data.RegimeObj(r)
                        .SKills = Grown(.SKills, game.Data.SFTypeCounter)
                        .SLoss = Grown(.SLoss, game.Data.SFTypeCounter)
                        .SPresent = Grown(.SPresent, game.Data.SFTypeCounter)
                        .SProd = Grown(.SProd, game.Data.ItemTypeCounter)
                        .ExtraStat = Grown(.ExtraStat, .ExtraStat.GetUpperBound(0))
                    End With
                    ' The very first turn of the game: each regime's remembered view of the map.
                    If game.Data.Round = 1 Then SetInitialPeek(r)
                Next
                If game.Data.Round = 1 Then MakeInitialModels()
            End If
        Loop While game.Data.RegimeObj(game.Data.Turn).Sleep And game.Data.Turn <> startTurn

        r = game.Data.Turn
        InitialAPPenalty(r, True)
        If game.Data.RuleVar(79) = 1 Then AutoConquerNeutral(r)
        IntialZOCConquestCheck(r)
        SetInitialReconAndZOC(r)
        DoAutoRecoverLocations(r)
        LocationProduction()
        If game.Data.RuleVar(462) > 0 Then
            DoSupplyBaseSystem(True, False, False, False, False)
            DoSupplyBaseSystem(False, False, False, False, True)
            DoSupplyBaseSystem(False, True, False, False, False)
            DoSupplyBaseSystem(False, False, True, False, False)
            DoSupplyBaseSystem(False, False, False, True, False)
        End If
        If game.Data.RuleVar(403) > 0 Then
            LIS_LocationSupply()
            LIS_UnitSupply(False)
        Else
            DoSupplySystem()
        End If
        ApToSf()
        GainApReserveRules(r)
        ClearTempUnitVariables()
        DoMorale(r)
        DoEntrench(r)
        DoTraining(r)
        If game.Data.RuleVar(337) > 0 Then
            If game.Data.RuleVar(403) > 0 Then LIS_UnitAutoReinforce() Else DoAutoReinforce()
        End If
        SetCapForUnitS()
        DoDeckCards()
        DoAutoEvents()
        AutoMoveExecute(-1, False, True)
        SetExtraStat(r)
        SpottedAndIdentifiedUpdate(r)
        CheckForWinner()
    End Sub

    ''' <summary>
    ''' Rebuilds regnr's recon and ZOC from scratch: cleared on every hex (with MaxRecon, the recon
    ''' seen this turn, when regnr is to move), owned hexes get the free recon of RuleVar(8) and are
    ''' unshrouded, then every placed unit of regnr spreads its recon and ZOC around it.
    ''' </summary>
    Public Sub SetInitialReconAndZOC(ByVal regnr As Integer)
        Dim m, x, y, u As Integer
        For m = 0 To game.Data.MapCounter
            For x = 0 To game.Data.MapObj(m).MapWidth
                For y = 0 To game.Data.MapObj(m).MapHeight
                    game.Data.MapObj(m).HexObj(x, y).ReconPts(regnr) = 0
                    game.Data.MapObj(m).HexObj(x, y).ZocPts(regnr) = 0
                    If regnr = game.Data.Turn Then game.Data.MapObj(m).HexObj(x, y).MaxRecon = 0
                    If game.Data.MapObj(m).HexObj(x, y).Regime = regnr Then game.Data.MapObj(m).HexObj(x, y).ReconPts(regnr) = CInt(game.Data.RuleVar(8))
                    With game.Data.MapObj(m).HexObj(x, y)
                        If .Regime = regnr Then .FogObj(regnr) = 1 : .SeenBy(regnr) = 1 : .Shroude(regnr) = 1
                    End With
                Next
            Next
        Next
        For u = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Regime = regnr And game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).PreDef = -1 Then
                game.HandyFunctionsObj.SetOnlyReconAround(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, game.Data.UnitObj(u).Map, regnr, u)
                game.HandyFunctionsObj.SetOnlyZOCAround(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, game.Data.UnitObj(u).Map, regnr, u)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Starts regnr's history anew as its turn ends: no steps, and the map as it sees it now
    ''' (owner; for seen hexes the units it can see, as HistoryAddHex records them), which the
    ''' replay (HistoryWindowClass.StartSit) starts from.
    ''' </summary>
    Public Sub HistoryStart(ByVal regnr As Integer)
        Dim reg As RegimeClass = game.Data.RegimeObj(regnr)
        reg.HistoryStepCounter = -1
        For m As Integer = 0 To game.Data.MapCounter
            For x As Integer = 0 To game.Data.MapObj(m).MapWidth
                For y As Integer = 0 To game.Data.MapObj(m).MapHeight
                    Dim h As HexClass = game.Data.MapObj(m).HexObj(x, y)
                    reg.HistoryOwner(m).Value(x, y) = h.Regime
                    reg.HistoryForce(m).Value(x, y) = 0 : reg.HistoryDepth(m).Value(x, y) = 0
                    reg.HistorySFType(m).Value(x, y) = -1 : reg.HistoryHis(m).Value(x, y) = -1
                    If game.Data.FOWOn And Not game.HandyFunctionsObj.IsAlliedOrSelf(h.Regime, regnr, False) And h.ReconPts(regnr) < game.Data.RuleVar(8) Then Continue For
                    For i As Integer = 0 To h.UnitCounter
                        If game.HandyFunctionsObj.CanWeSeeUnit(h.UnitList(i), regnr) > 0 Then
                            reg.HistoryForce(m).Value(x, y) += 1 : reg.HistoryDepth(m).Value(x, y) += 1
                            reg.HistorySFType(m).Value(x, y) = game.HandyFunctionsObj.GetLowestSpeed(h.UnitList(i))
                            reg.HistoryHis(m).Value(x, y) = game.Data.UnitObj(h.UnitList(i)).Historical
                        End If
                    Next
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the AddPLog buffer to logs/name.txt when event debugging (RuleVar 948) is on, and
    ''' empties the buffer.
    ''' </summary>
    Public Sub WritePLog(ByVal name As String)
        If game.Data.RuleVar(948) >= 1 And plogcounter > -1 Then game.HandyFunctionsObj.WriteLogLines(name, plog, plogcounter)
        plogcounter = -1
    End Sub
End Class
