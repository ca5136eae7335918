''' <summary>
''' The new-look play screen: the map (MapWindowClass2) above the 150-high bottom bar
''' (PlayExtraWindowClass2), the 320-wide RightSideBar laid over the map's right edge and, while
''' EditObj.SetViewMode2 asks for it, the cards tab (TabCardsWindowClass2) over the rest of the map.
''' Refresh commands name the windows: 12 map, 67 side bar, 68 bottom bar, 9 cards tab.
''' </summary>
Public Class PlayScreenClass2
    Inherits ScreenClass
    Dim WMap As Integer = -1
    Dim WBottom As Integer = -1
    Dim WSide As Integer = -1
    Dim WCards As Integer = -1

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND1BRADATRO, tformref)
        AllowRightMouse = True
        Game.AIThreadRunning = False
        Dim h As Integer = ScreenHeight - 150
        Dim map As New MapWindowClass2(tgame, 150, 0, -2)
        WMap = AddWindow(map, 0, 0, ScreenWidth, h)
        AddBottomBar()
        WSide = AddWindow(New RightSideBar(tgame, h, map, New Rectangle(ScreenWidth - 320, 0, 320, h)), ScreenWidth - 320, 0, 320, h)
        If Game.EditObj.SetViewMode2 > 0 Then WCards = AddWindow(New TabCardsWindowClass2(tgame, map, New Rectangle(0, 0, ScreenWidth - 320, h), New Rectangle(0, 0, ScreenWidth - 320, h)), 0, 0, ScreenWidth - 320, h)
    End Sub

    Sub AddBottomBar()
        WBottom = AddWindow(New PlayExtraWindowClass2(Game, OwnBackground, 0, ScreenHeight - 150), 0, ScreenHeight - 150, ScreenWidth, 150)
    End Sub

    ''' <summary>1 removes (5 bottom bar, 9 cards tab), 2 with 69 adds the bottom bar again, 4 and 7 refresh.</summary>
    Protected Overrides Sub WindowCommand(ByVal type As Integer, ByVal data As Integer)
        If type = 1 And data = 5 And WBottom > -1 Then RemoveWindow(WBottom) : WBottom = -1
        If type = 1 And data = 9 And WCards > -1 Then RemoveWindow(WCards) : WCards = -1
        If type = 2 And data = 69 And WBottom = -1 Then AddBottomBar()
        If type = 4 Or type = 7 Then
            If data = 12 Then RefreshWindow(WMap)
            If data = 67 Then RefreshWindow(WSide)
            If data = 68 Then RefreshWindow(WBottom)
            If data = 9 Then RefreshWindow(WCards)
        End If
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim res As New ScreenReturnClass
        If QuitButton(x, y, "Are you sure you want to exit your current game?", res) Then Return res
        Return ClickWindows(x, y, b)
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Return KeyWindows(nr)
    End Function

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Return TickWindows()
    End Function
End Class
