''' <summary>
''' The new-look play screen: the map (MapWindowClass2) above the 150-high bottom bar
''' (PlayExtraWindowClass2), the 320-wide RightSideBar laid over the map's right edge, the info
''' strip (InfoWindowClass, the hover text) over the map's lower edge left of it and, while
''' EditObj.SetViewMode2 asks for it, the cards tab (TabCardsWindowClass2) over the rest of the map.
''' Refresh commands name the windows: 12 map, 67 side bar, 68 bottom bar and info strip, 9 cards tab.
''' The screen's own buttons sit along the top of the map, left of the side bar: the side bar's
''' views (officer, unit, hex; the open one closes it again), the cards tab and End turn, which hands the turn
''' to the game loop (screen 13) that ends it, and left of them Big map, which lays the big minimap
''' (BigMiniMapWindowClass) over the map and takes it away again; left of that the screens that return here (event
''' report, statistics, management, random screen). Where the scenario uses the left/right click
''' movement (RuleVar 701) a left click on an own unit shows its moves (order mode 1).
''' </summary>
Public Class PlayScreenClass2
    Inherits ScreenClass
    Dim WMap As Integer = -1
    Dim WBottom As Integer = -1
    Dim WSide As Integer = -1
    Dim WInfo As Integer = -1
    Dim WCards As Integer = -1
    Dim WBig As Integer = -1
    ReadOnly ButtonText() As String = {"Officer", "Unit", "Hex", "Cards", "End turn", "Big map"}
    Dim ButtonBmp(5) As Bitmap
    ''' <summary>
    ''' The screens the buttons left of those open: the event report (7) and the statistics (9), and
    ''' the management (24) and random (23) screens where the scenario names them (RuleVar 441, 442).
    ''' </summary>
    Dim Screens As New List(Of Integer)
    Dim ScreenBmp As New List(Of Bitmap)

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND1BRADATRO, tformref)
        AllowRightMouse = True
        Game.AIThreadRunning = False
        If Data.RuleVar(701) > 0 And EditObj.useLeftRightClickMode And EditObj.udsUnitOrderMode = 0 Then EditObj.udsUnitOrderMode = 1
        Dim h As Integer = ScreenHeight - 150
        Dim map As New MapWindowClass2(tgame, 150, 0, -2)
        WMap = AddWindow(map, 0, 0, ScreenWidth, h)
        AddBottomBar()
        WSide = AddWindow(New RightSideBar(tgame, h, map, New Rectangle(ScreenWidth - 320, 0, 320, h)), ScreenWidth - 320, 0, 320, h)
        WInfo = AddWindow(New InfoWindowClass(tgame), 0, h - 20, ScreenWidth - 320, 20)
        If Game.EditObj.SetViewMode2 > 0 Then AddCardsTab()
        MakeButtons()
        For Each nr As Integer In {7, 9, 24, 23}
            If (nr = 24 And Data.RuleVar(441) < 1) Or (nr = 23 And Data.RuleVar(442) < 1) Then Continue For
            Screens.Add(nr)
            ScreenBmp.Add(New TextButtonPartClass(If(nr = 7, "Report", If(nr = 9, "Stats", If(nr = 24, "Manage", "Random"))), 80, "", Nothing, -1, -1, False, False, 26, 13, Game.BradatroFont4, True).Paint())
        Next
    End Sub

    ''' <summary>The buttons' faces; the side bar view and the cards tab shown are marked.</summary>
    Sub MakeButtons()
        For i As Integer = 0 To 5
            ButtonBmp(i) = New TextButtonPartClass(ButtonText(i), 80, "", Nothing, -1, -1, False, i + 1 = EditObj.rightSideBarMode Or (i = 3 And WCards > -1) Or (i = 5 And WBig > -1), 26, 13, Game.BradatroFont4, True).Paint()
        Next
    End Sub

    Sub AddCardsTab()
        Dim r As New Rectangle(0, 0, ScreenWidth - 320, ScreenHeight - 150)
        WCards = AddWindow(New TabCardsWindowClass2(Game, WindowList(GetNr(WMap)), r, r), 0, 0, r.Width, r.Height)
    End Sub

    ''' <summary>The place of button i; Big map (5) is left of Officer, the screen buttons k at -2 - k left of it.</summary>
    Function ButtonRect(ByVal i As Integer) As Rectangle
        Return New Rectangle(ScreenWidth - 320 - If(i = 5, 6, 5 - i) * 84, 2, 80, 26)
    End Function

    Sub AddBottomBar()
        WBottom = AddWindow(New PlayExtraWindowClass2(Game, OwnBackground, 0, ScreenHeight - 150), 0, ScreenHeight - 150, ScreenWidth, 150)
    End Sub

    ''' <summary>1 removes (5 bottom bar, 9 cards tab), 2 with 69 adds the bottom bar again, 4 and 7 refresh.</summary>
    Protected Overrides Sub WindowCommand(ByVal type As Integer, ByVal data As Integer)
        If type = 1 And data = 5 And WBottom > -1 Then RemoveWindow(WBottom) : WBottom = -1
        If type = 1 And data = 9 And WCards > -1 Then RemoveWindow(WCards) : WCards = -1 : MakeButtons()
        If type = 2 And data = 69 And WBottom = -1 Then AddBottomBar()
        If type = 4 Or type = 7 Then
            If data = 12 Then RefreshWindow(WMap)
            If data = 67 Then RefreshWindow(WSide)
            If data = 68 Then RefreshWindow(WBottom) : RefreshWindow(WInfo)
            If data = 9 Then RefreshWindow(WCards)
        End If
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim res As New ScreenReturnClass
        If QuitButton(x, y, "Are you sure you want to exit your current game?", res) Then Return res
        For k As Integer = 0 To Screens.Count - 1
            If Not ButtonRect(-2 - k).Contains(x, y) Then Continue For
            EditObj.FromMessage = Data.RegimeObj(Data.Turn).MessCounter
            If Screens(k) = 7 And EditObj.FromMessage = -1 Then Return res
            res.NewScreen = Screens(k)
            Return res
        Next
        For i As Integer = 0 To 5
            If Not ButtonRect(i).Contains(x, y) Then Continue For
            If i = 4 Then
                EditObj.OrderType = 0
                res.NewScreen = 13
                Return res
            End If
            If i = 5 Then
                If WBig > -1 Then RemoveWindow(WBig) : WBig = -1 Else WBig = AddWindow(New BigMiniMapWindowClass(Game, 150, 320), 0, 0, ScreenWidth - 320, ScreenHeight - 150)
            ElseIf i = 3 Then
                ' The tab's own close button (command 1,9) sets SetViewMode2 back to 0.
                EditObj.SetViewMode2 = If(WCards > -1, 0, 1)
                If WCards > -1 Then RemoveWindow(WCards) : WCards = -1 Else AddCardsTab()
            Else
                EditObj.rightSideBarMode = If(EditObj.rightSideBarMode = i + 1, 0, i + 1)
                RefreshWindow(WSide)
            End If
            MakeButtons()
            res.flag = True
            Return res
        Next
        Return ClickWindows(x, y, b)
    End Function

    Public Overrides Function Paint(Optional ByVal onlyToolTip As Boolean = False) As Bitmap
        MyBase.Paint(onlyToolTip)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        For i As Integer = 0 To 5
            DrawMod.DrawSimple(g, ButtonBmp(i), ButtonRect(i).X, ButtonRect(i).Y)
        Next
        For k As Integer = 0 To Screens.Count - 1
            DrawMod.DrawSimple(g, ScreenBmp(k), ButtonRect(-2 - k).X, ButtonRect(-2 - k).Y)
        Next
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
