''' <summary>
''' ScreenReturnClass is the result every event handler here hands back: a target screen or popup
''' number, open and close popup requests, and a flag passed up from the child windows.
''' SS_ScreenClass is an editor screen made of a 50-pixel options strip across the top and a main
''' area filling the rest. It routes timer, click, mouse-move and key events to its child windows
''' and turns the commands they return into that result. Window handles come from AddWindow, and a
''' handle of -1 is treated as "no window". Commands can remove, refresh or rebuild those windows,
''' so the handle fields stay in step with the base class's window list.
''' </summary>
Public Class ScreenReturnClass
    ''' <summary>
    ''' Holds the screen to switch to, or the popup number when OpenPopUp is set; close-popup
    ''' results set it to 0.
    ''' </summary>
    Public NewScreen As Integer
    Public flag As Boolean
    Public OpenPopUp As Boolean
    Public ClosePopUp As Boolean

End Class

Public Class SS_ScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' Handle of the top options strip; set to -1 once removed by command 1/13 and reassigned when
    ''' command 2/94 re-adds it.
    ''' </summary>
    Dim WEditMenu As Integer


    ''' <summary>
    ''' Handle of whichever window currently fills the area below y=50; command type 2 can put one
    ''' of several window classes in this slot.
    ''' </summary>
    Dim Wmiddle As Integer


    Dim wdown As Integer
    Dim wleft As Integer
    Dim worder As Integer


    ''' <summary>
    ''' Set to -1 in the constructor, so the mouse-move refresh for command 4/29 does nothing unless
    ''' this field later holds a real handle.
    ''' </summary>
    Dim wup As Integer
    ''' <summary>
    ''' Left margin that centres a 1024-pixel-wide layout, e.g. a 1280 screen width gives
    ''' (1280-1024)/2 = 128.
    ''' </summary>
    Dim OffSetX As Integer

    Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND3BRADATRO, tformref)

        Dim t As Integer

        t = (Game.ScreenWidth - 1024) / 2
        OffSetX = t
        AllowRightMouse = True

        ' Set before the windows are created, so that they are built with this edit state already
        ' in place.
        Game.EditObj.SimpleEditWindow = 95
        WEditMenu = AddWindow(New SSEditOptionsWindowClass(tgame, OwnBackground, 0, 0), 0, 0, Game.ScreenWidth, 50)
        Wmiddle = AddWindow(New SSMapDashboardWindowClass(tgame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
        wup = -1

    End Sub
    ''' <summary>
    ''' Polls windows from the last added to the first, so the top of the stack is asked first; the
    ''' first popup command ends the poll and is returned at once.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim res As New ScreenReturnClass
        Dim WR As WindowReturnClass
        Dim t As Integer
        Dim i As Integer


        If WindowCounter > -1 Then
            For t = WindowCounter To 0 Step -1
                WR = WindowList(t).handleTimer
                ' Only sets a window's flag and never clears it, so a redraw already pending from
                ' an earlier event survives a quiet tick.
                If WindowFlag(t) = False And WR.Flag = True Then WindowFlag(t) = WR.Flag

                If WR.Flag = True Then
                    If WR.Counter > -1 Then
                        For i = 0 To WR.Counter
                            If WR.CommandType(i) = 5 Then
                                res.OpenPopUp = True
                                res.NewScreen = WR.CommandData(i)
                                Return res
                            End If
                            If WR.CommandType(i) = 6 Then
                                res.ClosePopUp = True
                                res.NewScreen = 0
                                Return res
                            End If
                        Next
                    End If


                    If WR.Flag = True Then res.flag = WR.Flag
                End If

            Next
            Return res
        Else
            Return res
        End If

    End Function
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim i As Integer
        Dim t As Integer
        Dim WR As WindowReturnClass
        Dim res As New ScreenReturnClass

        ' Hit boxes for the minimize and close buttons sit at the right edge, 24 pixels wide and
        ' above y=25; with width 1024, minimize covers x 973 to 995 (bounds exclusive).
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            ' On Yes, the edited data is replaced with a fresh 25x25 DataClass and the edit state
            ' is reloaded from editobj.txt before leaving to screen 1, or to 12 when ModIntroType
            ' is nonzero; on No, the click falls through to the windows.
            If MsgBox("Are you sure you want to exit the editor?", MsgBoxStyle.YesNo, "Decisive Campaigns : Ardennes") = MsgBoxResult.Yes Then
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True
                If Game.ModIntroType = 0 Then res.NewScreen = 1 Else res.NewScreen = 12
                Return res
            End If
        End If


        If WindowCounter > -1 Then

            ' The first window in list order whose open rectangle contains the point gets the
            ' click, with coordinates made relative to that window; no other window sees it.
            For t = 0 To WindowCounter
                If x > WindowX(t) And x < WindowX(t) + WindowW(t) Then
                    If y > WindowY(t) And y < WindowY(t) + WindowH(t) Then
                        WR = WindowList(t).HandleMouseClick(x - WindowX(t), y - WindowY(t), b)
                        WindowFlag(t) = WR.Flag
                        ' Command types 3 (switch screen), 5 (open popup) and 6 (close popup)
                        ' return at once, so any later commands in the same list are skipped.
                        If WR.Counter > -1 Then
                            For i = 0 To WR.Counter
                                If WR.CommandType(i) = 3 Then
                                    res.NewScreen = WR.CommandData(i)
                                    Return res
                                End If
                                If WR.CommandType(i) = 5 Then
                                    res.OpenPopUp = True
                                    res.NewScreen = WR.CommandData(i)
                                    Return res
                                End If
                                If WR.CommandType(i) = 6 Then
                                    res.ClosePopUp = True
                                    res.NewScreen = 0
                                    Return res
                                End If
                                If WR.CommandType(i) = 1 Then
                                    ' Data codes 3 and 4 both clear the main area.
                                    If WR.CommandData(i) = 4 Or WR.CommandData(i) = 3 Then
                                        If Wmiddle > -1 Then
                                            RemoveWindow(Wmiddle) : Wmiddle = -1
                                        End If
                                    End If
                                    If WR.CommandData(i) = 2 Then
                                        If wleft > -1 Then
                                            RemoveWindow(wleft) : wleft = -1
                                        End If

                                    End If
                                    If WR.CommandData(i) = 5 Then
                                        If wdown > -1 Then
                                            RemoveWindow(wdown) : wdown = -1
                                        End If
                                    End If


                                    If WR.CommandData(i) = 13 Then
                                        If WEditMenu > -1 Then
                                            RemoveWindow(WEditMenu) : WEditMenu = -1
                                        End If
                                    End If
                                    If WR.CommandData(i) = 7 Then
                                        If worder > -1 Then
                                            RemoveWindow(worder) : worder = -1
                                        End If

                                    End If

                                End If
                                If WR.CommandType(i) = 4 Then

                                    ' GetNr turns a handle into a list index; setting WindowFlag
                                    ' makes the refreshed window redraw.
                                    If WR.CommandData(i) = 94 And WEditMenu > -1 Then Me.WindowList(GetNr(WEditMenu)).DoRefresh() : WindowFlag(GetNr(WEditMenu)) = True
                                    If (WR.CommandData(i) = 20 Or WR.CommandData(i) = 69) And Wmiddle > -1 Then Me.WindowList(GetNr(Wmiddle)).DoRefresh() : WindowFlag(GetNr(Wmiddle)) = True
                                    If WR.CommandData(i) = 12 And Wmiddle > -1 Then Me.WindowList(GetNr(Wmiddle)).DoRefresh() : WindowFlag(GetNr(Wmiddle)) = True


                                End If
                                If WR.CommandType(i) = 2 Then
                                    ' New windows take the same rectangles the constructor used,
                                    ' so a rebuilt strip or main area lines up with the original
                                    ' layout.
                                    If WR.CommandData(i) = 94 Then WEditMenu = AddWindow(New SSEditOptionsWindowClass(TGame, OwnBackground, 0, 0), 0, 0, Game.ScreenWidth, 50)
                                    If WR.CommandData(i) = 95 Then Wmiddle = AddWindow(New SSMapDashboardWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                    If WR.CommandData(i) = 122 Then Wmiddle = AddWindow(New SSEventPicsClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                    If WR.CommandData(i) = 123 Then Wmiddle = AddWindow(New SSSmallGfxClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                    If WR.CommandData(i) = 101 Then Wmiddle = AddWindow(New SimpleEditTableWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)

                                End If

                            Next
                        End If
                        ' Only reached when no command returned early; the result carries the
                        ' clicked window's flag.
                        res.flag = WR.Flag
                        Return res
                    End If
                End If
            Next
            ' The click hit no window, so nothing needs redrawing.
            res.flag = False
            Return res
        Else
            Return res
        End If
    End Function
    ''' <summary>
    ''' Tracks hover over the minimize and close buttons; res.flag is set only when the hover state
    ''' changes, which avoids a redraw on every move.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim t As Integer
        Dim i As Integer
        Dim WR As WindowReturnClass
        Dim res As New ScreenReturnClass

        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            If doMinimize = False Then
                doMinimize = True
                res.flag = True
            End If
        Else
            If doMinimize = True Then
                doMinimize = False
                res.flag = True
            End If
        End If

        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If doQuit = False Then
                doQuit = True
                res.flag = True
            End If
        Else
            If doQuit = True Then
                doQuit = False
                res.flag = True
            End If
        End If

        If WindowCounter > -1 Then

            For t = 0 To WindowCounter
                If x > WindowX(t) And x < WindowX(t) + WindowW(t) Then
                    If y > WindowY(t) And y < WindowY(t) + WindowH(t) Then
                        ' As with clicks, only the first window under the pointer is asked.
                        WR = WindowList(t).HandleMouseMove(x - WindowX(t), y - WindowY(t))
                        WindowFlag(t) = WR.Flag

                        ' LastOverlayWindow keeps the WindowID of the window that last drew an
                        ' overlay; moving onto a different window clears that overlay before the
                        ' new one is recorded.
                        If WR.Overlay Or LastOverlayWindow > 0 Then
                            If LastOverlayWindow > 0 And LastOverlayWindow <> WindowID(t) Then
                                ClearOverlaySpecificWindow(LastOverlayWindow)
                            End If
                            If WR.Overlay = True Then LastOverlayWindow = WindowID(t)
                        End If

                        If WR.Counter > -1 Then
                            For i = 0 To WR.Counter
                                If WR.CommandType(i) = 4 Then
                                    If WR.CommandData(i) = 29 And wup > -1 Then
                                        Me.WindowList(GetNr(wup)).DoRefresh()
                                        WindowFlag(GetNr(wup)) = True
                                        res.flag = True
                                        Return res
                                    End If
                                End If
                            Next
                        End If
                        ' Keeps a true flag from a hover change even when the window itself
                        ' reports no change.
                        If res.flag = False Then res.flag = WR.Flag
                        Return res
                    End If
                End If
            Next
            ' The pointer is over no window, so any remaining overlay is cleared and a redraw is
            ' requested.
            If LastOverlayWindow > 0 Then
                ClearOverlaySpecificWindow(LastOverlayWindow)
                res.flag = True
            End If
            Return res
        Else
            Return res
        End If
    End Function

    ''' <summary>
    ''' Every window gets each key, in list order, whether or not it has focus; returned commands
    ''' are not acted on.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim t As Integer
        Dim WR As New WindowReturnClass
        Dim res As New ScreenReturnClass

        If WindowCounter > -1 Then


            For t = 0 To WindowCounter

                WR = WindowList(t).HandleKeyPress(nr, False)
                If WindowFlag(t) = False Then WindowFlag(t) = WR.Flag
                If res.flag = False Then res.flag = WR.Flag

                If WR.Counter > -1 Then

                End If


            Next

            ' Whenever any window exists the result asks for a redraw, whatever the windows
            ' reported.
            res.flag = True
            Return res

        Else
            res.flag = False
            Return res
        End If

    End Function


End Class
