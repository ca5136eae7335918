''' <summary>
''' Hosts the simple editor screen. It starts with one full-screen window and then rebuilds its set
''' of child windows from the commands those windows return. Each input handler forwards the event,
''' then scans the returned command list. Types 3, 5 and 6 end handling at once by asking the host
''' to change screen or to open or close a popup. Type 1 removes the window held in a slot field,
''' type 2 adds one into a slot, and type 4 refreshes one. Slot fields hold handles from AddWindow,
''' -1 means empty, and GetNr maps a handle to its current list index.
''' </summary>
Public Class SimpleHisScreenClass
    Inherits ScreenClass
    ''' <summary>
    ''' Handle of the options strip at the top (y 0, 50 high), added by type 2 data 94, removed by
    ''' type 1 data 13 and refreshed by type 4 data 94.
    ''' </summary>
    Dim WEditMenu As Integer
    ''' <summary>
    ''' Handle of the main work window. The constructor fills it with the full-screen window; later
    ''' adds put a new window here at y 50.
    ''' </summary>
    Dim Wmiddle As Integer
    ''' <summary>
    ''' Handle of the lower map window that starts at y 350 (added by data 12, removed by data 5).
    ''' The value -1 means no such window.
    ''' </summary>
    Dim wdown As Integer
    Dim wleft As Integer
    Dim worder As Integer
    Dim wup As Integer
    ''' <summary>
    ''' Horizontal margin that centres a 1024-wide layout, e.g. screen width 1280 gives
    ''' (1280-1024)/2 = 128.
    ''' </summary>
    Dim OffSetX As Integer
    Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND3BRADATRO, tformref)
        Dim iOffsetX As Integer = (Game.ScreenWidth - (1024)) / 2
        OffSetX = iOffsetX
        AllowRightMouse = True
        ' Set on the shared editor object before the first window is constructed.
        Game.EditObj.SimpleEditWindow = 104
        ' -1 marks an empty slot. The remove and refresh branches test for it before touching a
        ' window.
        wdown = -1
        wup = -1
        ' The first window spans the whole screen and goes into the middle slot, so a type 1
        ' command with data 3 or 4 removes it.
        Wmiddle = AddWindow(New SimpleHisWindowClass(tgame), 0, 0, Game.ScreenWidth, Game.ScreenHeight)
    End Sub

    ''' <summary>
    ''' Gives every window its timer tick and passes on only redraw flags and popup requests. Screen
    ''' changes and window add/remove commands are not acted on here.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim rt As New ScreenReturnClass
        Dim w As WindowReturnClass
        Dim i As Integer
        Dim i2 As Integer
        If WindowCounter > -1 Then
            ' Walks the list from last to first, so a popup request from a later window wins over
            ' earlier ones in the same tick.
            For i = WindowCounter To 0 Step -1
                w = WindowList(i).handleTimer
                ' The redraw flag is only raised here, never cleared, so a redraw still pending
                ' from earlier input survives the tick.
                If WindowFlag(i) = False Then
                    If w.Flag = True Then
                        WindowFlag(i) = True
                    End If
                End If
                If w.Flag = True Then
                    If w.Counter > -1 Then
                        For i2 = 0 To w.Counter
                            ' Returning at once skips the timers of the windows not yet visited in
                            ' this tick.
                            If w.CommandType(i2) = 5 Then ' open popup
                                rt.OpenPopUp = True
                                rt.NewScreen = w.CommandData(i2)
                                Return rt
                            End If
                            If w.CommandType(i2) = 6 Then ' closepopup
                                rt.ClosePopUp = True
                                rt.NewScreen = 0
                                Return rt
                            End If
                        Next
                    End If
                    ' rt.flag only goes from False to True, so the screen redraws if any window
                    ' changed.
                    If w.Flag = True Then rt.flag = w.Flag
                End If
            Next
            Return rt
        Else
            Return rt
        End If

    End Function
    ''' <summary>
    ''' Checks the two title-bar buttons first, then sends the click to the first window whose
    ''' rectangle contains it and applies that window's commands.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim rt As New ScreenReturnClass
        Dim w As WindowReturnClass
        Dim i As Integer
        Dim i2 As Integer
        ' Minimize button, 24 px wide: with width 1024 it covers x 973 to 995 and y below 25.
        ' There is no return, so the click still goes on to the windows.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If

        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            ' On Yes, replaces the game data with a new DataClass and reloads editor settings from
            ' editobj.txt in the app folder. It then returns screen 1 or 12 depending on
            ' ModIntroType. On No, the click falls through to the windows.
            If MsgBox("Are you sure you want to exit the editor?", MsgBoxStyle.YesNo, "Decisive Campaigns : Ardennes") = MsgBoxResult.Yes Then
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True
                If Game.ModIntroType = 0 Then
                    rt.NewScreen = 1
                Else
                    rt.NewScreen = 12
                End If
                Return rt
            End If
        End If

        If WindowCounter > -1 Then
            For i = 0 To WindowCounter
                ' Strict comparisons mean a click exactly on a window edge hits no window. The
                ' loop stops at the first match in list order.
                If x > WindowX(i) And x < WindowX(i) + WindowW(i) And y > WindowY(i) And y < WindowY(i) + WindowH(i) Then

                    ' Coordinates become window-relative, e.g. a click at (100,120) in a window
                    ' placed at (0,50) arrives as (100,70).
                    w = WindowList(i).HandleMouseClick(x - WindowX(i), y - WindowY(i), b)
                    ' Unlike the timer, this overwrites the flag, so a window that reports no
                    ' change loses a pending redraw.
                    WindowFlag(i) = w.Flag
                    '1=remove,2=add
                    '3=changescreen
                    '4=refresh window
                    '5=generate popup
                    '6=close popup
                    If w.Counter > -1 Then
                        ' Commands run in list order. A 3, 5 or 6 returns at once, so removes and
                        ' adds listed before it have already been applied and those after it are
                        ' dropped.
                        For i2 = 0 To w.Counter
                            If w.CommandType(i2) = 3 Then ' changescreen
                                rt.NewScreen = w.CommandData(i2)
                                Return rt
                            End If
                            If w.CommandType(i2) = 5 Then ' openpopup
                                rt.OpenPopUp = True
                                rt.NewScreen = w.CommandData(i2)
                                Return rt
                            End If
                            If w.CommandType(i2) = 6 Then ' closepopup
                                rt.ClosePopUp = True
                                rt.NewScreen = 0
                                Return rt
                            End If
                            ' Data 3 and 4 both clear the middle slot, while 2, 5, 13 and 7 map to
                            ' the other slots. Unknown data values and already-empty slots are
                            ' ignored.
                            If w.CommandType(i2) = 1 Then
                                If w.CommandData(i2) = 4 Or w.CommandData(i2) = 3 Then
                                    If Wmiddle > -1 Then
                                        RemoveWindow(Wmiddle)
                                        Wmiddle = -1
                                    End If
                                End If
                                If w.CommandData(i2) = 2 Then
                                    If wleft > -1 Then
                                        RemoveWindow(wleft)
                                        wleft = -1
                                    End If
                                End If
                                If w.CommandData(i2) = 5 Then
                                    If wdown > -1 Then
                                        RemoveWindow(wdown)
                                        wdown = -1
                                    End If
                                End If
                                If w.CommandData(i2) = 13 Then
                                    If WEditMenu > -1 Then
                                        RemoveWindow(WEditMenu)
                                        WEditMenu = -1
                                    End If
                                End If
                                If w.CommandData(i2) = 7 Then
                                    If worder > -1 Then
                                        RemoveWindow(worder)
                                        worder = -1
                                    End If
                                End If
                            End If ' 1
                            ' GetNr is needed because the stored handle is not a list index, and
                            ' removals can shift positions in WindowList. The flag makes the
                            ' refreshed window redraw.
                            If w.CommandType(i2) = 4 Then
                                If w.CommandData(i2) = 94 And WEditMenu > -1 Then
                                    WindowList(GetNr(WEditMenu)).DoRefresh()
                                    WindowFlag(GetNr(WEditMenu)) = True
                                End If
                                If (w.CommandData(i2) = 20 Or w.CommandData(i2) = 69) And Wmiddle > -1 Then
                                    WindowList(GetNr(Wmiddle)).DoRefresh()
                                    WindowFlag(GetNr(Wmiddle)) = True
                                End If
                                If w.CommandData(i2) = 12 And wdown > -1 Then
                                    WindowList(GetNr(wdown)).DoRefresh()
                                    WindowFlag(GetNr(wdown)) = True
                                End If
                            End If
                            ' Each add stores the new handle in a slot. Data 95, 100, 101 and 96
                            ' fill y 50 down to the bottom. Data 98 and 99 take a 300-high band at
                            ' y 50, leaving room for the data 12 map from y 350 down; with height
                            ' 768 that map is 418 high.
                            If w.CommandType(i2) = 2 Then


                                If w.CommandData(i2) = 94 Then ' topmenu
                                    WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(TGame, OwnBackground, 0, 0), 0, 0, Game.ScreenWidth, 50)
                                End If
                                If w.CommandData(i2) = 95 Then 'dashboard
                                    Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If w.CommandData(i2) = 100 Then

                                    Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)

                                End If
                                If w.CommandData(i2) = 101 Then

                                    Wmiddle = AddWindow(New SimpleEditTableWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)

                                End If
                                If w.CommandData(i2) = 96 Then ' library

                                    Wmiddle = AddWindow(New SimpleLibraryWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                                End If
                                If w.CommandData(i2) = 98 Then 'Geographicalmap

                                    Wmiddle = AddWindow(New SimpleEditMapWindowClass(TGame), 0, 50, Game.ScreenWidth, 300)
                                End If
                                If w.CommandData(i2) = 99 Then

                                    Wmiddle = AddWindow(New SimpleEditUnitWindowClass(TGame), 0, 50, Game.ScreenWidth, 300)
                                End If
                                If w.CommandData(i2) = 12 Then 'Geographicalmap

                                    wdown = AddWindow(New MapWindowClass(TGame, 350, 0, -2), 0, 350, Game.ScreenWidth, Game.ScreenHeight - 350)
                                End If


                            End If
                        Next
                    End If
                    ' Only the window that was hit decides the returned redraw flag.
                    rt.flag = w.Flag
                    Return rt
                End If
            Next
            ' Reached when the click lands on no window, e.g. on an edge pixel or an uncovered
            ' area.
            rt.flag = False
            Return rt
        Else
            Return rt
        End If

    End Function
    ''' <summary>
    ''' Updates hover state of the title-bar buttons, forwards the move to the window under the
    ''' pointer, and manages which window owns the overlay.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim rt As New ScreenReturnClass
        Dim w As WindowReturnClass
        Dim i As Integer
        Dim i2 As Integer

        ' The flag is raised only when the hover state changes, so moving inside a button forces
        ' no repeated redraws.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            If doMinimize = False Then
                doMinimize = True
                rt.flag = True
            End If
        Else
            If doMinimize = True Then
                doMinimize = False
                rt.flag = True
            End If
        End If

        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If doQuit = False Then
                doQuit = True
                rt.flag = True
            End If
        Else
            If doQuit = True Then
                doQuit = False
                rt.flag = True
            End If
        End If

        If WindowCounter > -1 Then
            For i = 0 To WindowCounter
                If x > WindowX(i) And x < WindowX(i) + WindowW(i) And y > WindowY(i) And y < WindowY(i) + WindowH(i) Then
                    w = WindowList(i).HandleMouseMove(x - WindowX(i), y - WindowY(i))
                    WindowFlag(i) = w.Flag
                    ' The window that reports an overlay becomes the owner, stored by WindowID
                    ' rather than list index. An overlay left by a different window is cleared
                    ' first.
                    If w.Overlay Or LastOverlayWindow > 0 Then
                        If LastOverlayWindow > 0 And LastOverlayWindow <> WindowID(i) Then
                            ClearOverlaySpecificWindow(LastOverlayWindow)
                        End If
                        If w.Overlay Then LastOverlayWindow = WindowID(i)
                    End If


                    If w.Counter > -1 Then
                        For i2 = 0 To w.Counter
                            If w.CommandType(i2) = 4 Then
                                ' The only command honoured on mouse move is a refresh with data
                                ' 29 of the window in the wup slot, which needs wup to be other
                                ' than -1.
                                If w.CommandData(i2) = 29 And wup > -1 Then
                                    WindowList(GetNr(wup)).DoRefresh()
                                    WindowFlag(GetNr(wup)) = True
                                    rt.flag = True
                                    Return rt

                                End If
                            End If


                        Next
                    End If
                    ' Keeps a True set by a button hover change even when the window itself
                    ' reports no change.
                    If rt.flag = False Then rt.flag = w.Flag
                    Return rt
                End If
            Next
            ' With the pointer over no window, any overlay still shown is cleared and a redraw is
            ' requested.
            If LastOverlayWindow > 0 Then
                ClearOverlaySpecificWindow(LastOverlayWindow)
                rt.flag = True
            End If
            Return rt
        Else
            Return rt
        End If
    End Function
    ''' <summary>
    ''' Unlike the mouse handlers, every window gets the key, with no hit test. All of their
    ''' commands are applied in list order.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim wRT As New WindowReturnClass
        Dim rt As New ScreenReturnClass
        Dim i2 As Integer
        Dim i As Integer
        If WindowCounter > -1 Then


            For i = 0 To WindowCounter

                wRT = WindowList(i).HandleKeyPress(nr, False)
                ' A window's pending redraw flag is only raised here, never cleared.
                If WindowFlag(i) = False Then WindowFlag(i) = wRT.Flag
                If rt.flag = False Then rt.flag = wRT.Flag
                If wRT.Counter > -1 Then


                    ' Uses the same command table as HandleMouseClick. A 3, 5 or 6 from any window
                    ' returns at once and stops later windows from seeing the key.
                    For i2 = 0 To wRT.Counter
                        If wRT.CommandType(i2) = 3 Then 'change screen
                            rt.NewScreen = wRT.CommandData(i2)
                            Return rt
                        End If
                        If wRT.CommandType(i2) = 5 Then ' openpopup
                            rt.OpenPopUp = True
                            rt.NewScreen = wRT.CommandData(i2)
                            Return rt
                        End If
                        If wRT.CommandType(i2) = 6 Then ' closepopup
                            rt.ClosePopUp = True
                            rt.NewScreen = 0
                            Return rt
                        End If
                        If wRT.CommandType(i2) = 1 Then
                            If wRT.CommandData(i2) = 4 Or wRT.CommandData(i2) = 3 Then
                                If Wmiddle > -1 Then
                                    RemoveWindow(Wmiddle)
                                    Wmiddle = -1
                                End If
                            End If
                            If wRT.CommandData(i2) = 2 Then
                                If wleft > -1 Then
                                    RemoveWindow(wleft)
                                    wleft = -1
                                End If
                            End If
                            If wRT.CommandData(i2) = 5 Then
                                If wdown > -1 Then
                                    RemoveWindow(wdown)
                                    wdown = -1
                                End If
                            End If
                            If wRT.CommandData(i2) = 13 Then
                                If WEditMenu > -1 Then
                                    RemoveWindow(WEditMenu)
                                    WEditMenu = -1
                                End If
                            End If
                            If wRT.CommandData(i2) = 7 Then
                                If worder > -1 Then
                                    RemoveWindow(worder)
                                    worder = -1
                                End If
                            End If
                        End If ' 1
                        If wRT.CommandType(i2) = 4 Then
                            If wRT.CommandData(i2) = 94 And WEditMenu > -1 Then
                                WindowList(GetNr(WEditMenu)).DoRefresh()
                                WindowFlag(GetNr(WEditMenu)) = True
                            End If
                            If (wRT.CommandData(i2) = 20 Or wRT.CommandData(i2) = 69) And Wmiddle > -1 Then
                                WindowList(GetNr(Wmiddle)).DoRefresh()
                                WindowFlag(GetNr(Wmiddle)) = True
                            End If
                            If wRT.CommandData(i2) = 12 And wdown > -1 Then
                                WindowList(GetNr(wdown)).DoRefresh()
                                WindowFlag(GetNr(wdown)) = True
                            End If
                        End If
                        ' Adds the same windows, at the same positions, as the type 2 branch of
                        ' HandleMouseClick.
                        If wRT.CommandType(i2) = 2 Then
                            If wRT.CommandData(i2) = 94 Then
                                WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(TGame, OwnBackground, 0, 0), 0, 0, Game.ScreenWidth, 50)
                            End If
                            If wRT.CommandData(i2) = 95 Then
                                Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If

                            If wRT.CommandData(i2) = 100 Then

                                Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)

                            End If

                            If wRT.CommandData(i2) = 101 Then

                                Wmiddle = AddWindow(New SimpleEditTableWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)

                            End If
                            If wRT.CommandData(i2) = 96 Then
                                Wmiddle = AddWindow(New SimpleLibraryWindowClass(TGame), 0, 50, Game.ScreenWidth, Game.ScreenHeight - 50)
                            End If

                            If wRT.CommandData(i2) = 98 Then ' simple map

                                Wmiddle = AddWindow(New SimpleEditMapWindowClass(TGame), 0, 50, Game.ScreenWidth, 300)
                            End If
                            If wRT.CommandData(i2) = 12 Then ' simple map

                                wdown = AddWindow(New MapWindowClass(TGame, 350, 0, -2), 0, 350, Game.ScreenWidth, Game.ScreenHeight - 350)
                            End If
                            If wRT.CommandData(i2) = 99 Then ' simple unit
                                Wmiddle = AddWindow(New SimpleEditUnitWindowClass(TGame), 0, 50, Game.ScreenWidth, 300)
                            End If
                        End If
                    Next
                End If
            Next

            ' Whenever at least one window exists, a redraw is requested, whatever the windows
            ' reported.
            rt.flag = True
            Return rt
        Else
            ' With no windows there is nothing to redraw.
            rt.flag = False
            Return rt
        End If


    End Function
End Class
