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
End Class
