''' <summary>
''' The old-style play screen's panels that change the game: each is driven through its own
''' HandleMouseClick (window coordinates of its buttons and list rows) on a small scenario.
''' </summary>
Public Class PlayWindowsTests
    ''' <summary>
    ''' Adds a location type with MaxProd 100 and a location of that type at (x, y) on map 0, then
    ''' points the hex at it; LocTypeCounter and LocCounter are the indexes of the entries just
    ''' added. The production test later expects an estimate of 100 from such a location.
    ''' </summary>
    Private Function AddLocation(ByVal g As GameClass, ByVal x As Integer, ByVal y As Integer) As Integer
        g.Data.AddLocType()
        g.Data.LocTypeObj(g.Data.LocTypeCounter).MaxProd = 100
        g.Data.AddLoc(x, y, 0)
        g.Data.LocObj(g.Data.LocCounter).Type = g.Data.LocTypeCounter
        g.Data.MapObj(0).HexObj(x, y).Location = g.Data.LocCounter
        Return g.Data.LocCounter
    End Function

    <Fact>
    Public Sub ProductionPanelPutsTheClickedItemInTheSlot()
        Dim g As GameClass = NewGame()
        Dim loc As Integer = AddLocation(g, 2, 2)
        g.Data.AddItemType()
        g.EditObj.OrderLoc = loc
        ' The panel reads the location to produce at from EditObj.OrderLoc, so that field is set
        ' first.
        Dim w As New ProdWindowClass(g, Nothing, 0, 0, -1, -1, -1)
        w.HandleMouseClick(450, 28, 1) ' first item of the list
        ' Item type 0, the one just added, fills slot 0 at a full 100 percent share.
        Assert.Equal(0, g.Data.LocObj(loc).Production(0))
        Assert.Equal(100, g.Data.LocObj(loc).ProdPercent(0))
        Assert.Equal(100.0F, g.HandyFunctionsObj.GetEstimatedProduction(0, loc, True, False, False)) ' the slot's items this turn
        w.HandleMouseClick(380, 40, 1) ' -10%
        ' One click on the -10% button takes the slot's share from 100 to 90.
        Assert.Equal(90, g.Data.LocObj(loc).ProdPercent(0))
    End Sub

    <Fact>
    Public Sub TransferPanelMovesTheTroopsAndOnlyTheirOwnSupplyToTheReceivingUnit()
        Dim g As GameClass = NewGame()
        Dim a As Integer = AddTroops(g, 3, 3, 0, 10)
        g.Data.UnitObj(a).Supply = 100
        g.Data.SFObj(g.Data.UnitObj(a).SFList(0)).EP = 10
        Dim b As Integer = g.Data.AddUnit(3, 3, 0)
        g.Data.UnitObj(b).Regime = 0
        ' The transfer panel reads the order type and the giving unit from EditObj rather than
        ' from its constructor.
        g.EditObj.OrderType = 9
        g.EditObj.OrderUnit = a
        Dim w As New TransferWindowClass(g, Nothing, 0, 0)
        w.HandleMouseClick(20, 54, 1) ' the troops
        w.HandleMouseClick(380, 54, 1) ' the receiving unit
        Assert.Equal(b, g.EditObj.OrderTarget)
        w.HandleMouseClick(760, 80, 1) ' Transfer all
        ' SFCount is the last index of the troop list: -1 means unit a is empty, and 0 means unit
        ' b now holds exactly one entry.
        Assert.Equal(-1, g.Data.UnitObj(a).SFCount)
        Assert.Equal(0, g.Data.UnitObj(b).SFCount)
        Assert.Equal(10, g.Data.SFObj(g.Data.UnitObj(b).SFList(0)).Qty)
        Assert.Equal(10, g.Data.SFObj(g.Data.UnitObj(b).SFList(0)).EP)
        Assert.Equal(0, g.Data.UnitObj(b).Supply) ' troop type 0 carries no supply
        Assert.Equal(100, g.Data.UnitObj(a).Supply)
    End Sub

    <Fact>
    Public Sub NewUnitPanelRaisesAUnitAtTheSelectedLocation()
        Dim g As GameClass = NewGame()
        AddLocation(g, 2, 2)
        ' With 20 PP and RuleVar(46) at 5, the test expects 20 - 5 = 15 PP left after one new
        ' unit.
        g.Data.RuleVar(46) = 5
        g.Data.RegimeObj(0).ResPts = 20
        ' The panel raises the unit at the selected hex, which holds the location added above.
        g.SelectX = 2
        g.SelectY = 2
        Dim before As Integer = g.Data.UnitCounter
        Dim w As New NewUnitWindowClass(g, Nothing, 0, 0)
        w.HandleMouseClick(20, 50, 1) ' New unit
        Assert.Equal(before + 1, g.Data.UnitCounter)
        Assert.Equal(2, g.Data.UnitObj(g.Data.UnitCounter).X)
        Assert.Equal(0, g.Data.UnitObj(g.Data.UnitCounter).Regime)
        Assert.Equal(g.Data.UnitCounter, g.EditObj.UnitSelected)
        Assert.Equal(15, g.Data.RegimeObj(0).ResPts)
    End Sub

    <Fact>
    Public Sub UnitPanelJumpsToAnHQLoadedOnACarrier()
        Dim g As GameClass = NewGame()
        Dim u As Integer = AddTroops(g, 1, 1, 0, 5)
        Dim hq As Integer = AddTroops(g, 3, 3, 0, 1)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.UnitObj(u).HQ = hq
        Dim carrier As Integer = AddTroops(g, 3, 3, 0, 1)
        g.ProcessingObj.LoadUnit(hq, carrier)
        g.EditObj.HideUnit = 1
        g.EditObj.UnitSelected = u
        Dim w As New PlayExtraWindowClass2(g)
        ' The click runs on a task so that an endless search fails the Wait instead of blocking
        ' the test run.
        Dim click As Task = Task.Run(Sub() w.HandleMouseClick(130, 58, 1)) ' the "HQ:" line
        Assert.True(click.Wait(10000)) ' the hex list was rotated for ever looking for the HQ
        Assert.Equal(hq, g.EditObj.UnitSelected)
        Assert.Equal(3, g.SelectX)
        ' The carrier stays first in the hex's unit list, so the HQ is selected while still
        ' aboard.
        Assert.Equal(carrier, g.Data.MapObj(0).HexObj(3, 3).UnitList(0))
    End Sub

    <Fact>
    Public Sub PreferencesPanelSavesEachChange()
        Dim g As GameClass = NewGame()
        Dim was As Boolean = g.EditObj.CombatNumbers
        Dim w As New PrefsWindowClass(g, Nothing, 0, 0)
        w.HandleMouseClick(30, 95, 1) ' Combat numbers
        ' A new EditClass reads editobj.txt, so this shows the change was written to the file. The
        ' second click restores the original value.
        Assert.Equal(Not was, New EditClass(g.AppPath & "editobj.txt").CombatNumbers)
        w.HandleMouseClick(30, 95, 1)
        Assert.Equal(was, New EditClass(g.AppPath & "editobj.txt").CombatNumbers)
    End Sub
End Class
