' Hosts a single 1024x768 window centred on the screen and relays input and timer events to it.
' Each constructor picks the window from the edit object's order type and the campaign room value.
' Each handler scans the window list and converts the first recognised command it finds into a
' screen result: type 3 switches screen, 5 opens a popup and 6 closes one. Key presses act only on
' type 3. A click in the top-right strip either minimises the form or, once the user confirms,
' resets the game state and asks for screen 1.
Imports System.Runtime.InteropServices
Imports IrrKlang

Public Class SFScreenClass
    Inherits ScreenClass


    ''' <summary>
    ''' Holds what addwindow returned for the one window added by whichever constructor ran.
    ''' </summary>
    Dim wtop As Integer


    Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tGame.BACKGROUND1BRADATRO, tformref)

        ' A campaign room above -1 always leads to a research window, whatever the order type. It
        ' also decides which research window constructor is called.
        If (game.EditObj.OrderType = 23 Or Game.Data.CampaignRoom > -1) Then
            If (Game.Data.CampaignRoom > -1) Then
                ' The window is centred with ScreenWidth/2 - 500 instead of (ScreenWidth-1024)/2,
                ' which puts it 12 pixels further right. On a 1280-wide screen x is 140, not 128.
                wTop = addwindow(New OldResearchWindowClass(tGame, 0), CInt(Game.ScreenWidth / 2 - 500), _
                                 CInt(Game.ScreenHeight / 2 - 375), 1024, 768)
            Else
                wTop = addwindow(New OldResearchWindowClass(tGame), CInt(Game.ScreenWidth / 2 - 500), _
                                 CInt(Game.ScreenHeight / 2 - 375), 1024, 768)
            End If
        ElseIf (Game.EditObj.OrderType = 47) Then
            wTop = addwindow(New ModelDesignerWindowClass(tGame), CInt((Game.ScreenWidth - 1024) / 2), CInt((Game.ScreenHeight - 768) / 2), 1024, 768)
        Else
            wtop = addwindow(New SFWindowClass(tGame), CInt((Game.ScreenWidth - 1024) / 2), CInt((Game.ScreenHeight - 768) / 2), 1024, 768)
        End If

    End Sub

    ''' <summary>
    ''' The Bradatro argument is never read. It only selects this overload, which uses the other
    ''' background and builds play-research windows instead of old-research ones.
    ''' </summary>
    Sub New(ByRef tGame As GameClass, ByVal tformref As Form1, ByVal Bradatro As Boolean)
        MyBase.New(tGame, tGame.BACKGROUND3BRADATRO, tformref)
        ' Int floors while CInt rounds halves to even. At width 1367, x1 is Int(171.5) = 171, but
        ' the other branches place the window at CInt(171.5) = 172.
        Dim x1 As Integer = Int((tGame.ScreenWidth - 1024) / 2)
        Dim y1 As Integer = Int((tGame.ScreenHeight - 768) / 2)

        If (game.EditObj.OrderType = 23 Or Game.Data.CampaignRoom > -1) Then
            If (Game.Data.CampaignRoom > -1) Then
                If (Game.Data.RuleVar(839) = 1) Then
                    wTop = addwindow(New PlayResearchWindowClass(tGame, True), x1, y1, 1024, 768)
                Else
                    wTop = addwindow(New PlayResearchWindowClass(tGame, 0), x1, y1, 1024, 768)
                End If
            Else
                wTop = addwindow(New PlayResearchWindowClass(tGame), x1, y1, 1024, 768)
            End If
        ElseIf (Game.EditObj.OrderType = 47) Then
            wTop = addwindow(New ModelDesignerWindowClass(tGame), CInt((Game.ScreenWidth - 1024) / 2), CInt((Game.ScreenHeight - 768) / 2), 1024, 768)
        Else
            wtop = addwindow(New SFWindowClass(tGame), CInt((Game.ScreenWidth - 1024) / 2), CInt((Game.ScreenHeight - 768) / 2), 1024, 768)
        End If

    End Sub

    ''' <summary>
    ''' Every window is polled, and WindowFlag takes each window's flag for this tick. The result's
    ''' flag becomes True if any window reports a flag. A type 3, 5 or 6 command stops the scan at
    ''' once, so later windows miss this tick.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim a, b As Integer
        Dim srec As New ScreenReturnClass()
        Dim wrec As WindowReturnClass

        If (WindowCounter > -1) Then
            For a = 0 To WindowCounter
                wrec = WindowList(a).HandleTimer
                WindowFlag(a) = wrec.Flag
                If (wrec.Flag = True) Then
                    If (wrec.Counter > -1) Then
                        For b = 0 To wrec.Counter
                            If (wrec.CommandType(b) = 3) Then
                                srec.NewScreen = wrec.CommandData(b)
                                Return srec
                            ElseIf (wrec.CommandType(b) = 5) Then
                                srec.OpenPopUp = True
                                srec.NewScreen = wrec.CommandData(b)
                                Return srec
                            ElseIf (wrec.CommandType(b) = 6) Then
                                srec.ClosePopUp = True
                                srec.NewScreen = 0
                                Return srec
                            End If
                        Next b
                    End If
                    If (wrec.Flag = True) Then
                        srec.flag = wrec.Flag
                    End If
                End If
            Next a
            Return srec
        End If

        Return srec
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim a, c As Integer
        Dim srec As New ScreenReturnClass()
        Dim wrec As WindowReturnClass

        ' The bounds are strict. On a 1024-wide screen the minimise zone runs from x 973 to 995,
        ' and the exit zone from x 997 to 1019. Minimising does not return, so the same click
        ' still reaches the windows below.
        If (x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25) Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If

        If (x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25) Then
            If (MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo, "Decisive Campaigns : Ardennes") = MsgBoxResult.Yes) Then
                ' Declining the prompt falls through, so the click is passed on to the windows as
                ' usual.
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True

                srec.NewScreen = 1
                Return srec
            End If
        End If

        If (WindowCounter > -1) Then
            For a = 0 To WindowCounter
                ' Only the first window whose interior holds the point gets the click, in
                ' window-local coordinates. A click on a border edge matches no window.
                If (x > WindowX(a) And x < WindowX(a) + WindowW(a) And y > WindowY(a) And y < WindowY(a) + WindowH(a)) Then
                    wrec = WindowList(a).HandleMouseClick(x - WindowX(a), y - WindowY(a), b)
                    WindowFlag(a) = wrec.Flag
                    If (wrec.Counter > -1) Then
                        For c = 0 To wrec.Counter
                            If (wrec.CommandType(c) = 3) Then
                                srec.NewScreen = wrec.CommandData(c)
                                Return srec
                            ElseIf (wrec.CommandType(c) = 5) Then
                                srec.OpenPopUp = True
                                srec.NewScreen = wrec.CommandData(c)
                                Return srec
                            ElseIf (wrec.CommandType(c) = 6) Then
                                srec.ClosePopUp = True
                                srec.NewScreen = 0
                                Return srec
                            End If
                        Next c
                    End If
                    srec.flag = wrec.Flag
                    Return srec
                End If
            Next A
            ' Reached only when no window contains the point. The caller then gets a False flag.
            srec.flag = False
            Return srec
        End If

        Return srec
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim a, b As Integer
        Dim wrec As New WindowReturnClass()
        Dim srec As New ScreenReturnClass()

        If (WindowCounter > -1) Then
            ' Every window receives the key, last-added first. A window's flag is only raised here
            ' and never cleared. Commands other than type 3 are ignored.
            For a = WindowCounter To 0 Step -1
                wrec = WindowList(a).HandleKeyPress(nr, False)
                If (WindowFlag(a) = False) Then
                    WindowFlag(a) = wrec.Flag
                End If
                If (wrec.Counter > -1) Then
                    If (wrec.Counter > -1) Then
                        For b = 0 To wrec.Counter
                            If (wrec.CommandType(b) = 3) Then
                                srec.NewScreen = wrec.CommandData(b)
                                Return srec
                            End If
                        Next b
                    End If
                End If

            Next a
            ' Whenever at least one window exists, the result reports True whether or not any
            ' window handled the key.
            srec.flag = True
            Return srec
        End If

        Return srec
    End Function

End Class
