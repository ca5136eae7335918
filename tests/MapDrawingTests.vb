''' <summary>How CustomBitmapClass draws a hex for the map windows (DrawHex) and a card.</summary>
Public Class MapDrawingTests
    <Fact>
    Public Sub HistoryReplayFramesTheReplayedOwner()
        Dim g As GameClass = NewGame()
        g.Data.RegimeObj(0).Red = 255 : g.Data.RegimeObj(0).Green = 0 : g.Data.RegimeObj(0).Blue = 0
        g.Data.RegimeObj(1).Red = 0 : g.Data.RegimeObj(1).Green = 0 : g.Data.RegimeObj(1).Blue = 255
        g.ProcessingObj.HistoryStart(0)
        g.Data.MapObj(0).HexObj(1, 1).Regime = 1
        Dim replay As New HistoryWindowClass(g)
        ' The owner's frame runs along the top edge: the replay shows the owner the history recorded.
        Dim px As Color = g.CustomBitmapObj.DrawHex(1, 1, 0).GetPixel(32, 1)
        Assert.True(px.R > px.B)
        g.EditObj.OrderType = 0
        px = g.CustomBitmapObj.DrawHex(1, 1, 0).GetPixel(32, 1)
        Assert.True(px.B > px.R)
    End Sub

    <Fact>
    Public Sub ASmallCardWhoseTextHasManyShortLinesIsDrawn()
        Dim g As GameClass = NewGame()
        DrawMod.TGame = g
        g.Data.AddActionCard()
        g.Data.ActionCardObj(0).Text = Join("1 2 3 4 5 6 7 8".Split(" "c), vbLf)
        ' Cutting the text to 80% plus "..." until it fits stopped shrinking at 15 characters.
        Dim t = System.Threading.Tasks.Task.Run(Function() g.CustomBitmapObj.DrawActionCardDC4interface(0, 0, -1, 2))
        Assert.True(t.Wait(30000))
        Assert.NotNull(t.Result)
    End Sub

    <Fact>
    Public Sub AnAttackersCounterHasItsInnerBlackFrameOnEverySide()
        Dim g As GameClass = NewGame()
        DrawMod.TGame = g
        Dim u As Integer = AddTroops(g, 1, 1, 0, 10)
        g.Data.UnitObj(u).tempCanAttack = True
        Dim bmp As New Bitmap(80, 80)
        Using gr As Graphics = Graphics.FromImage(bmp)
            g.CustomBitmapObj.DrawUnit(u, False, gr, 0, 0, True)
        End Using
        ' Inside the yellow 37 px frame runs a black one, 1 px in: its right side is at x = 36.
        Dim px As Color = bmp.GetPixel(36, 5)
        Assert.Equal(255, CInt(px.A))
        Assert.True(px.R < 40 And px.G < 40 And px.B < 40)
    End Sub

    <Fact>
    Public Sub AHistoricalPreviewCounterShowsItsFigure()
        Dim g As GameClass = NewGame()
        DrawMod.TGame = g
        g.Data.AddHistoricalUnit()
        g.Data.HistoricalUnitObj(0).Type = 1
        g.Data.HistoricalUnitObj(0).CounterString = "Foo"
        Dim bmp As New Bitmap(80, 80)
        Using gr As Graphics = Graphics.FromImage(bmp)
            g.CustomBitmapObj.DrawUnit(-1, False, gr, 0, 0, False, 0, 123, 0)
        End Using
        ' Historical unit 0 is the only one, so the last in the list. The figure 123 runs upwards
        ' along the left edge, centred on y = 26.
        Dim inked As Integer = 0
        For x As Integer = 0 To 12
            For y As Integer = 14 To 38
                If bmp.GetPixel(x, y).A > 0 Then inked += 1
            Next
        Next
        Assert.True(inked > 10)
    End Sub

    <Fact>
    Public Sub ABigHQCounterWithANumberedHistoricalStaysInside74Px()
        Dim g As GameClass = NewGame()
        DrawMod.TGame = g
        Dim h As Integer = AddTroops(g, 1, 1, 0, 10)
        g.Data.UnitObj(h).IsHQ = True
        g.Data.AddHistoricalUnit()
        g.Data.HistoricalUnitObj(0).CounterString = "12"
        g.Data.UnitObj(h).Historical = 0
        g.Data.RuleVar(344) = 1
        g.EditObj.HideUnit = 2
        Dim bmp As New Bitmap(150, 150)
        Using gr As Graphics = Graphics.FromImage(bmp)
            g.CustomBitmapObj.DrawUnitBig(h, False, gr, 0, 0)
        End Using
        ' "12th" sits low on the HQ counter; its power figure must still be drawn on the counter.
        Dim below As Integer = 0
        For x As Integer = 0 To 149
            For y As Integer = 74 To 149
                If bmp.GetPixel(x, y).A > 0 Then below += 1
            Next
        Next
        Assert.Equal(0, below)
    End Sub
End Class
