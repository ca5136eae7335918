''' <summary>
''' The info strip of the old-style play screen: one line with EditObj.CurrentDescript, the text
''' the map and panels set for the hex or order under the mouse (refresh 29).
''' </summary>
Public Class InfoWindowClass
    Inherits PlayPanelClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, 20)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        Dim g As Graphics = Clear()
        Text(g, game.EditObj.CurrentDescript, 6, 3)
        g.Dispose()
    End Sub
End Class
