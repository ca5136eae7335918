''' <summary>
''' Hosts an editor screen made of child windows and routes timer ticks, mouse clicks, mouse moves
''' and key presses to them. It turns the commands each window returns into screen switches, popup
''' open or close requests, window removals, refreshes and newly added windows. It starts with one
''' full-screen troop-type window and keeps the ids of the windows it adds in integer slot fields,
''' where -1 means the slot is empty. Clicks and moves reach only the first window whose rectangle
''' contains the pointer, while timer ticks and key presses reach every window. Minimize and quit
''' hot spots in the top-right corner are tested before any window sees the pointer.
''' </summary>
Public Class SimpleTroopTypeScreenClass
    Inherits ScreenClass
    ''' <summary>
    ''' Each slot holds an id returned by AddWindow, which RemoveWindow takes directly and GetNr
    ''' turns into a WindowList index. The constructor sets wdown and wup to -1, while WEditMenu,
    ''' wleft and worder keep Integer's default of 0 until an add command assigns them.
    ''' </summary>
    Dim WEditMenu, Wmiddle, wdown, wleft, worder, wup As Integer
    Dim OffSetX As Integer
    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND3BRADATRO, tformref)
        ' Centres a 1024-wide layout: a 1280-wide screen gives (1280 - 1024) / 2 = 128. The /
        ' operator yields a Double that is rounded when stored in the Integer.
        OffSetX = (Game.ScreenWidth - 1024) / 2
        AllowRightMouse = True
        ' Stores 103 on the shared edit object before the first window is constructed.
        Game.EditObj.SimpleEditWindow = 103
        ' The troop-type window covers the whole screen at 0,0. A close command with data 3 or 4
        ' removes it through Wmiddle, and any later add command that targets Wmiddle overwrites
        ' this id.
        Wmiddle = AddWindow(New SimpleTroopTypeWindowClass(tgame), 0, 0, Game.ScreenWidth, Game.ScreenHeight) 'init troops
        ' A value of -1 makes every remove and refresh branch skip this slot until an add command
        ' fills it.
        wdown = -1
        wup = -1

    End Sub

    ''' <summary>
    ''' Polls windows from the highest index down to 0. It returns flag True if any window reported
    ''' a change, and it stops at the first popup open or close command, so windows with lower
    ''' indices miss that tick.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim tempreturn As WindowReturnClass
        Dim x, x2 As Integer
        Dim ScreenReturn As New ScreenReturnClass
        If WindowCounter > -1 Then
            ' The start index is read once, so the walk covers the windows that existed when the
            ' tick began.
            x = WindowCounter
            Do Until x < 0
                tempreturn = WindowList(x).handleTimer()
                ' The window's redraw flag can only be raised here, never cleared, so a pending
                ' redraw survives a later tick that reports nothing.
                If WindowFlag(x) = False And tempreturn.Flag = True Then
                    WindowFlag(x) = tempreturn.Flag
                End If
                If tempreturn.Flag = True Then
                    If tempreturn.Counter > -1 Then
                        For x2 = 0 To tempreturn.Counter
                            If tempreturn.CommandType(x2) = 5 Then 'open popupmessagewindow
                                ScreenReturn.OpenPopUp = True
                                ' For a popup request, CommandData carries the screen number of
                                ' the popup to open.
                                ScreenReturn.NewScreen = tempreturn.CommandData(x2)
                                Return ScreenReturn
                            ElseIf tempreturn.CommandType(x2) = 6 Then 'close popupmessgaewindow
                                ScreenReturn.ClosePopUp = True
                                ScreenReturn.NewScreen = 0
                                Return ScreenReturn
                            End If
                        Next
                    End If
                    If tempreturn.Flag = True Then
                        ScreenReturn.flag = tempreturn.Flag
                    End If
                End If
                x += -1
            Loop
            Return ScreenReturn
        Else
            Return ScreenReturn
        End If
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim tempw As WindowReturnClass
        Dim x2, x3 As Integer
        Dim ScreenReturn As New ScreenReturnClass
        ' Minimize hot spot: x strictly between ScreenWidth-52 and ScreenWidth-28 and y below 25.
        ' On a 1024-wide screen that is 973 to 995. There is no return here, so the click still
        ' goes on to window dispatch.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = System.Windows.Forms.FormWindowState.Minimized
        End If
        ' Quit hot spot sits just right of minimize: 997 to 1019 on a 1024-wide screen. Answering
        ' No falls through to normal window dispatch.
        If (x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25) Then
            If MsgBox("Are you sure you want to exit the editor?", MsgBoxStyle.YesNo, "Decisive Campaigns : Ardennes") = MsgBoxResult.Yes Then
                ' Replaces the game data with a fresh DataClass(25, 25, False) and reloads the
                ' edit object from editobj.txt in AppPath, so nothing edited here carries over.
                ' NewScreen 1 or 12 is then chosen by ModIntroType.
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True
                If Game.ModIntroType = 0 Then
                    ScreenReturn.NewScreen = 1
                Else
                    ScreenReturn.NewScreen = 12
                End If
                Return ScreenReturn
            End If
        End If
        If WindowCounter > -1 Then
            For x2 = 0 To WindowCounter
                ' Bounds are strict, so a click exactly on a window's edge misses it. The first
                ' window in list order that contains the point gets the click, and the method
                ' returns after it, so later overlapping windows never see it.
                If x > WindowX(x2) And x < WindowX(x2) + WindowW(x2) And y > WindowY(x2) And y < WindowY(x2) + WindowH(x2) Then
                    ' Coordinates are translated to be relative to the window's top-left corner.
                    tempw = WindowList(x2).HandleMouseClick(x - WindowX(x2), y - WindowY(x2), b)
                    ' Unlike the timer, the click result overwrites the redraw flag, so it can
                    ' also clear it.
                    WindowFlag(x2) = tempw.Flag
                    If tempw.Counter > -1 Then
                        ' Commands run in list order. Types 3, 5 and 6 return at once and drop any
                        ' commands after them, while close, refresh and add commands are all
                        ' applied before returning.
                        For x3 = 0 To tempw.Counter
                            If tempw.CommandType(x3) = 3 Then ' switch to other Screen
                                ScreenReturn.NewScreen = tempw.CommandData(x3)
                                Return ScreenReturn
                            ElseIf tempw.CommandType(x3) = 5 Then 'open popupmessagewindow
                                ScreenReturn.OpenPopUp = True
                                ScreenReturn.NewScreen = tempw.CommandData(x3)
                                Return ScreenReturn
                            ElseIf tempw.CommandType(x3) = 6 Then 'close popupmessgaewindow
                                ScreenReturn.ClosePopUp = True
                                ScreenReturn.NewScreen = 0
                                Return ScreenReturn
                            ElseIf tempw.CommandType(x3) = 1 Then  'close window
                                ' Close codes map to slots: 3 or 4 closes the middle window, 2 the
                                ' left, 5 the lower map, 13 the edit menu and 7 the order window.
                                ' Each emptied slot is reset to -1 so it is not removed twice.
                                If tempw.CommandData(x3) = 4 Or tempw.CommandData(x3) = 3 Then
                                    If Wmiddle > -1 Then
                                        RemoveWindow(Wmiddle)
                                        Wmiddle = -1
                                    End If
                                End If
                                If tempw.CommandData(x3) = 2 Then
                                    If wleft > -1 Then
                                        RemoveWindow(wleft)
                                        wleft = -1
                                    End If
                                End If
                                If tempw.CommandData(x3) = 5 Then
                                    If wdown > -1 Then
                                        RemoveWindow(wdown)
                                        wdown = -1
                                    End If
                                End If
                                If tempw.CommandData(x3) = 13 Then
                                    If WEditMenu > -1 Then
                                        RemoveWindow(WEditMenu)
                                        WEditMenu = -1
                                    End If
                                End If

                                If tempw.CommandData(x3) = 7 Then
                                    If worder > -1 Then
                                        RemoveWindow(worder)
                                        worder = -1
                                    End If
                                End If
                            ElseIf tempw.CommandType(x3) = 4 Then ' refresh window
                                ' A refresh both rebuilds the window with DoRefresh and raises its
                                ' redraw flag, so the new content is painted. Codes 20 and 69 both
                                ' target the middle slot.
                                If tempw.CommandData(x3) = 94 And WEditMenu > -1 Then ' refresh editmenu
                                    WindowList(GetNr(WEditMenu)).DoRefresh()
                                    WindowFlag(GetNr(WEditMenu)) = True
                                End If
                                If (tempw.CommandData(x3) = 20 Or tempw.CommandData(x3) = 69) And Wmiddle > -1 Then 'refresh
                                    WindowList(GetNr(Wmiddle)).DoRefresh()
                                    WindowFlag(GetNr(Wmiddle)) = True
                                End If
                                If tempw.CommandData(x3) = 12 And wdown > -1 Then 'refresh
                                    WindowList(GetNr(wdown)).DoRefresh()
                                    WindowFlag(GetNr(wdown)) = True
                                End If
                            ElseIf tempw.CommandType(x3) = 2 Then
                                ' Each add stores the new id over whatever the slot held, and this
                                ' code does not remove the window previously referenced there. A
                                ' close command earlier in the same list is what empties the slot.
                                If tempw.CommandData(x3) = 94 Then 'add editmenu
                                    ' The edit menu takes the top 50 pixels, and the dashboard,
                                    ' regime, table and library windows fill the rest from y = 50
                                    ' down.
                                    WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(DRAWMOD.TGame, OwnBackground, 0, 0), 0, 0, Game.ScreenWidth, 50)
                                End If
                                If tempw.CommandData(x3) = 95 Then 'add dashboard
                                    Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(DRAWMOD.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If tempw.CommandData(x3) = 100 Then 'add regimes
                                    Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(DRAWMOD.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If tempw.CommandData(x3) = 101 Then 'add table
                                    Wmiddle = AddWindow(New SimpleEditTableWindowClass(DRAWMOD.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If tempw.CommandData(x3) = 96 Then 'add library
                                    Wmiddle = AddWindow(New SimpleLibraryWindowClass(DRAWMOD.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If tempw.CommandData(x3) = 98 Then 'add map to edit window
                                    ' The map and unit editors are 300 pixels tall starting at y =
                                    ' 50, so they end at y = 350, where the big map window begins.
                                    Wmiddle = AddWindow(New SimpleEditMapWindowClass(DRAWMOD.TGame), 0, 50, Game.ScreenWidth, 300)
                                End If
                                If tempw.CommandData(x3) = 12 Then 'add bigmapwindow
                                    ' The big map fills from y = 350 to the bottom, for example
                                    ' 768 - 350 = 418 pixels on a 768-high screen.
                                    wdown = AddWindow(New MapWindowClass(DRAWMOD.TGame, 350, 0, -2), 0, 350, Game.ScreenWidth, Game.ScreenHeight - 350)
                                End If
                                If tempw.CommandData(x3) = 99 Then 'add unit
                                    Wmiddle = AddWindow(New SimpleEditUnitWindowClass(DRAWMOD.TGame), 0, 50, Game.ScreenWidth, 300)
                                End If
                            End If
                        Next
                    End If
                    ScreenReturn.flag = tempw.Flag
                    Return ScreenReturn
                End If
            Next
            ' No window contains the point, so nothing needs redrawing.
            ScreenReturn.flag = False
            Return ScreenReturn
        Else
            Return ScreenReturn
        End If
    End Function
    ''' <summary>
    ''' Tracks hover over the minimize and quit hot spots, forwards the move to the window under the
    ''' pointer, and manages the overlay that one window at a time may show.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim x2, x3 As Integer
        Dim tempw As WindowReturnClass
        Dim ScreenReturn As New ScreenReturnClass

        ' A redraw is requested only when the hover state changes, on entering or leaving the hot
        ' spot, not on every move within it.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            If doMinimize Then
            Else
                doMinimize = True
                ScreenReturn.flag = True
            End If
        Else
            If doMinimize Then
                doMinimize = False
                ScreenReturn.flag = True
            End If

        End If
        ' Same enter and leave logic for the quit hot spot, using the doQuit field.
        If (x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25) Then
            If doQuit Then
            Else
                doQuit = True
                ScreenReturn.flag = True
            End If
        Else
            If doQuit Then
                doQuit = False
                ScreenReturn.flag = True
            End If

        End If
        If WindowCounter > -1 Then
            For x2 = 0 To WindowCounter
                If x > WindowX(x2) And x < WindowX(x2) + WindowW(x2) And y > WindowY(x2) And y < WindowY(x2) + WindowH(x2) Then

                    tempw = WindowList(x2).HandleMouseMove(x - WindowX(x2), y - WindowY(x2))
                    WindowFlag(x2) = tempw.Flag
                    ' LastOverlayWindow holds the WindowID of the last window that reported an
                    ' overlay, with values above 0 meaning one is tracked. Moving onto a different
                    ' window clears the old window's overlay before the new one may claim it.
                    If tempw.Overlay Or LastOverlayWindow > 0 Then
                        If LastOverlayWindow > 0 And (Not LastOverlayWindow = WindowID(x2)) Then
                            ClearOverlaySpecificWindow(LastOverlayWindow)
                        End If
                        If tempw.Overlay Then LastOverlayWindow = WindowID(x2)
                    End If
                    If tempw.Counter > -1 Then
                        For x3 = 0 To tempw.Counter
                            If tempw.CommandType(x3) = 4 Then ' refresh window
                                ' Refresh code 29 rebuilds the window in the wup slot and returns
                                ' at once with flag True.
                                If tempw.CommandData(x3) = 29 And wup > -1 Then ' refresh order
                                    WindowList(GetNr(wup)).DoRefresh()
                                    WindowFlag(GetNr(wup)) = True
                                    ScreenReturn.flag = True
                                    Return ScreenReturn
                                End If
                            End If
                        Next
                    End If
                    ' Keeps a True already set by a hot-spot change instead of letting the
                    ' window's False overwrite it.
                    If ScreenReturn.flag = False Then ScreenReturn.flag = tempw.Flag
                    Return ScreenReturn
                End If
            Next
            ' The pointer is outside every window, so any remaining overlay is cleared and a
            ' redraw is requested.
            If LastOverlayWindow > 0 Then
                ClearOverlaySpecificWindow(LastOverlayWindow)
                ScreenReturn.flag = True
            End If
            Return ScreenReturn
        Else
            Return ScreenReturn
        End If
    End Function
    ''' <summary>
    ''' Sends the key to every window with False as the second argument and applies their commands
    ''' the same way HandleMouseClick does. Any screen switch or popup command ends the pass early.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim x2, x3 As Integer
        Dim tempw As New WindowReturnClass
        Dim ScreenReturn As New ScreenReturnClass
        If WindowCounter > -1 Then
            ' The For bound is read once at loop start, so adding or removing windows during the
            ' loop does not change how many indices are visited.
            For x2 = 0 To WindowCounter
                tempw = WindowList(x2).HandleKeyPress(nr, False)
                ' As in the timer, a window's redraw flag is only raised here, never cleared.
                If WindowFlag(x2) = False Then
                    WindowFlag(x2) = tempw.Flag
                End If
                ' Once any window reports a change, the screen flag stays True.
                If ScreenReturn.flag = False Then ScreenReturn.flag = tempw.Flag
                If tempw.Counter > -1 Then
                    For x3 = 0 To tempw.Counter
                        If tempw.CommandType(x3) = 3 Then ' switch to other Screen
                            ScreenReturn.NewScreen = tempw.CommandData(x3)
                            Return ScreenReturn
                        ElseIf tempw.CommandType(x3) = 5 Then 'open popupmessagewindow
                            ScreenReturn.OpenPopUp = True
                            ScreenReturn.NewScreen = tempw.CommandData(x3)
                            Return ScreenReturn
                        ElseIf tempw.CommandType(x3) = 6 Then 'close popupmessgaewindow
                            ScreenReturn.ClosePopUp = True
                            ScreenReturn.NewScreen = 0
                            Return ScreenReturn
                        ElseIf tempw.CommandType(x3) = 1 Then  'close window
                            If tempw.CommandData(x3) = 4 Or tempw.CommandData(x3) = 3 Then
                                If Wmiddle > -1 Then
                                    RemoveWindow(Wmiddle)
                                    Wmiddle = -1
                                End If
                            End If
                            If tempw.CommandData(x3) = 2 Then
                                If wleft > -1 Then
                                    RemoveWindow(wleft)
                                    wleft = -1
                                End If
                            End If
                            If tempw.CommandData(x3) = 5 Then
                                If wdown > -1 Then
                                    RemoveWindow(wdown)
                                    wdown = -1
                                End If
                            End If
                            If tempw.CommandData(x3) = 13 Then
                                If WEditMenu > -1 Then
                                    RemoveWindow(WEditMenu)
                                    WEditMenu = -1
                                End If
                            End If

                            If tempw.CommandData(x3) = 7 Then
                                If worder > -1 Then
                                    RemoveWindow(worder)
                                    worder = -1
                                End If
                            End If
                        ElseIf tempw.CommandType(x3) = 4 Then ' refresh window
                            If tempw.CommandData(x3) = 94 And WEditMenu > -1 Then ' refresh editmenu
                                WindowList(GetNr(WEditMenu)).DoRefresh()
                                WindowFlag(GetNr(WEditMenu)) = True
                            End If
                            If (tempw.CommandData(x3) = 20 Or tempw.CommandData(x3) = 69) And Wmiddle > -1 Then 'refresh
                                WindowList(GetNr(Wmiddle)).DoRefresh()
                                WindowFlag(GetNr(Wmiddle)) = True
                            End If
                            If tempw.CommandData(x3) = 12 And wdown > -1 Then 'refresh
                                WindowList(GetNr(wdown)).DoRefresh()
                                WindowFlag(GetNr(wdown)) = True
                            End If
                        ElseIf tempw.CommandType(x3) = 2 Then
                            If tempw.CommandData(x3) = 94 Then 'add editmenu
                                WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(DRAWMOD.TGame, OwnBackground, 0, 0), 0, 0, Game.ScreenWidth, 50)
                            End If
                            If tempw.CommandData(x3) = 95 Then 'add dashboard
                                Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(DRAWMOD.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If
                            If tempw.CommandData(x3) = 100 Then 'add regimes
                                Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(DRAWMOD.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If
                            If tempw.CommandData(x3) = 101 Then 'add table
                                Wmiddle = AddWindow(New SimpleEditTableWindowClass(DRAWMOD.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If
                            If tempw.CommandData(x3) = 96 Then 'add library
                                Wmiddle = AddWindow(New SimpleLibraryWindowClass(DRAWMOD.TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If
                            If tempw.CommandData(x3) = 98 Then 'add map to edit window
                                Wmiddle = AddWindow(New SimpleEditMapWindowClass(DRAWMOD.TGame), 0, 50, Game.ScreenWidth, 300)
                            End If
                            If tempw.CommandData(x3) = 12 Then 'add bigmapwindow
                                wdown = AddWindow(New MapWindowClass(DRAWMOD.TGame, 350, 0, -2), 0, 350, Game.ScreenWidth, Game.ScreenHeight - 350)
                            End If
                            If tempw.CommandData(x3) = 99 Then 'add unit
                                Wmiddle = AddWindow(New SimpleEditUnitWindowClass(DRAWMOD.TGame), 0, 50, Game.ScreenWidth, 300)
                            End If
                        End If
                    Next
                End If
            Next
            ' Reports True after a full pass whatever the windows returned, so every key press
            ' triggers a redraw while at least one window exists.
            ScreenReturn.flag = True
            Return ScreenReturn
        Else
            ' With no windows there is nothing to redraw.
            ScreenReturn.flag = False
            Return ScreenReturn
        End If
    End Function

End Class
