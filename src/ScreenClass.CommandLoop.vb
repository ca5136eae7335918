''' <summary>
''' The command loop that PlayScreenClass2 and SimpleEditScreenClass share. A window's return is taken
''' as in PlayScreenClass: its commands run in order, 3 switches screen, 5 opens a popup and 6
''' closes it (each ends the event), and the others (1 remove, 2 add, 4 refresh, 7) go to
''' WindowCommand, which each screen answers for its own windows.
''' </summary>
Partial Public Class ScreenClass
    Protected Overridable Sub WindowCommand(ByVal type As Integer, ByVal data As Integer)
    End Sub

    ''' <summary>True when a command of type 3, 5 or 6 filled res and the event ends.</summary>
    Protected Function RunCommands(ByVal wret As WindowReturnClass, ByVal res As ScreenReturnClass) As Boolean
        For i As Integer = 0 To wret.Counter
            Select Case wret.CommandType(i)
                Case 3
                    res.NewScreen = wret.CommandData(i)
                    Return True
                Case 5
                    res.OpenPopUp = True
                    res.NewScreen = wret.CommandData(i)
                    Return True
                Case 6
                    res.ClosePopUp = True
                    res.NewScreen = 0
                    Return True
                Case Else
                    WindowCommand(wret.CommandType(i), wret.CommandData(i))
                    res.flag = True
            End Select
        Next
        Return False
    End Function

    ''' <summary>
    ''' The topmost window under the point takes the click. A window laid over another (it has a
    ''' LowerWindow) lets the click through unless it sets NoMouseClickBelow or its flag (it handled it).
    ''' </summary>
    Protected Function ClickWindows(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim res As New ScreenReturnClass
        For i As Integer = WindowCounter To 0 Step -1
            If x > WindowX(i) And x < WindowX(i) + WindowW(i) And y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                Dim win As WindowClass = WindowList(i)
                Dim wret As WindowReturnClass = win.HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
                If TakeReturn(i, wret, res) Then Return res
                If IsNothing(win.LowerWindow) Or wret.NoMouseClickBelow Or wret.Flag Then Return res
            End If
        Next
        Return res
    End Function

    ''' <summary>Every window gets the tick, the last added first; its commands count only with its flag set.</summary>
    Protected Function TickWindows() As ScreenReturnClass
        Dim res As New ScreenReturnClass
        For i As Integer = WindowCounter To 0 Step -1
            If i > WindowCounter Then Continue For
            Dim wret As WindowReturnClass = WindowList(i).handleTimer()
            If wret.Flag Then
                WindowFlag(i) = True
                res.flag = True
                If RunCommands(wret, res) Then Return res
            End If
        Next
        Return res
    End Function

    ''' <summary>Every window gets the key, the last added first. Any key asks for a redraw.</summary>
    Protected Function KeyWindows(ByVal nr As Integer) As ScreenReturnClass
        Dim res As New ScreenReturnClass
        For i As Integer = WindowCounter To 0 Step -1
            If i > WindowCounter Then Continue For
            Dim wret As WindowReturnClass = WindowList(i).HandleKeyPress(nr, False)
            If wret.Flag Then WindowFlag(i) = True
            If RunCommands(wret, res) Then Return res
        Next
        res.flag = WindowCounter > -1
        Return res
    End Function

    ''' <summary>Refreshes the window with handle id (-1 = not shown) and marks it for repaint.</summary>
    Protected Sub RefreshWindow(ByVal id As Integer)
        If id < 0 Then Exit Sub
        Dim nr As Integer = GetNr(id)
        WindowList(nr).DoRefresh()
        WindowFlag(nr) = True
    End Sub

    ''' <summary>Adds a popup window of size w x h in the middle of the screen.</summary>
    Protected Function AddCentered(ByVal win As WindowClass, ByVal w As Integer, ByVal h As Integer) As Integer
        Return AddWindow(win, (ScreenWidth - w) \ 2, (ScreenHeight - h) \ 2, w, h)
    End Function
    ''' <summary>
    ''' The minimize and quit buttons at the top right that the play and editor screens have. A
    ''' confirmed quit drops the game and asks for the main menu (screen 1); True then.
    ''' </summary>
    Protected Function QuitButton(ByVal x As Integer, ByVal y As Integer, ByVal question As String, ByVal res As ScreenReturnClass) As Boolean
        If x > ScreenWidth - 52 And x < ScreenWidth - 28 And y < 25 Then FormRef.WindowState = FormWindowState.Minimized
        If x > ScreenWidth - 28 And x < ScreenWidth - 4 And y < 25 Then
            If MsgBox(question, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True
                res.NewScreen = 1
                Return True
            End If
        End If
        Return False
    End Function
End Class
