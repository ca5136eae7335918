''' <summary>
''' The turn as ProcessingClass.EndTurn runs it: messages, auto-move, the first turn, recon and fog,
''' movement penalties, move prediction, auto-reinforcement (also LIS), production and its forecast,
''' supply bases and sub-HQ supply, on the small two-regime test scenario.
''' </summary>
Public Class TurnTests
    <Fact>
    Public Sub EndTurnClearsTheMessagesOfTheRegimeWhoseTurnEnds()
        Dim g As GameClass = NewGame()
        g.HandyFunctionsObj.AddMessageForAll("Round report", -1, -1, "")
        g.ProcessingObj.EndTurn()
        Assert.Equal(-1, g.Data.RegimeObj(0).MessCounter)
        Assert.Equal(0, g.Data.RegimeObj(1).MessCounter)
        ' What arrives during the other regime's turn waits for the next login.
        g.HandyFunctionsObj.AddMessageForOne("Attacked", 0, -1, -1, "")
        g.ProcessingObj.EndTurn()
        Assert.Equal(-1, g.Data.RegimeObj(1).MessCounter)
        Assert.Equal(0, g.Data.RegimeObj(0).MessCounter)
    End Sub

    <Fact>
    Public Sub AUnitSetToAutoMoveMovesAtItsTurnStart()
        Dim g As GameClass = NewGame()
        Dim u As Integer = AddTroops(g, 0, 3, 0, 10)
        g.Data.AddHistoricalUnit()
        g.Data.UnitObj(u).Historical = g.Data.HistoricalUnitCounter
        g.Data.UnitObj(u).autoMoveX = 3
        g.Data.UnitObj(u).autoMoveY = 3
        g.ProcessingObj.EndTurn()
        Assert.Equal(0, g.Data.UnitObj(u).X) ' not in the other regime's turn
        g.ProcessingObj.EndTurn()
        Assert.Equal(3, g.Data.UnitObj(u).X)
        Assert.Equal(3, g.Data.UnitObj(u).Y)
    End Sub

    <Fact>
    Public Sub TheFirstTurnSetsEachRegimesViewOfTheMapAndTheInitialModels()
        Dim g As GameClass = NewGame()
        g.Data.SFTypeObj(0).ModelInitialForAll = True
        g.Data.Round = 0
        g.Data.Turn = 1
        g.ProcessingObj.EndTurn()
        Assert.Equal(1, g.Data.MapObj(0).HexObj(5, 5).get_LastReg(0))
        Assert.Equal(2, g.Data.SFTypeCounter) ' a model of type 0 for each regime
        Assert.Equal(1, g.Data.SFTypeObj(2).ModelRegime)
        g.ProcessingObj.EndTurn()
        g.ProcessingObj.EndTurn()
        Assert.Equal(2, g.Data.SFTypeCounter) ' only on the first turn
    End Sub

    <Fact>
    Public Sub WhatOneSideSawThisTurnIsNotSeenByTheNext()
        Dim g As GameClass = NewGame()
        g.Data.FOWOn = True
        Dim u As Integer = AddTroops(g, 1, 1, 0, 10)
        g.Data.MapObj(0).HexObj(1, 1).MaxRecon = 999 ' regime 0 ran into something there
        g.ProcessingObj.EndTurn()
        Assert.Equal(0, g.HandyFunctionsObj.CanWeSeeUnit(u, 1))
    End Sub

    <Fact>
    Public Sub TheShroudLiftsWhereTheRegimeToMoveSees()
        Dim g As GameClass = NewGame()
        g.Data.ShrowdOn = True
        g.Data.SFTypeObj(0).ReconPts = 1
        AddTroops(g, 5, 3, 1, 10)
        g.ProcessingObj.EndTurn()
        Dim m As MapClass = g.Data.MapObj(0)
        Assert.Equal(1, m.HexObj(7, 7).FogObj(1)) ' its own hex
        Assert.Equal(1, m.HexObj(3, 3).FogObj(1)) ' seen by its unit
        Assert.Equal(0, m.HexObj(0, 3).FogObj(1)) ' out of sight
        Assert.Equal(0, m.HexObj(7, 7).FogObj(0))
    End Sub

    <Fact>
    Public Sub MovesPayTheAPPenaltySetAtTheTurnStart()
        Dim g As GameClass = NewGame()
        g.Data.RuleVar(4) = 20
        g.Data.MapObj(0).HexObj(2, 3).Regime = -1 ' neutral land also costs the penalty
        Dim u As Integer = AddTroops(g, 3, 3, 0, 10)
        g.ProcessingObj.EndTurn()
        g.ProcessingObj.EndTurn()
        g.HandyFunctionsObj.MakeMovePrediction(u, 3, 3, 0, False)
        Assert.Equal(10, g.EditObj.TempValue(0).Value(3, 4)) ' own hex
        Assert.Equal(30, g.EditObj.TempValue(0).Value(2, 3))
        Assert.Equal(30, g.EditObj.TempValue(0).Value(4, 3))
    End Sub

    <Fact>
    Public Sub MovePredictionShowsTheFuelTheMoveBurns()
        Dim g As GameClass = NewGame()
        g.Data.SFTypeObj(0).FuelForMove = 2
        g.Data.SFTypeObj(0).FuelRegimeVar = 0
        g.Data.RegimeObj(0).RegimeSlot(0) = 1000
        Dim u As Integer = AddTroops(g, 1, 3, 0, 10)
        g.HandyFunctionsObj.MakeMovePrediction(u, 1, 3, 0, True)
        Dim fuel As Integer = g.EditObj.TempValueSpecial2(0).Value(3, 3)
        Assert.Equal(40, fuel) ' 2 per 10 AP of two steps, for 10 troops
        g.ProcessingObj.ExecuteMovement(u, 1, 3, 0, 3, 3, 0)
        Assert.Equal(1000 - fuel, g.Data.RegimeObj(0).RegimeSlot(0))
    End Sub

    <Fact>
    Public Sub WithF10AnHQKeepsOutOfHostileHexes()
        Dim g As GameClass = NewGame()
        Dim hq As Integer = AddTroops(g, 3, 3, 0, 10)
        g.Data.UnitObj(hq).IsHQ = True
        g.HandyFunctionsObj.MakeMovePrediction(hq, 3, 3, 0, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, False)
        Assert.Equal(9999, g.EditObj.TempValue(0).Value(4, 3))
        Assert.Equal(10, g.EditObj.TempValue(0).Value(2, 3))
        g.HandyFunctionsObj.MakeMovePrediction(hq, 3, 3, 0, True) ' the old-look map's move
        Assert.Equal(10, g.EditObj.TempValue(0).Value(4, 3))
    End Sub

    <Fact>
    Public Sub LandingOnAHexHandedBackRecordsItInTheFormerOwnersLastReg()
        Dim g As GameClass = NewGame()
        g.Data.RuleVar(840) = 1
        g.Data.MapObj(0).HexObj(4, 3).OrigOwner = 0
        Dim ship As Integer = AddTroops(g, 3, 3, 0, 1)
        Dim u As Integer = AddTroops(g, 3, 3, 0, 10)
        g.Data.MapObj(0).HexObj(3, 3).RemoveUnitFromList(u)
        g.Data.UnitObj(u).X = -1
        g.Data.UnitObj(u).OnBoard = ship
        g.Data.UnitObj(ship).AddPassenger(u)
        g.ProcessingObj.unLoadUnit(u, ship, 4, 3, 0)
        Dim h As HexClass = g.Data.MapObj(0).HexObj(4, 3)
        Assert.Equal(0, h.Regime)
        Assert.Equal(1, h.get_LastReg(1))
        Assert.Equal(-1, h.get_LastReg(0))
    End Sub

    ''' <summary>
    ''' Auto-reinforcement at the turn's start weighs an HQ's template staff by its staff need,
    ''' which is 0 for an HQ with no units under it.
    ''' </summary>
    <Fact>
    Public Sub AutoReinforceTakesAnHQWithATemplateAndNoUnitsUnderIt()
        Dim g As GameClass = NewGame()
        g.Data.RuleVar(337) = 1
        g.Data.RuleVar(403) = 0
        Dim model As Integer = AddTroops(g, -1, -1, 0, 10)
        g.Data.UnitObj(model).PreDef = 5
        g.Data.UnitObj(model).IsHQ = True
        g.Data.SFTypeObj(0).StaffPts = 1
        g.Data.AddHistoricalUnit()
        With g.Data.HistoricalUnitObj(0)
            .Name = "Corps"
            .ModelMaster = -1
            .TempRegime = 0
            .SubParts(0) = 5
        End With
        Dim hq As Integer = AddTroops(g, 1, 1, 0, 10)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.UnitObj(hq).Historical = 0
        g.ProcessingObj.EndTurn()
        g.ProcessingObj.EndTurn()
        Assert.Equal(0, g.Data.Turn)
    End Sub

    ''' <summary>A location of a new type producing 100 points at 1, 1 (regime 0's), its slot 0 set to a new item type; returns the item type.</summary>
    Private Function ProducingLocation(ByVal g As GameClass, ByVal noHQ As Boolean) As Integer
        g.Data.AddLocType()
        g.Data.LocTypeObj(g.Data.LocTypeCounter).MaxProd = 100
        g.Data.LocTypeObj(g.Data.LocTypeCounter).NoHQ = noHQ
        g.Data.AddLoc(1, 1, 0)
        g.Data.LocObj(g.Data.LocCounter).Type = g.Data.LocTypeCounter
        g.Data.LocObj(g.Data.LocCounter).People = 0
        g.Data.MapObj(0).HexObj(1, 1).Location = g.Data.LocCounter
        g.Data.AddItemType()
        g.Data.LocObj(g.Data.LocCounter).Production(0) = g.Data.ItemTypeCounter
        g.Data.LocObj(g.Data.LocCounter).ProdPercent(0) = 100
        Return g.Data.ItemTypeCounter
    End Function

    <Fact>
    Public Sub InTerritoryModeALocationWithoutHQProducesItsSupply()
        Dim g As GameClass = NewGame()
        g.Data.RuleVar(332) = 1
        Dim item As Integer = ProducingLocation(g, False)
        g.Data.ItemTypeObj(item).IsSupply = True
        g.ProcessingObj.LocationProduction()
        Assert.Equal(100, g.Data.RegimeObj(0).SProd(item, 1))
    End Sub

    <Fact>
    Public Sub TheForecastShowsTheResearchAndSlotPointsTheTurnProduces()
        Dim g As GameClass = NewGame()
        Dim item As Integer = ProducingLocation(g, True)
        g.Data.ItemTypeObj(item).IsResPt = True
        g.Data.ItemTypeObj(item).IsRegimeSlot = 3
        g.Data.ItemTypeObj(item).Multiplier = 2
        g.ProcessingObj.LocationProductionPrognosis()
        g.ProcessingObj.LocationProduction()
        Assert.Equal(200, g.Data.RegimeObj(0).ResPts)
        Assert.Equal(200, g.Data.RegimeObj(0).RegimeSlot(3))
        Assert.Equal(200, g.Data.RegimeObj(0).TempPPIncrease)
        Assert.Equal(200, g.Data.RegimeObj(0).TempRegimeSlotIncrease(3))
    End Sub

    ''' <summary>
    ''' LIS auto-reinforcement: a subordinate on its supply HQ's hex, 5 short of its template of 10,
    ''' is sent troops at no point cost, even with the HQ's budget at 0 (no LIS instructions).
    ''' </summary>
    <Fact>
    Public Sub LISAutoReinforceSendsTroopsOnTheHQsHexWithoutPoints()
        Dim g As GameClass = NewGame()
        g.Data.RuleVar(337) = 1
        g.Data.PeopleObj(0).tv1 = 1
        g.Data.SFTypeObj(0).ReinforcementType = 0
        g.Data.SFTypeObj(0).Weight = 5
        g.Data.AddStringList() ' qualities: all universal
        With g.Data.StringListObj(0)
            For c As Integer = 0 To 2
                .AddCol(c, "Col " & c)
            Next
            .AddRowWithData(CStr(g.Data.SFTypeObj(0).Id), CStr(g.Data.RegimeObj(0).id), "0")
        End With
        g.Data.RuleVar(412) = g.Data.StringListObj(0).ID
        Dim model As Integer = AddTroops(g, -1, -1, 0, 10)
        g.Data.UnitObj(model).PreDef = 5
        g.Data.AddHistoricalUnit()
        g.Data.HistoricalUnitObj(0).Type = 8
        g.Data.AddHistoricalUnit()
        g.Data.HistoricalUnitObj(1).SubParts(0) = 5
        g.Data.HistoricalUnitObj(1).People = 0
        Dim hq As Integer = AddTroops(g, 2, 2, 0, 10)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.UnitObj(hq).Historical = 0
        g.Data.MapObj(0).HexObj(2, 2).LISpoints(6) = 100
        Dim u As Integer = AddTroops(g, 2, 2, 0, 5)
        g.Data.UnitObj(u).HQ = hq
        g.Data.UnitObj(u).Historical = 1
        g.Data.UnitObj(u).items = New ItemList
        g.ProcessingObj.LIS_UnitAutoReinforce()
        Assert.Equal(5, g.Data.SFObj(g.Data.UnitObj(hq).SFList(0)).Qty) ' the 5 missing were sent
    End Sub

    ''' <summary>
    ''' An LIS route whose step from 1,1 to 1,5 is an air bridge (the hexes are not adjacent), with
    ''' 30 anti-supply of the enemy on 1,3, reports that 30% loss when no unit flies it, as item
    ''' transfers between an SHQ and its locations or units use it.
    ''' </summary>
    <Fact>
    Public Sub LISRouteOverAnAirBridgeReportsItsLossForItemTransfers()
        Dim g As GameClass = NewGame()
        g.EditObj.TempCameFrom(0) = New MapMatrix2Coordinate(g.Data.MapObj(0).MapWidth, g.Data.MapObj(0).MapHeight)
        g.EditObj.TempCameFrom(0).Value(1, 1) = New Coordinate With {.x = 1, .y = 5, .onmap = True}
        g.Data.MapObj(0).HexObj(1, 3).DammagePerRegime(1) = 30
        g.Data.MapObj(0).HexObj(1, 1).LISpoints(6) = 100
        g.Data.MapObj(0).HexObj(1, 5).LISpoints(6) = 100
        Assert.Equal(30, g.ProcessingObj.LIS_RemovePointsFromTrajectory(1, 1, 10).Data)
    End Sub

    ''' <summary>
    ''' A supply base that holds fuel only (no supply capacity) is held at its fuel share of full
    ''' strength at its regime's turn start: 50 of 200 fuel caps 100 points at 25.
    ''' </summary>
    <Fact>
    Public Sub AFuelOnlySupplyBaseIsHeldAtItsFuelShareAtTheTurnStart()
        Dim g As GameClass = NewGame()
        g.Data.RuleVar(462) = 1
        g.Data.AddLocType()
        g.Data.LocTypeObj(0).isSupplyBase = True
        g.Data.LocTypeObj(0).StructuralPts = 100
        g.Data.LocTypeObj(0).maxFuel = 200
        g.Data.AddLoc(1, 1, 0)
        g.Data.LocObj(0).Type = 0
        g.Data.LocObj(0).StructuralPts = 100
        g.Data.LocObj(0).fuel = 50
        g.Data.MapObj(0).HexObj(1, 1).Location2 = 0
        g.ProcessingObj.EndTurn()
        g.ProcessingObj.EndTurn()
        Assert.Equal(25, g.Data.LocObj(0).StructuralPts)
    End Sub

    ''' <summary>With fog of war off, every enemy unit is spotted and identified, also where no recon reaches.</summary>
    <Fact>
    Public Sub WithoutFogOfWarEnemyUnitsStaySpottedAndIdentified()
        Dim g As GameClass = NewGame()
        g.Data.FOWOn = False
        g.Data.RuleVar(419) = 1
        g.Data.Product = 6
        Dim u As Integer = AddTroops(g, 6, 6, 1, 10)
        For turnStart As Integer = 1 To 2
            g.ProcessingObj.SpottedAndIdentifiedUpdate(0)
            Assert.True(g.Data.UnitObj(u).Spotted)
            Assert.True(g.Data.UnitObj(u).Identified)
        Next
    End Sub

    ''' <summary>
    ''' Supply with fuzzy ownership (RuleVar 455) and traces counted from the top HQ (RuleVar 324):
    ''' a sub-HQ reached over a distance supplies the units under it.
    ''' </summary>
    <Fact>
    Public Sub ASubHQReachedOverADistanceSuppliesItsUnitsUnderFuzzyOwnership()
        Dim g As GameClass = NewGame()
        g.Data.RuleVar(455) = 1
        g.Data.RuleVar(324) = 1
        g.Data.RuleVar(887) = 0 ' each HQ supplies only the units directly under it
        g.Data.SFTypeObj(0).SupplyCarry = 1
        Dim top As Integer = AddTroops(g, 0, 3, 0, 10)
        g.Data.UnitObj(top).IsHQ = True
        g.Data.UnitObj(top).Supply = 1000
        Dim subHQ As Integer = AddTroops(g, 2, 3, 0, 10)
        g.Data.UnitObj(subHQ).IsHQ = True
        g.Data.UnitObj(subHQ).HQ = top
        Dim u As Integer = AddTroops(g, 3, 3, 0, 10)
        g.Data.UnitObj(u).HQ = subHQ
        g.ProcessingObj.EndTurn()
        g.ProcessingObj.EndTurn()
        Assert.True(g.Data.UnitObj(u).Supply > 0)
    End Sub
End Class
