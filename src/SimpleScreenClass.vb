''' <summary>
''' Two editor screens each host a set of child windows and route timer, mouse and key input to
''' them. Each window hands back a list of commands, and the screen turns those into screen
''' switches, popups, and adding, removing or refreshing the windows whose ids it keeps. A command
''' list is read in order, and a screen switch (type 3), popup open (5) or popup close (6) returns
''' at once, so commands earlier in the list have already run and later ones are dropped. Removal
''' (type 1) sets a slot field to -1, and creation (type 2) stores what AddWindow returned. The
''' layout is fixed: a 50-pixel options strip at the top, a main area below it, and for some editors
''' a map window from y=350 down, with two title-bar buttons in the top-right corner.
''' </summary>
Public Class SimpleOfficerScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' Id of the top options strip as returned by AddWindow. Removal sets it to -1, and the refresh
    ''' and remove branches act on it only while it is above -1.
    ''' </summary>
    Dim WEditMenu As Integer

    ''' <summary>
    ''' Ids of the main area, the lower map window, and the left and order slots. Each is set to -1
    ''' when its window is removed, and every remove or refresh branch tests for that before
    ''' touching the window list.
    ''' </summary>
    Dim Wmiddle As Integer, wdown As Integer, wleft As Integer, worder As Integer
    ''' <summary>
    ''' Set to -1 in the constructor and read only by the mouse-move refresh for command data 29.
    ''' </summary>
    Dim wup As Integer
    Dim OffSetX As Integer
    ''' <summary>
    ''' Builds the screen on the game's background with one window covering the whole screen. The
    ''' other slots are filled later by type-2 commands that this window returns.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND3BRADATRO, tformref)
        OffSetX = (ScreenWidth - 1024) / 2
        AllowRightMouse = True
        ' The map screen below stores 107 here instead, so this shared value tells which of the
        ' two screens was built last.
        EditObj.SimpleEditWindow = 105

        ' The window spans the full screen from (0,0), so almost every mouse event inside the
        ' screen lands in it; only points on its exact edges miss, because the hit test is
        ' exclusive.
        Wmiddle = AddWindow(New SimpleOfficerWindowClass(tgame), 0, 0, ScreenWidth, ScreenHeight)
        ' -1 marks these slots as empty, so their refresh and remove branches do nothing until a
        ' window is created in them.
        wdown = -1
        wup = -1

    End Sub

    ''' <summary>
    ''' Gives each window a timer tick, walking from the last window to the first, and reports
    ''' whether any of them wants a redraw. Only popup commands are acted on here; any other command
    ''' type a window returns from its timer is ignored.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim znr As Integer
        Dim tret As New ScreenReturnClass

        If WindowCounter > -1 Then
            For znr = WindowCounter To 0 Step -1
                Dim wret As WindowReturnClass
                wret = WindowList(znr).handleTimer
                ' The stored flag is only raised here, never lowered, so a redraw already pending
                ' from an earlier event is not lost when this tick reports none.
                If WindowFlag(znr) = False And wret.Flag = True Then WindowFlag(znr) = wret.Flag


                ' Commands are looked at only when the window also set its flag; a window
                ' reporting Flag False has its commands skipped on this tick.
                If wret.Flag = True Then


                    If wret.Counter > -1 Then
                        For k2 As Integer = 0 To wret.Counter
                            ' Type 5 opens a popup on the screen numbered by CommandData. Because
                            ' the walk runs backwards, the lower-indexed windows not yet visited
                            ' get no tick this time.
                            If wret.CommandType(k2) = 5 Then
                                tret.OpenPopUp = True
                                tret.NewScreen = wret.CommandData(k2)


                                Return tret
                            ElseIf wret.CommandType(k2) = 6 Then
                                ' Type 6 closes the popup and zeroes NewScreen, and likewise ends
                                ' the tick early.
                                tret.ClosePopUp = True
                                tret.NewScreen = 0
                                Return tret
                            End If
                        Next
                    End If

                    ' This works as a logical OR over the windows ticked so far: flags False,
                    ' True, False give True, and nothing here sets it back to False.
                    If wret.Flag = True Then tret.flag = wret.Flag

                End If
            Next

            Return tret
        Else
            ' With no windows the fresh ScreenReturnClass is returned with its default values.
            Return tret
        End If


    End Function
    ''' <summary>
    ''' Checks the two title-bar buttons first. It then passes the click, in that window's own
    ''' coordinates, to the first window in list order whose rectangle contains the point, and runs
    ''' that window's command list.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim znr As Integer, k2 As Integer

        Dim tret As New ScreenReturnClass
        ' The minimize zone is x strictly between ScreenWidth-52 and ScreenWidth-28 with y below
        ' 25; at width 1024 that is x 973 to 995. Minimizing does not return, so the same click
        ' also goes on to the window beneath it.
        If (x > ScreenWidth - 52) And (x < ScreenWidth - 28) And (y < 25) Then FormRef.WindowState = FormWindowState.Minimized
        ' The quit zone at width 1024 is x 997 to 1019. The column x=996 belongs to neither
        ' button.
        If (x > ScreenWidth - 28) And (x < ScreenWidth - 4) And (y < 25) Then
            ' Answering No falls through to the normal window dispatch with the same click.
            If MsgBox("Are you sure you want to exit the editor?", vbYesNo, "Decisive Campaigns : Ardennes") = vbYes Then
                ' On leaving, the module-level scenario data is replaced with a new DataClass and
                ' the edit object is rebuilt from editobj.txt in the application folder, so the
                ' editor's working state is not carried into the next screen.
                Data = New DataClass(25, 25, False)
                EditObj = New WindowsApplication1.EditClass(AppPath + "editobj.txt")
                EditObj.ShowInitialMenu = True
                ' The target screen depends on ModIntroType: 0 gives screen 1, and any other value
                ' gives screen 12.
                If ModIntroType = 0 Then
                    tret.NewScreen = 1
                Else
                    tret.NewScreen = 12
                End If


                Return tret
            End If
        End If
        If (WindowCounter > -1) Then
            For znr = 0 To WindowCounter

                ' Bounds are exclusive on every side. A window at y=50 with height 718 takes y
                ' from 51 to 767, so a click exactly on y=50 is not sent to it.
                If (x > WindowX(znr) And x < WindowX(znr) + WindowW(znr)) AndAlso (y > WindowY(znr) And y < WindowY(znr) + WindowH(znr)) Then

                    ' The point is shifted into window coordinates. For example, (200,120) on a
                    ' window placed at (0,50) arrives as (200,70).
                    Dim wret As WindowReturnClass = WindowList(znr).HandleMouseClick(x - WindowX(znr), y - WindowY(znr), b)   'werte aanpassen als volgorde wordt omgekerd!!
                    ' Unlike the timer and key handlers, the hit window's flag replaces the stored
                    ' one rather than only raising it.
                    WindowFlag(znr) = wret.Flag
                    If wret.Counter > -1 Then

                        For k2 = 0 To wret.Counter
                            ' Type 3 switches to the screen numbered by CommandData, leaving any
                            ' commands after it in the list unrun.
                            If wret.CommandType(k2) = 3 Then

                                tret.NewScreen = wret.CommandData(k2)


                                Return tret
                            ElseIf wret.CommandType(k2) = 5 Then
                                tret.OpenPopUp = True
                                tret.NewScreen = wret.CommandData(k2)

                                Return tret
                            ElseIf wret.CommandType(k2) = 6 Then
                                tret.ClosePopUp = True
                                tret.NewScreen = 0
                                Return tret
                            ElseIf wret.CommandType(k2) = 1 Then
                                ' Type 1 removes windows by slot: data 3 or 4 clears the main
                                ' area, 2 the left slot, 5 the lower map, 13 the options strip and
                                ' 7 the order slot. Each removal sets its id to -1 so later
                                ' refresh commands pass over it.
                                If wret.CommandData(k2) = 4 Or wret.CommandData(k2) = 3 Then
                                    If Wmiddle > -1 Then
                                        RemoveWindow(Wmiddle)
                                        Wmiddle = -1
                                    End If

                                End If
                                If wret.CommandData(k2) = 2 Then
                                    If wleft > -1 Then
                                        RemoveWindow(wleft)
                                        wleft = -1
                                    End If

                                End If
                                If wret.CommandData(k2) = 5 Then
                                    If wdown > -1 Then
                                        RemoveWindow(wdown)
                                        wdown = -1
                                    End If

                                End If

                                If wret.CommandData(k2) = 13 Then
                                    If WEditMenu > -1 Then
                                        RemoveWindow(WEditMenu)
                                        WEditMenu = -1
                                    End If

                                End If
                                If wret.CommandData(k2) = 7 Then
                                    If worder > -1 Then
                                        RemoveWindow(worder)
                                        worder = -1
                                    End If

                                End If
                            ElseIf wret.CommandType(k2) = 4 Then   'updatewindow
                                ' Type 4 refreshes an existing window: data 94 the options strip,
                                ' 20 or 69 the main area, and 12 the lower map. The stored value
                                ' is the id AddWindow returned, so it goes through GetNr to find
                                ' the WindowList position, and the flag is set so the window is
                                ' redrawn.
                                If wret.CommandData(k2) = 94 And WEditMenu > -1 Then
                                    WindowList(GetNr(WEditMenu)).DoRefresh()
                                    WindowFlag(GetNr(WEditMenu)) = True
                                End If

                                If (wret.CommandData(k2) = 20 Or wret.CommandData(k2) = 69) And Wmiddle > -1 Then
                                    WindowList(GetNr(Wmiddle)).DoRefresh()
                                    WindowFlag(GetNr(Wmiddle)) = True
                                End If
                                If wret.CommandData(k2) = 12 And wdown > -1 Then
                                    WindowList(GetNr(wdown)).DoRefresh()
                                    WindowFlag(GetNr(wdown)) = True
                                End If
                            ElseIf wret.CommandType(k2) = 2 Then
                                ' Type 2 creates windows. Data 94 builds the options strip across
                                ' the top 50 pixels using this screen's own background.
                                If wret.CommandData(k2) = 94 Then WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(DrawMod.TGame, ownBackground, 0, 0), 0, 0, ScreenWidth, 50)
                                ' Data 95, 100, 101 and 96 fill the main area from y=50 to the
                                ' bottom; with ScreenHeight 768 that area is 718 pixels high.
                                If wret.CommandData(k2) = 95 Then Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                                If wret.CommandData(k2) = 100 Then Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                                If wret.CommandData(k2) = 101 Then Wmiddle = AddWindow(New SimpleEditTableWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)

                                If wret.CommandData(k2) = 96 Then Wmiddle = AddWindow(New SimpleLibraryWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                                ' Data 98 and 99 make the main area only 300 pixels high, ending
                                ' at y=350, where the lower map window from data 12 begins.
                                If wret.CommandData(k2) = 98 Then Wmiddle = AddWindow(New SimpleEditMapWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, 300)
                                If wret.CommandData(k2) = 99 Then Wmiddle = AddWindow(New SimpleEditUnitWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, 300)

                                If wret.CommandData(k2) = 12 Then
                                    ' The map window runs from y=350 to the bottom, so with
                                    ' ScreenHeight 768 it is 418 pixels high. The arguments 350, 0
                                    ' and -2 are passed to MapWindowClass as they stand.
                                    wdown = AddWindow(New MapWindowClass(DrawMod.TGame, 350, 0, -2), 0, 350, screenwidth, screenheight - 350)

                                End If
                            End If
                        Next
                    End If
                    ' Reached only when no command returned early; the screen's flag then mirrors
                    ' the hit window's flag.
                    tret.flag = wret.Flag


                    ' Returns after the first window that contains the point, so a later window
                    ' overlapping it never sees this click.
                    Return tret
                End If
            Next

            ' A click that lands in no window asks for no redraw.
            tret.flag = False
            Return tret
        Else
            Return tret
        End If

    End Function
    ''' <summary>
    ''' Tracks hover over the two title-bar buttons, asking for a redraw only when that hover state
    ''' changes. It then forwards the move to the first window containing the point and keeps track
    ''' of which window owns the overlay.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim znr As Integer, k2 As Integer

        Dim tret As New ScreenReturnClass
        ' doMinimize is set on entering the zone and cleared on leaving it. A move that stays
        ' inside or stays outside changes nothing, so continued movement does not trigger repeated
        ' redraws.
        If (x > ScreenWidth - 52) And (x < ScreenWidth - 28) And (y < 25) Then
            If doMinimize = False Then
                doMinimize = True
                tret.flag = True
            End If

        ElseIf doMinimize = True Then
            doMinimize = False
            tret.flag = True
        End If
        ' The same enter and leave tracking applies to doQuit over the quit zone.
        If (x > ScreenWidth - 28) And (x < ScreenWidth - 4) And (y < 25) Then

            If doQuit = False Then
                doQuit = True
                tret.flag = True
            End If


        ElseIf doQuit = True Then
            doQuit = False
            tret.flag = True
        End If


        If (WindowCounter > -1) Then
            For znr = 0 To WindowCounter
                ' Uses the same exclusive bounds and first-hit order as the click handler.
                If (x > WindowX(znr) And x < WindowX(znr) + WindowW(znr)) AndAlso (y > WindowY(znr) And y < WindowY(znr) + WindowH(znr)) Then

                    Dim wret As WindowReturnClass

                    wret = WindowList(znr).HandleMouseMove(x - WindowX(znr), y - WindowY(znr))   'werte aanpassen als volgorde wordt omgekerd!!
                    WindowFlag(znr) = wret.Flag
                    ' LastOverlayWindow holds the WindowID of the window whose overlay was last
                    ' shown, and 0 or less when there is none. Moving onto a different window
                    ' clears the old overlay. If the window now under the mouse reports no
                    ' overlay, this method leaves the old id stored.
                    If wret.Overlay Or LastOverlayWindow > 0 Then
                        If LastOverlayWindow > 0 And Not LastOverlayWindow = WindowID(znr) Then ClearOverlaySpecificWindow(LastOverlayWindow)
                        If wret.Overlay Then LastOverlayWindow = WindowID(znr)

                    End If

                    If wret.Counter > -1 Then


                        For k2 = 0 To wret.Counter


                            ' The only command acted on during a move is type 4 with data 29,
                            ' which refreshes the window in the wup slot and returns at once; all
                            ' other commands are ignored.
                            If (wret.CommandType(k2) = 4) AndAlso (wret.CommandData(k2) = 29) AndAlso wup > -1 Then
                                WindowList(GetNr(wup)).DoRefresh()
                                WindowFlag(GetNr(wup)) = True
                                tret.flag = True

                                Return tret
                            End If

                        Next
                    End If
                    ' A redraw already requested by a hover change on a title-bar button is kept
                    ' even if the window reports none.
                    If tret.flag = False Then tret.flag = wret.Flag


                    Return tret
                End If
            Next
            ' When the mouse is over no window, any overlay still shown is cleared and a redraw is
            ' requested.
            If LastOverlayWindow > 0 Then
                ClearOverlaySpecificWindow(LastOverlayWindow)
                tret.flag = True
            End If

            Return tret
        Else
            Return tret
        End If
    End Function
    ''' <summary>
    ''' Unlike clicks, a key goes to every window from first to last with no position test, and
    ''' False is passed as the second argument each time. Each window's commands are then run as for
    ''' a click.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass

        Dim znr As Integer, k2 As Integer
        Dim wret As New WindowReturnClass
        Dim tret As New ScreenReturnClass
        If WindowCounter > -1 Then

            ' VB evaluates the loop end only once, so a window created by a command during this
            ' pass does not receive this key.
            For znr = 0 To WindowCounter
                wret = WindowList(znr).HandleKeyPress(nr, False)
                ' The stored flag is only raised here, as in the timer handler.
                If WindowFlag(znr) = False Then WindowFlag(znr) = wret.Flag
                ' This accumulates an OR of the windows' flags, but the result is forced to True
                ' at the end whenever the loop completes.
                If tret.flag = False Then tret.flag = wret.Flag
                If wret.Counter > -1 Then
                    For k2 = 0 To wret.Counter

                        ' Command handling matches the click handler; a type 3, 5 or 6 returns
                        ' before the remaining windows receive the key.
                        If wret.CommandType(k2) = 3 Then

                            tret.NewScreen = wret.CommandData(k2)


                            Return tret
                        ElseIf wret.CommandType(k2) = 5 Then
                            tret.OpenPopUp = True
                            tret.NewScreen = wret.CommandData(k2)

                            Return tret
                        ElseIf wret.CommandType(k2) = 6 Then
                            tret.ClosePopUp = True
                            tret.NewScreen = 0
                            Return tret
                        ElseIf wret.CommandType(k2) = 1 Then
                            If wret.CommandData(k2) = 4 Or wret.CommandData(k2) = 3 Then
                                If Wmiddle > -1 Then
                                    RemoveWindow(Wmiddle)
                                    Wmiddle = -1
                                End If

                            End If
                            If wret.CommandData(k2) = 2 Then
                                If wleft > -1 Then
                                    RemoveWindow(wleft)
                                    wleft = -1
                                End If

                            End If
                            If wret.CommandData(k2) = 5 Then
                                If wdown > -1 Then
                                    RemoveWindow(wdown)
                                    wdown = -1
                                End If

                            End If

                            If wret.CommandData(k2) = 13 Then
                                If WEditMenu > -1 Then
                                    RemoveWindow(WEditMenu)
                                    WEditMenu = -1
                                End If

                            End If
                            If wret.CommandData(k2) = 7 Then
                                If worder > -1 Then
                                    RemoveWindow(worder)
                                    worder = -1
                                End If

                            End If
                        ElseIf wret.CommandType(k2) = 4 Then   'updatewindow
                            If wret.CommandData(k2) = 94 And WEditMenu > -1 Then
                                WindowList(GetNr(WEditMenu)).DoRefresh()
                                WindowFlag(GetNr(WEditMenu)) = True
                            End If

                            If (wret.CommandData(k2) = 20 Or wret.CommandData(k2) = 69) And Wmiddle > -1 Then
                                WindowList(GetNr(Wmiddle)).DoRefresh()
                                WindowFlag(GetNr(Wmiddle)) = True
                            End If
                            If wret.CommandData(k2) = 12 And wdown > -1 Then
                                WindowList(GetNr(wdown)).DoRefresh()
                                WindowFlag(GetNr(wdown)) = True
                            End If
                        ElseIf wret.CommandType(k2) = 2 Then
                            ' The creation codes match the click handler: 94 for the top strip,
                            ' 95, 100, 101 and 96 for the full main area, 98 and 99 for a
                            ' 300-pixel main area, and 12 for the lower map.
                            If wret.CommandData(k2) = 94 Then WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(DrawMod.TGame, ownBackground, 0, 0), 0, 0, ScreenWidth, 50)
                            If wret.CommandData(k2) = 95 Then Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                            If wret.CommandData(k2) = 100 Then Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                            If wret.CommandData(k2) = 101 Then Wmiddle = AddWindow(New SimpleEditTableWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)

                            If wret.CommandData(k2) = 96 Then Wmiddle = AddWindow(New SimpleLibraryWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                            If wret.CommandData(k2) = 98 Then Wmiddle = AddWindow(New SimpleEditMapWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, 300)
                            If wret.CommandData(k2) = 12 Then
                                wdown = AddWindow(New MapWindowClass(DrawMod.TGame, 350, 0, -2), 0, 350, screenwidth, screenheight - 350)

                            End If
                            If wret.CommandData(k2) = 99 Then Wmiddle = AddWindow(New SimpleEditUnitWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, 300)

                        End If

                    Next
                End If

            Next

            ' Whenever at least one window exists and no command returned early, a key press
            ' reports a redraw even if no window asked for one.
            tret.flag = True
            Return tret
        Else
            ' With no windows the result is an explicit False.
            tret.flag = False
            Return tret
        End If

    End Function
End Class
''' <summary>
''' This screen dispatches input the same way as the officer screen. Its constructor builds the
''' options strip and a dashboard straight away and stores 107 in the edit object. Its type-2
''' commands also accept 108 for the map options strip, 107 for the map dashboard and 112 for the
''' replacements window.
''' </summary>
Public Class SimpleMapScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' Filled by the constructor, so the strip's refresh (94) and removal (13) branches find a live
    ''' window from the start.
    ''' </summary>
    Dim WEditMenu As Integer

    ''' <summary>
    ''' Wmiddle holds the dashboard from construction; wdown starts at -1.
    ''' </summary>
    Dim Wmiddle As Integer, wdown As Integer, wleft As Integer, worder As Integer
    Dim wup As Integer
    Dim OffSetX As Integer
    ''' <summary>
    ''' Builds the strip and dashboard in the same rectangles that the type-2 codes 108 and 107
    ''' later reuse.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND3BRADATRO, tformref)
        OffSetX = (ScreenWidth - 1024) / 2
        AllowRightMouse = True
        EditObj.SimpleEditWindow = 107

        ' The strip covers y 0 to 50 and the dashboard starts at y=50; with ScreenHeight 768 the
        ' dashboard is 718 high. Because the hit test is exclusive, a point at exactly y=50 falls
        ' in neither window.
        WEditMenu = AddWindow(New SimpleEditMapOptionsWindowClass(tgame, ownBackground, 0, 0), 0, 0, ScreenWidth, 50)
        Wmiddle = AddWindow(New SimpleMapDashboardWindowClass(tgame), 0, 50, ScreenWidth, ScreenHeight - 50)
        wdown = -1
        wup = -1

    End Sub

    ''' <summary>
    ''' Ticks windows from last to first and acts only on popup commands, just like the officer
    ''' screen's timer.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim znr As Integer
        Dim tret As New ScreenReturnClass

        If WindowCounter > -1 Then
            For znr = WindowCounter To 0 Step -1
                Dim wret As WindowReturnClass
                wret = WindowList(znr).handleTimer
                ' Raise-only, so a pending redraw survives a quiet tick.
                If WindowFlag(znr) = False And wret.Flag = True Then WindowFlag(znr) = wret.Flag


                If wret.Flag = True Then


                    If wret.Counter > -1 Then
                        For k2 As Integer = 0 To wret.Counter
                            ' Returning here means the lower-indexed windows not yet visited miss
                            ' this tick.
                            If wret.CommandType(k2) = 5 Then
                                tret.OpenPopUp = True
                                tret.NewScreen = wret.CommandData(k2)


                                Return tret
                            ElseIf wret.CommandType(k2) = 6 Then
                                tret.ClosePopUp = True
                                tret.NewScreen = 0
                                Return tret
                            End If
                        Next
                    End If

                    ' OR of the flags seen so far.
                    If wret.Flag = True Then tret.flag = wret.Flag

                End If
            Next

            Return tret
        Else
            Return tret
        End If


    End Function
    ''' <summary>
    ''' Title-bar buttons come first, then the first window in list order whose exclusive bounds
    ''' contain the point receives the click in its own coordinates.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim znr As Integer, k2 As Integer

        Dim tret As New ScreenReturnClass
        ' Minimizing does not end the method; the click continues to the window below it.
        If (x > ScreenWidth - 52) And (x < ScreenWidth - 28) And (y < 25) Then FormRef.WindowState = FormWindowState.Minimized
        If (x > ScreenWidth - 28) And (x < ScreenWidth - 4) And (y < 25) Then
            ' Confirming replaces the data and edit objects and returns screen 1 or 12 by
            ' ModIntroType; declining falls through to the window dispatch.
            If MsgBox("Are you sure you want to exit the editor?", vbYesNo, "Decisive Campaigns : Ardennes") = vbYes Then
                Data = New DataClass(25, 25, False)
                EditObj = New WindowsApplication1.EditClass(AppPath + "editobj.txt")
                EditObj.ShowInitialMenu = True
                If ModIntroType = 0 Then
                    tret.NewScreen = 1
                Else
                    tret.NewScreen = 12
                End If


                Return tret
            End If
        End If
        If (WindowCounter > -1) Then
            For znr = 0 To WindowCounter

                ' At width 1024 the strip spans x 1 to 1023 and y 1 to 49.
                If (x > WindowX(znr) And x < WindowX(znr) + WindowW(znr)) AndAlso (y > WindowY(znr) And y < WindowY(znr) + WindowH(znr)) Then

                    Dim wret As WindowReturnClass = WindowList(znr).HandleMouseClick(x - WindowX(znr), y - WindowY(znr), b)   'werte aanpassen als volgorde wordt omgekerd!!
                    ' The flag is overwritten, not ORed, for the hit window.
                    WindowFlag(znr) = wret.Flag
                    If wret.Counter > -1 Then

                        For k2 = 0 To wret.Counter
                            ' Type 3, 5 and 6 each return immediately, dropping the rest of the
                            ' list.
                            If wret.CommandType(k2) = 3 Then

                                tret.NewScreen = wret.CommandData(k2)


                                Return tret
                            ElseIf wret.CommandType(k2) = 5 Then
                                tret.OpenPopUp = True
                                tret.NewScreen = wret.CommandData(k2)

                                Return tret
                            ElseIf wret.CommandType(k2) = 6 Then
                                tret.ClosePopUp = True
                                tret.NewScreen = 0
                                Return tret
                            ElseIf wret.CommandType(k2) = 1 Then
                                ' Removal codes are the same as on the officer screen; each one
                                ' resets its slot to -1.
                                If wret.CommandData(k2) = 4 Or wret.CommandData(k2) = 3 Then
                                    If Wmiddle > -1 Then
                                        RemoveWindow(Wmiddle)
                                        Wmiddle = -1
                                    End If

                                End If
                                If wret.CommandData(k2) = 2 Then
                                    If wleft > -1 Then
                                        RemoveWindow(wleft)
                                        wleft = -1
                                    End If

                                End If
                                If wret.CommandData(k2) = 5 Then
                                    If wdown > -1 Then
                                        RemoveWindow(wdown)
                                        wdown = -1
                                    End If

                                End If

                                If wret.CommandData(k2) = 13 Then
                                    If WEditMenu > -1 Then
                                        RemoveWindow(WEditMenu)
                                        WEditMenu = -1
                                    End If

                                End If
                                If wret.CommandData(k2) = 7 Then
                                    If worder > -1 Then
                                        RemoveWindow(worder)
                                        worder = -1
                                    End If

                                End If
                            ElseIf wret.CommandType(k2) = 4 Then   'updatewindow
                                ' Refresh codes: 94 for the strip, 20 or 69 for the main area, 12
                                ' for the lower map. Each goes through GetNr because the fields
                                ' hold ids, not list positions.
                                If wret.CommandData(k2) = 94 And WEditMenu > -1 Then
                                    WindowList(GetNr(WEditMenu)).DoRefresh()
                                    WindowFlag(GetNr(WEditMenu)) = True
                                End If

                                If (wret.CommandData(k2) = 20 Or wret.CommandData(k2) = 69) And Wmiddle > -1 Then
                                    WindowList(GetNr(Wmiddle)).DoRefresh()
                                    WindowFlag(GetNr(Wmiddle)) = True
                                End If
                                If wret.CommandData(k2) = 12 And wdown > -1 Then
                                    WindowList(GetNr(wdown)).DoRefresh()
                                    WindowFlag(GetNr(wdown)) = True
                                End If
                            ElseIf wret.CommandType(k2) = 2 Then
                                ' Data 108 and 107 rebuild the map options strip and the map
                                ' dashboard in their constructor rectangles, so a removal (13, or
                                ' 3/4) followed by one of these recreates the starting layout.
                                If wret.CommandData(k2) = 108 Then WEditMenu = AddWindow(New SimpleEditMapOptionsWindowClass(DrawMod.TGame, ownBackground, 0, 0), 0, 0, ScreenWidth, 50)
                                If wret.CommandData(k2) = 107 Then Wmiddle = AddWindow(New SimpleMapDashboardWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                                ' Data 112 puts the replacements window in the full main area,
                                ' from y=50 to the bottom.
                                If wret.CommandData(k2) = 112 Then Wmiddle = AddWindow(New SimpleMapReplacementsWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                                ' Data 94 builds SimpleEditOptionsWindowClass in the strip
                                ' position instead of the map options class; the codes from here
                                ' down are the officer screen's set.
                                If wret.CommandData(k2) = 94 Then WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(DrawMod.TGame, ownBackground, 0, 0), 0, 0, ScreenWidth, 50)
                                If wret.CommandData(k2) = 95 Then Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                                If wret.CommandData(k2) = 100 Then Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                                If wret.CommandData(k2) = 101 Then Wmiddle = AddWindow(New SimpleEditTableWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)

                                If wret.CommandData(k2) = 96 Then Wmiddle = AddWindow(New SimpleLibraryWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                                ' Data 98 and 99 stop the main area at y=350 so that the lower map
                                ' from data 12 fits beneath it.
                                If wret.CommandData(k2) = 98 Then Wmiddle = AddWindow(New SimpleEditMapWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, 300)
                                If wret.CommandData(k2) = 99 Then Wmiddle = AddWindow(New SimpleEditUnitWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, 300)

                                If wret.CommandData(k2) = 12 Then
                                    ' The lower map starts at y=350; at ScreenHeight 768 it is 418
                                    ' pixels tall.
                                    wdown = AddWindow(New MapWindowClass(DrawMod.TGame, 350, 0, -2), 0, 350, screenwidth, screenheight - 350)

                                End If
                            End If
                        Next
                    End If
                    ' The screen flag copies the hit window's flag only when no command returned
                    ' early.
                    tret.flag = wret.Flag


                    Return tret
                End If
            Next

            ' Missing every window gives no redraw.
            tret.flag = False
            Return tret
        Else
            Return tret
        End If

    End Function
    ''' <summary>
    ''' Redraws only on changes of hover state over the title-bar buttons, forwards the move to the
    ''' first hit window, and manages the overlay owner.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim znr As Integer, k2 As Integer

        Dim tret As New ScreenReturnClass
        ' With width 1024 the minimize zone is x 973 to 995 and y 0 to 24.
        If (x > ScreenWidth - 52) And (x < ScreenWidth - 28) And (y < 25) Then
            If doMinimize = False Then
                doMinimize = True
                tret.flag = True
            End If

        ElseIf doMinimize = True Then
            doMinimize = False
            tret.flag = True
        End If
        ' The quit zone is x 997 to 1019 at the same width.
        If (x > ScreenWidth - 28) And (x < ScreenWidth - 4) And (y < 25) Then

            If doQuit = False Then
                doQuit = True
                tret.flag = True
            End If


        ElseIf doQuit = True Then
            doQuit = False
            tret.flag = True
        End If


        If (WindowCounter > -1) Then
            For znr = 0 To WindowCounter
                ' The first window in list order whose exclusive bounds hold the point gets the
                ' move.
                If (x > WindowX(znr) And x < WindowX(znr) + WindowW(znr)) AndAlso (y > WindowY(znr) And y < WindowY(znr) + WindowH(znr)) Then

                    Dim wret As WindowReturnClass

                    ' Coordinates are made window-relative; (300,100) over the dashboard at (0,50)
                    ' arrives as (300,50).
                    wret = WindowList(znr).HandleMouseMove(x - WindowX(znr), y - WindowY(znr))   'werte aanpassen als volgorde wordt omgekerd!!
                    WindowFlag(znr) = wret.Flag
                    ' When the pointer moves to a different window, the previous overlay is
                    ' cleared; a new owner is recorded only when this window reports an overlay.
                    If wret.Overlay Or LastOverlayWindow > 0 Then
                        If LastOverlayWindow > 0 And Not LastOverlayWindow = WindowID(znr) Then ClearOverlaySpecificWindow(LastOverlayWindow)
                        If wret.Overlay Then LastOverlayWindow = WindowID(znr)

                    End If

                    If wret.Counter > -1 Then


                        For k2 = 0 To wret.Counter


                            ' Only type 4 with data 29 is handled, and only while wup is above -1.
                            If (wret.CommandType(k2) = 4) AndAlso (wret.CommandData(k2) = 29) AndAlso wup > -1 Then
                                WindowList(GetNr(wup)).DoRefresh()
                                WindowFlag(GetNr(wup)) = True
                                tret.flag = True

                                Return tret
                            End If

                        Next
                    End If
                    ' A hover-change redraw is not cancelled by a window that reports no change.
                    If tret.flag = False Then tret.flag = wret.Flag


                    Return tret
                End If
            Next
            ' The pointer is over no window, so the remaining overlay is cleared and a redraw is
            ' asked for.
            If LastOverlayWindow > 0 Then
                ClearOverlaySpecificWindow(LastOverlayWindow)
                tret.flag = True
            End If

            Return tret
        Else
            Return tret
        End If
    End Function
    ''' <summary>
    ''' Every window receives the key in list order with no hit test, and their commands run as for
    ''' a click.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass

        Dim znr As Integer, k2 As Integer
        Dim wret As New WindowReturnClass
        Dim tret As New ScreenReturnClass
        If WindowCounter > -1 Then

            For znr = 0 To WindowCounter
                wret = WindowList(znr).HandleKeyPress(nr, False)
                ' Raise-only, matching the timer handler.
                If WindowFlag(znr) = False Then WindowFlag(znr) = wret.Flag
                If tret.flag = False Then tret.flag = wret.Flag
                If wret.Counter > -1 Then
                    For k2 = 0 To wret.Counter

                        ' An early return here means windows later in the list do not receive the
                        ' key.
                        If wret.CommandType(k2) = 3 Then

                            tret.NewScreen = wret.CommandData(k2)


                            Return tret
                        ElseIf wret.CommandType(k2) = 5 Then
                            tret.OpenPopUp = True
                            tret.NewScreen = wret.CommandData(k2)

                            Return tret
                        ElseIf wret.CommandType(k2) = 6 Then
                            tret.ClosePopUp = True
                            tret.NewScreen = 0
                            Return tret
                        ElseIf wret.CommandType(k2) = 1 Then
                            If wret.CommandData(k2) = 4 Or wret.CommandData(k2) = 3 Then
                                If Wmiddle > -1 Then
                                    RemoveWindow(Wmiddle)
                                    Wmiddle = -1
                                End If

                            End If
                            If wret.CommandData(k2) = 2 Then
                                If wleft > -1 Then
                                    RemoveWindow(wleft)
                                    wleft = -1
                                End If

                            End If
                            If wret.CommandData(k2) = 5 Then
                                If wdown > -1 Then
                                    RemoveWindow(wdown)
                                    wdown = -1
                                End If

                            End If

                            If wret.CommandData(k2) = 13 Then
                                If WEditMenu > -1 Then
                                    RemoveWindow(WEditMenu)
                                    WEditMenu = -1
                                End If

                            End If
                            If wret.CommandData(k2) = 7 Then
                                If worder > -1 Then
                                    RemoveWindow(worder)
                                    worder = -1
                                End If

                            End If
                        ElseIf wret.CommandType(k2) = 4 Then   'updatewindow
                            If wret.CommandData(k2) = 94 And WEditMenu > -1 Then
                                WindowList(GetNr(WEditMenu)).DoRefresh()
                                WindowFlag(GetNr(WEditMenu)) = True
                            End If

                            If (wret.CommandData(k2) = 20 Or wret.CommandData(k2) = 69) And Wmiddle > -1 Then
                                WindowList(GetNr(Wmiddle)).DoRefresh()
                                WindowFlag(GetNr(Wmiddle)) = True
                            End If
                            If wret.CommandData(k2) = 12 And wdown > -1 Then
                                WindowList(GetNr(wdown)).DoRefresh()
                                WindowFlag(GetNr(wdown)) = True
                            End If
                        ElseIf wret.CommandType(k2) = 2 Then
                            ' Same creation codes as this screen's click handler, including 108,
                            ' 107 and 112.
                            If wret.CommandData(k2) = 108 Then WEditMenu = AddWindow(New SimpleEditMapOptionsWindowClass(DrawMod.TGame, ownBackground, 0, 0), 0, 0, ScreenWidth, 50)
                            If wret.CommandData(k2) = 107 Then Wmiddle = AddWindow(New SimpleMapDashboardWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                            If wret.CommandData(k2) = 112 Then Wmiddle = AddWindow(New SimpleMapReplacementsWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                            If wret.CommandData(k2) = 94 Then WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(DrawMod.TGame, ownBackground, 0, 0), 0, 0, ScreenWidth, 50)
                            If wret.CommandData(k2) = 95 Then Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                            If wret.CommandData(k2) = 100 Then Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                            If wret.CommandData(k2) = 101 Then Wmiddle = AddWindow(New SimpleEditTableWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)

                            If wret.CommandData(k2) = 96 Then Wmiddle = AddWindow(New SimpleLibraryWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, ScreenHeight - 50)
                            If wret.CommandData(k2) = 98 Then Wmiddle = AddWindow(New SimpleEditMapWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, 300)
                            If wret.CommandData(k2) = 12 Then
                                wdown = AddWindow(New MapWindowClass(DrawMod.TGame, 350, 0, -2), 0, 350, screenwidth, screenheight - 350)

                            End If
                            If wret.CommandData(k2) = 99 Then Wmiddle = AddWindow(New SimpleEditUnitWindowClass(DrawMod.TGame), 0, 50, ScreenWidth, 300)

                        End If

                    Next
                End If

            Next

            ' Any completed pass over at least one window reports True, whatever the windows
            ' returned.
            tret.flag = True
            Return tret
        Else
            ' No windows means an explicit False.
            tret.flag = False
            Return tret
        End If

    End Function
End Class
