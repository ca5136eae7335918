' Tests of the control parts (buttons, text fields, lists) inside the windows that use them.
Public Class ControlsTests
    <Fact>
    Public Sub MapRepaintsTheOldSelectedHexWithoutItsFrame()
        Dim g As GameClass = NewGame()
        Dim m As New MapPartClass(400, 300, g, False, 0)
        g.SelectX = 2
        g.SelectY = 2
        Dim bmp As Bitmap = m.Paint()
        ' The frame's top edge of hex 2,2 (tile at 106, 96) against the same spot of hex 4,2.
        Assert.NotEqual(bmp.GetPixel(244, 96), bmp.GetPixel(138, 96))
        g.SelectX = 4
        m.PaintCoordinate(Nothing, 2, 2, 0, 255)
        Assert.Equal(bmp.GetPixel(244, 96), bmp.GetPixel(138, 96))
    End Sub

    <Fact>
    Public Sub TypedKeysReachSelectedInputField()
        Dim game As New GameClass()
        Dim w As New RegisterPopup(game)
        ' A click on the username field (80, 100, 440 by 36) selects it for typing.
        w.HandleMouseClick(100, 110, 1)
        game.EditObj.TextInputString = "bop" & ChrW(8) & "b"
        w.handleTimer()
        Assert.Equal("", game.EditObj.TextInputString)
        Assert.Equal("bob", w.SubPartList(0).GetText())
    End Sub
End Class
