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
    Public Sub OkButtonClosesCreditsWindow()
        Dim game As New GameClass()
        Dim w As New ATCreditsInfoWindowClass(game)
        ' The OK button is a TextButtonPartClass at 350, 620, 150 by 40.
        Dim r As WindowReturnClass = w.HandleMouseClick(420, 640, 1)
        Assert.Equal(0, r.Counter)
        Assert.Equal(CInt(eCommandType.WindowClose), r.CommandType(0))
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

    <Fact>
    Public Sub ListClickReturnsItemData()
        Dim game As New GameClass()
        Dim list As New ListClass
        list.add("first", 10)
        list.add("second", 20, "x", "y")
        list.add("third", 30)
        Assert.Equal(2, list.ListCount)
        Dim part As New ListSubPartClass(list, 5, 200, -1, game, False, "", False, True, 0, False, 50, False)
        Assert.Equal(-1, part.GetSelect())
        ' Without header rows, row 1 (pixels 16 to 31) holds the second item.
        Assert.Equal(20, part.Click(20, 20))
        Assert.Equal(20, part.GetSelect())
        Assert.Equal(-1, part.Click(20, 70))
    End Sub
End Class
