' Behaviour of AIClass that the rest of the game relies on.
Public Class CoreTests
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
