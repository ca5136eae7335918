''' <summary>
''' The history replay: HistoryWindowClass (full width, 250 high) along the bottom, over the map it
''' replays on. Its (4,12) commands repaint the map.
''' </summary>
Public Class HistoryScreenClass
    Inherits ScreenClass
    Dim WMap As Integer

    Public Sub New(ByRef tgame As GameClass)
        Me.New(tgame, New MapWindowClass(tgame, 250, 0, -2))
    End Sub

    Protected Sub New(ByRef tgame As GameClass, ByVal map As WindowClass)
        MyBase.New(tgame, tgame.BACKGROUND1BRADATRO)
        WMap = AddWindow(map, 0, 0, ScreenWidth, ScreenHeight - 250)
        AddWindow(New HistoryWindowClass(tgame, OwnBackground, 0, ScreenHeight - 250), 0, ScreenHeight - 250, ScreenWidth, 250)
    End Sub

    Protected Overrides Sub WindowCommand(ByVal type As Integer, ByVal data As Integer)
        If type = 4 And data = 12 Then RefreshWindow(WMap)
    End Sub
End Class
