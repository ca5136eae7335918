Imports System.Reflection

''' <summary>
''' Transport, the classic order bar, air supply and the fuel forecast, driven through
''' the windows' own click and mouse handlers, and the fuel rules of transfers, on a small scenario
''' (TestGame.NewGame).
''' </summary>
Public Class TransportTests
    ''' <summary>Air troops of type 0 carrying 100 weight each; unit a (1 strong) carries, unit b (qty strong, weight 10 each) is the cargo, both at 2,2.</summary>
    Private Shared Function WithCarrier(ByRef a As Integer, ByRef b As Integer, ByVal qty As Integer) As GameClass
        Dim g As GameClass = NewGame()
        g.Data.SFTypeObj(0).Theater = 2
        g.Data.SFTypeObj(0).CarryCap = 100
        g.Data.SFTypeObj(0).Weight = 10
        a = AddTroops(g, 2, 2, 0, 1)
        b = AddTroops(g, 2, 2, 0, qty)
        Return g
    End Function

    ''' <summary>Clicks the form at x, y within sub-part number nr of window win on the screen shown.</summary>
    Private Shared Sub ClickPart(ByVal f As Form1, ByVal win As WindowClass, ByVal nr As Integer, ByVal x As Integer, ByVal y As Integer)
        Dim w As Integer = Array.IndexOf(f.Screeny.WindowList, win)
        ScreenTests.Click(f, f.Screeny.WindowX(w) + win.SubPartX(nr) + x, f.Screeny.WindowY(w) + win.SubPartY(nr) + y)
    End Sub

    <Fact>
    Public Sub FullCarrierUnloadsThroughTheTransportPopupOnTheHexPickedNextToIt()
        Dim a, b As Integer
        Dim t As GameClass = WithCarrier(a, b, 10) ' full: 100 of the 100
        t.Data.RuleVar(474) = 1 ' transport on
        t.ProcessingObj.LoadUnit(b, a)
        Dim f As Form1 = ScreenTests.Started()
        Dim g As GameClass = DrawMod.TGame
        g.Data = t.Data
        g.Data.RuleVar(839) = 1
        f.Screeny = New PlayScreenClass2(g, f)
        g.CornerX = 0 : g.CornerY = 0
        ScreenTests.Click(f, 2 * 53 + 26, 2 * 48 + 24) ' the carrier's hex
        ScreenTests.Click(f, g.ScreenWidth - 320 - 4 * 84 + 40, 15) ' the side bar's unit view
        Dim side As WindowClass = f.Screeny.GetWindow(GetType(RightSideBar))
        Dim trnp As Integer = CInt(GetType(RightSideBar).GetField("TransportButtonId", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(side))
        ClickPart(f, side, side.SubpartNr(trnp), 10, 10) ' Trnp
        Dim w As WindowClass = Assert.IsType(Of PopupOrderWindowClass)(f.Screeny.WindowList(0))
        Dim map As Integer = w.SubpartNr(CInt(GetType(PopupOrderWindowClass).GetField("MapId", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(w)))
        ClickPart(f, w, map, 3 * 53 + 26, 2 * 48 + 48) ' hex 3,2 on the popup's map
        ClickPart(f, w, 0, 10, 10) ' the first choice: Unload Unit 1 on 3,2
        Assert.Equal(-1, g.Data.UnitObj(b).OnBoard)
        Assert.Equal(3, g.Data.UnitObj(b).X)
    End Sub

    <Fact>
    Public Sub SideBarLeavesTheSupplyRequestOfAnEnemyHQShownWithFogOff()
        Dim f As Form1 = ScreenTests.Started()
        Dim g As GameClass = DrawMod.TGame
        g.Data = NewGame().Data
        g.Data.RuleVar(839) = 1
        g.Data.FOWOn = False
        Dim hq As Integer = AddTroops(g, 4, 2, 1, 1)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.UnitObj(hq).SOSupReqPercent = 100
        g.EditObj.Dc4_RightWindow_Expand4 = False : g.EditObj.Dc4_RightWindow_Expand5 = False
        g.EditObj.Dc4_RightWindow_Expand6 = False : g.EditObj.Dc4_RightWindow_Expand7 = True
        f.Screeny = New PlayScreenClass2(g, f)
        g.CornerX = 0 : g.CornerY = 0
        ScreenTests.Click(f, 4 * 53 + 26, 2 * 48 + 24) ' the enemy HQ's hex
        ScreenTests.Click(f, g.ScreenWidth - 320 - 4 * 84 + 40, 15) ' the side bar's unit view
        Assert.Equal(hq, g.EditObj.UnitSelected)
        Dim side As WindowClass = f.Screeny.GetWindow(GetType(RightSideBar))
        Dim sup() As Integer = CType(GetType(RightSideBar).GetField("SOsup", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(side), Integer())
        ClickPart(f, side, side.SubpartNr(sup(3)), 10, 10) ' SUP 50%
        Assert.Equal(100, g.Data.UnitObj(hq).SOSupReqPercent)
    End Sub

    <Fact>
    Public Sub TransportPopupOffersNoLoadOntoACarrierWhoseRoomIsTaken()
        Dim a, b As Integer
        Dim g As GameClass = WithCarrier(a, b, 8) ' 80 of the 100 taken once loaded
        Dim c As Integer = AddTroops(g, 2, 2, 0, 5) ' 50 more
        g.ProcessingObj.LoadUnit(b, a)
        g.EditObj.UnitSelected = a
        Dim w As New PopupOrderWindowClass(g, 26)
        w.HandleMouseClick(w.SubPartX(0) + 10, w.SubPartY(0) + 10, 1) ' the first choice, were there one
        Assert.Equal(-1, g.Data.UnitObj(c).OnBoard)
        Assert.Equal(2, g.Data.UnitObj(c).X)
    End Sub

    <Fact>
    Public Sub ClassicLoadOntoACarrierWithoutRoomIsRefused()
        Dim a, b As Integer
        Dim g As GameClass = WithCarrier(a, b, 10)
        Dim c As Integer = AddTroops(g, 2, 2, 0, 5)
        g.ProcessingObj.LoadUnit(b, a)
        Dim w As New OrderWindowClass(g)
        Dim right As Integer = w.OwnBitmap.Width
        g.EditObj.UnitSelected = c
        w.HandleMouseClick(right - 210, 20, 1) ' Unit
        w.HandleMouseClick(right - 790, 20, 1) ' Load
        g.EditObj.UnitSelected = a
        w.HandleMouseClick(right - 210, 20, 1) ' OK
        Assert.Equal(-1, g.Data.UnitObj(c).OnBoard)
        Assert.Equal(2, g.Data.UnitObj(c).X)
        Assert.Equal(4, g.EditObj.OrderType) ' the order waits for another carrier
    End Sub

    <Fact>
    Public Sub ClassicOrderBarAnswerStaysAfterTheScreenRedrawsTheBar()
        Dim f As Form1 = ScreenTests.Started()
        Dim g As GameClass = DrawMod.TGame
        g.Data = NewGame().Data
        g.Data.RuleVar(839) = 0
        Dim u As Integer = AddTroops(g, 2, 2, 0, 5)
        f.Screeny = New PlayScreenClass(g, f)
        Dim bar As OrderWindowClass = CType(f.Screeny.GetWindow(GetType(OrderWindowClass)), OrderWindowClass)
        Dim y As Integer = g.ScreenHeight - 250 + 20
        g.EditObj.UnitSelected = u
        ScreenTests.Click(f, g.ScreenWidth - 210, y) ' Unit
        ScreenTests.Click(f, g.ScreenWidth - 890, y) ' HQ
        ScreenTests.Click(f, g.ScreenWidth - 210, y) ' OK, with the unit itself selected
        Assert.Equal("Click one of your HQs.", GetType(PlayPanelClass).GetField("Msg", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(bar))
    End Sub

    <Fact>
    Public Sub AirSupplySpendsTheRailCapacityGivenAtTurnStartAndRefusesAFlightCostingMore()
        Dim g As GameClass = NewGame()
        g.Data.SFTypeObj(0).RailCap = 100
        Dim a As Integer = AddTroops(g, 4, 0, 1, 1)
        g.Data.UnitObj(a).IsHQ = True
        Dim b As Integer = AddTroops(g, 7, 0, 1, 1)
        g.ProcessingObj.EndTurn() ' regime 1's turn starts: a's air capacity is its troops' RailCap x Qty
        g.Data.UnitObj(a).Supply = 500
        g.EditObj.OrderUnit = a
        g.EditObj.UnitSelected = b
        Dim w As New AirSupplyWindowClass(g, Nothing, 0, 0)
        w.HandleMouseClick(20, 70, 1) ' Send 10: 30 AP x 10 x 0.1 = 30
        Assert.Equal(70, g.Data.UnitObj(a).AirCap)
        Assert.Equal(490, g.Data.UnitObj(a).Supply)
        w.HandleMouseClick(180, 70, 1) ' Send 50: 150, more than the 70 left
        Assert.Equal(70, g.Data.UnitObj(a).AirCap)
        Assert.Equal(490, g.Data.UnitObj(a).Supply)
    End Sub

    <Fact>
    Public Sub ClassicMoveForecastShowsTheFuelTheMoveBurns()
        Dim g As GameClass = NewGame()
        g.Data.SFTypeObj(0).FuelForMove = 16
        g.Data.SFTypeObj(0).FuelRegimeVar = 0
        g.Data.RegimeObj(0).RegimeSlot(0) = 1000
        Dim u As Integer = AddTroops(g, 1, 2, 0, 1)
        g.EditObj.UnitSelected = u
        Dim bar As New OrderWindowClass(g)
        bar.HandleMouseClick(bar.OwnBitmap.Width - 770 + 10, 20, 1) ' Move
        Dim map As New MapWindowClass(g, 305, 220, -2)
        Dim hex As New Point(3 * 53 + 26, 2 * 48 + 24 + 24)
        map.HandleMouseMove(hex.X, hex.Y)
        Dim forecast As Integer = CInt(g.EditObj.CurrentDescript.Split("="c).Last())
        map.HandleMouseClick(hex.X, hex.Y, 1)
        Assert.Equal(3, g.Data.UnitObj(u).X)
        Assert.Equal(1000 - forecast, g.Data.RegimeObj(0).RegimeSlot(0))
    End Sub

    <Fact>
    Public Sub CarriedTransferBetweenTwoPlainUnitsPaysTheLandFuelRuleWithRegionalFuelOn()
        Dim g As GameClass = NewGame()
        g.Data.SFTypeObj(0).Weight = 10
        g.Data.RuleVar(852) = 1 ' 1 of regime slot 0 per 1000 LandCap points
        g.Data.RuleVar(949) = 1 ' the fuel slot is looked up at the paying unit's hex
        g.Data.RegimeObj(0).RegimeSlot(0) = 1000
        Dim a As Integer = AddTroops(g, 1, 2, 0, 3)
        Dim b As Integer = AddTroops(g, 2, 2, 0, 1)
        g.ProcessingObj.DoTransfer(a, b, 0, g.Data.UnitObj(a).SFList(0), 3) ' neither unit is an HQ
        Assert.Equal(4, g.Data.SFObj(g.Data.UnitObj(b).SFList(0)).Qty)
        Assert.Equal(999, g.Data.RegimeObj(0).RegimeSlot(0))
    End Sub

    <Fact>
    Public Sub OwnPowerTransferBurnsFuelForTheTroopsMovedNotThoseLeftBehind()
        Dim g As GameClass = NewGame()
        g.Data.SFTypeObj(0).FuelForMove = 4
        g.Data.SFTypeObj(0).FuelRegimeVar = 0
        g.Data.RegimeObj(0).RegimeSlot(0) = 1000
        Dim a As Integer = AddTroops(g, 1, 2, 0, 3)
        Dim b As Integer = AddTroops(g, 2, 2, 0, 1)
        g.ProcessingObj.DoTransfer(a, b, 0, g.Data.UnitObj(a).SFList(0), 1, True) ' 1 of 3, one step of 10 AP
        Assert.Equal(996, g.Data.RegimeObj(0).RegimeSlot(0))
    End Sub

    <Fact>
    Public Sub AirStrategicTransferPaysTheRailCapFuelRule()
        Dim g As GameClass = NewGame()
        g.Data.SFTypeObj(0).Weight = 10
        g.Data.RuleVar(856) = 1 ' 1 of regime slot 0 per 1000 rail (air) CAP points
        g.Data.RegimeObj(0).RegimeSlot(0) = 1000
        Dim hq As Integer = AddTroops(g, 1, 1, 0, 1)
        g.Data.UnitObj(hq).IsHQ = True
        Dim u As Integer = AddTroops(g, 1, 2, 0, 10)
        g.ProcessingObj.DoStrategicTransfer(hq, u, 2, 3, 3, 0)
        Assert.Equal(3, g.Data.UnitObj(u).X)
        Assert.Equal(996, g.Data.RegimeObj(0).RegimeSlot(0)) ' (30 AP to 3,3 and 10 to the unit) x weight 100 = 4000 points
    End Sub
End Class
