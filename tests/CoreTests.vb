' Behaviour of GameClass, EditClass and AIClass that the rest of the game relies on.
Public Class CoreTests
    <Fact>
    Public Sub EditClassKeepsPreferencesBetweenRuns()
        Dim path As String = IO.Path.GetTempFileName()
        Try
            Dim e As New EditClass(path & ".absent")
            Assert.Equal("defaultURL", e.PbemServerUrl)
            e.MyDelegate()
            e.PbemUserName = "alice"
            e.windowsFormWidth = 1600
            e.FullScreen = True
            e.PbemServerUrl = "http://127.0.0.1:8080/"
            e.UnitSelected = 5
            e.Save(path)
            Dim e2 As New EditClass(path)
            Assert.Equal("alice", e2.PbemUserName)
            Assert.Equal(1600, e2.windowsFormWidth)
            Assert.True(e2.FullScreen)
            Assert.Equal("http://127.0.0.1:8080/", e2.PbemServerUrl)
            Assert.Equal(-1, e2.UnitSelected)
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub GameStartsWithBlankScenarioAndFonts()
        Dim game As New GameClass()
        Assert.Same(game, DrawMod.TGame)
        Assert.Equal(6, game.Data.Product)
        ' The game's art is not installed here: each picture is a blank placeholder.
        Assert.Equal(32, BitmapStore.GetBitmap(game.BACKGROUND1BRADATRO).Width)
        Dim f As Integer = game.AddDynFont("ARIAL.TTF", 10, 0, True)
        Assert.Equal(f, game.AddDynFont("ARIAL.TTF", 10, 0, True))
        Assert.NotEqual(f, game.AddDynFont("ARIAL.TTF", 12, 0, True))
        Assert.Equal(GraphicsUnit.Point, game.DynFont(f).Unit)
        Assert.Equal(63, game.SPRITE64(1, 1, 1, 1, 1, 1))
        Assert.Equal(7, game.SHEETX(63))
    End Sub

    <Fact>
    Public Sub SeaSplitsTheLandAreas()
        Dim g As GameClass = NewGame()
        g.Data.AddLandscapeType()
        g.Data.LandscapeTypeObj(1).IsSea = True
        For y As Integer = 0 To 8
            g.Data.MapObj(0).HexObj(4, y).LandscapeType = 1
        Next
        Assert.Equal(1, g.AIObj.HexSA(0, 0))
        Assert.Equal(2, g.AIObj.HexSA(8, 8))
        Assert.Equal(0, g.AIObj.HexSA(4, 3))
        Assert.Equal(0, g.AIObj.HexSA(-1, 3))
    End Sub
End Class
