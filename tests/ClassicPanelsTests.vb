''' <summary>
''' The classic play screen's panels (issue 18): their results, driven through each panel's own
''' HandleMouseClick on a small scenario, and the panels the screen's bars open.
''' </summary>
Public Class ClassicPanelsTests
    <Fact>
    Public Sub TransferMovesTroopsAndOnlyTheirOwnSupply()
        Dim g As GameClass = NewGame()
        Dim a As Integer = AddTroops(g, 3, 3, 0, 10)
        g.Data.UnitObj(a).Supply = 100
        g.Data.SFObj(g.Data.UnitObj(a).SFList(0)).EP = 10
        Dim b As Integer = g.Data.AddUnit(3, 3, 0)
        g.Data.UnitObj(b).Regime = 0
        g.EditObj.OrderUnit = a
        g.EditObj.OrderTarget = b
        Dim w As New TransferWindowClass(g, Nothing, 0, 0)
        w.HandleMouseClick(20, 54, 1) ' the troops
        w.HandleMouseClick(760, 80, 1) ' Transfer all
        Assert.Equal(10, g.Data.SFObj(g.Data.UnitObj(b).SFList(0)).Qty)
        Assert.Equal(0, g.Data.UnitObj(b).Supply) ' troop type 0 carries no supply
        Assert.Equal(100, g.Data.UnitObj(a).Supply)
        Assert.Equal(10, g.Data.SFObj(g.Data.UnitObj(b).SFList(0)).EP)
    End Sub
End Class
