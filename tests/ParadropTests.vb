''' <summary>
''' Paradrop needs room left on the carrier, and the fuel forecast counts only troops with a fuel
''' slot, through the popup's, the order bar's and the map window's own handlers.
''' </summary>
Public Class ParadropTests
    <Fact>
    Public Sub ParadropOfAUnitHeavierThanTheRoomLeftIsNeitherOfferedNorCarriedOut()
        Dim g As GameClass = NewGame()
        g.Data.Round = 0 ' the guards are made in the editor
        g.Data.AddSFType()
        g.Data.Round = 1
        g.Data.SFTypeObj(1).Theater = 2
        g.Data.SFTypeObj(1).CarryCap = 100
        g.Data.SFTypeObj(0).Weight = 10
        Dim a As Integer = AddTroops(g, 2, 2, 0, 1)
        g.Data.SFObj(g.Data.UnitObj(a).SFList(0)).Type = 1 ' air, carries 100
        Dim b As Integer = AddTroops(g, 2, 2, 0, 8) ' 80 aboard: 20 left
        Dim c As Integer = AddTroops(g, 2, 2, 0, 5) ' weighs 50
        g.ProcessingObj.LoadUnit(b, a)
        g.SelectX = 0 : g.SelectY = 2 ' two hexes off: no unloading there
        ' New look: the transport popup has no row for c.
        g.EditObj.UnitSelected = a
        Dim p As New PopupOrderWindowClass(g, 26)
        p.HandleMouseClick(p.SubPartX(0) + 10, p.SubPartY(0) + 10, 1) ' the first choice, were there one
        Assert.Equal(2, g.Data.UnitObj(c).X)
        ' Classic look: Unit, Paradrop and OK find no carrier with room.
        Dim w As New OrderWindowClass(g)
        Dim right As Integer = w.OwnBitmap.Width
        g.EditObj.UnitSelected = c
        w.HandleMouseClick(right - 210, 20, 1) ' Unit
        w.HandleMouseClick(right - 590, 20, 1) ' Paradrop
        w.HandleMouseClick(right - 210, 20, 1) ' OK
        Assert.Equal(2, g.Data.UnitObj(c).X)
        Assert.Equal(20, g.EditObj.OrderType) ' the order waits
    End Sub

    <Fact>
    Public Sub ClassicMoveForecastShowsNoFuelForTroopsWithoutAFuelSlot()
        Dim g As GameClass = NewGame()
        g.Data.SFTypeObj(0).FuelForMove = 16 ' and FuelRegimeVar -1: the move burns none
        Dim u As Integer = AddTroops(g, 1, 2, 0, 1)
        g.EditObj.UnitSelected = u
        Dim bar As New OrderWindowClass(g)
        bar.HandleMouseClick(bar.OwnBitmap.Width - 770 + 10, 20, 1) ' Move
        Dim map As New MapWindowClass(g, 305, 220, -2)
        map.HandleMouseMove(3 * 53 + 26, 2 * 48 + 24 + 24)
        Assert.StartsWith("Move Cost", g.EditObj.CurrentDescript)
        Assert.DoesNotContain("Fuel", g.EditObj.CurrentDescript)
    End Sub
End Class
