''' <summary>
''' Hosts a single 1024x768 research window centred on the screen and passes timer ticks, mouse
''' clicks and key presses down to the windows kept by the base class. Each handler loops over the
''' window list, copies each window's flag into WindowFlag, and scans the commands that window
''' returns. Command type 3 sets NewScreen, type 5 opens a pop-up for that screen, and type 6 closes
''' a pop-up; the first of these returns at once. Clicks first check two small top-right zones, one
''' that minimizes the form and one that offers to abandon the game.
''' </summary>
Public Class SFScreenClass2
    Inherits ScreenClass

    Dim wtop As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1, ByVal Bradatro As Boolean)
        MyBase.New(tGame, tGame.BACKGROUND3BRADATRO, tformref)
        Dim WindowLeft As Integer, WindowTop As Integer

        ' Centring: on a 1280x1024 screen, left = Int(256/2) = 128 and top = Int(256/2) = 128; a
        ' screen smaller than 1024x768 gives negative offsets.
        WindowLeft = Int((tGame.ScreenWidth - 1024) / 2)
        WindowTop = Int((tGame.ScreenHeight - 768) / 2)

        wtop = AddWindow(New PlayResearchWindowClass(tGame, True), WindowLeft, WindowTop, 1024, 768)

    End Sub

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim Counter As Integer
        Dim z As Integer
        Dim WindowReturn As WindowReturnClass
        Dim ReturnValue As New ScreenReturnClass

        ' WindowCounter is the last used index, so -1 means no windows and a blank
        ' ScreenReturnClass is returned.
        If WindowCounter > -1 Then
            For Counter = 0 To WindowCounter
                WindowReturn = WindowList(Counter).handleTimer

                ' Stored even when False, so a window's earlier flag is cleared once its tick
                ' reports nothing.
                WindowFlag(Counter) = WindowReturn.Flag
                If WindowReturn.Flag = True Then
                    If WindowReturn.Counter > -1 Then
                        For z = 0 To WindowReturn.Counter
                            ' The first screen, open or close command returns immediately, so
                            ' later commands and later windows are skipped on this tick.
                            If WindowReturn.CommandType(z) = 3 Then
                                ReturnValue.NewScreen = WindowReturn.CommandData(z)
                                Return ReturnValue
                            ElseIf WindowReturn.CommandType(z) = 5 Then
                                ReturnValue.OpenPopUp = True
                                ReturnValue.NewScreen = WindowReturn.CommandData(z)
                                Return ReturnValue
                            ElseIf WindowReturn.CommandType(z) = 6 Then
                                ReturnValue.ClosePopUp = True
                                ReturnValue.NewScreen = 0
                                Return ReturnValue
                            End If
                        Next
                    End If
                    If WindowReturn.Flag = True Then
                        ReturnValue.flag = WindowReturn.Flag
                    End If
                End If
            Next Counter
        End If

        Return ReturnValue

    End Function
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim counter As Integer, z As Integer, ReturnValue As New ScreenReturnClass
        Dim WindowReturn As WindowReturnClass

        ' Minimize zone is exclusive on both ends: with a width of 1024, x runs from 973 to 995.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If
        ' Exit zone: with a width of 1024, x runs from 997 to 1019. Answering No falls through to
        ' normal window dispatch.
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo, "Decisive Campaigns : Ardennes") = MsgBoxResult.Yes Then
                ' On Yes, game data is replaced with a fresh 25x25 DataClass and edit settings are
                ' reloaded before screen 12 is requested.
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                Game.EditObj.ShowInitialMenu = True
                ReturnValue.NewScreen = 12
                Return ReturnValue
            End If
        End If

        If WindowCounter > -1 Then

            For counter = 0 To WindowCounter
                ' Bounds are strict, so edge pixels miss. Only the first window containing the
                ' point gets the click, in window-relative coordinates.
                If x > WindowX(counter) And x < WindowX(counter) + WindowW(counter) And y > WindowY(counter) And y < WindowY(counter) + WindowH(counter) Then
                    WindowReturn = WindowList(counter).HandleMouseClick(x - WindowX(counter), y - WindowY(counter), b)
                    WindowFlag(counter) = WindowReturn.Flag
                    If WindowReturn.Counter > -1 Then
                        For z = 0 To WindowReturn.Counter
                            If WindowReturn.CommandType(z) = 3 Then
                                ReturnValue.NewScreen = WindowReturn.CommandData(z)
                                Return ReturnValue
                            ElseIf WindowReturn.CommandType(z) = 5 Then
                                ReturnValue.OpenPopUp = True
                                ReturnValue.NewScreen = WindowReturn.CommandData(z)
                                Return ReturnValue
                            ElseIf WindowReturn.CommandType(z) = 6 Then
                                ReturnValue.ClosePopUp = True
                                ReturnValue.NewScreen = 0
                                Return ReturnValue
                            End If
                        Next z
                    End If
                    ReturnValue.flag = WindowReturn.Flag
                    Return ReturnValue
                End If
            Next counter
            ' A click outside every window reports no redraw flag.
            ReturnValue.flag = False
            Return ReturnValue
        End If
        Return ReturnValue
    End Function
    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim Counter As Integer, WindowReturn As New WindowReturnClass, z As Integer, ReturnValue As New ScreenReturnClass

        If WindowCounter > -1 Then
            ' Every window receives the key, from the last added to the first, and only command
            ' type 3 is acted on here.
            For Counter = WindowCounter To 0 Step -1
                WindowReturn = WindowList(Counter).HandleKeyPress(nr, False)
                ' Only ever sets a flag; a False return never clears one already raised.
                If WindowFlag(Counter) = False Then WindowFlag(Counter) = WindowReturn.Flag
                If WindowReturn.Counter > -1 Then
                    If WindowReturn.Counter > -1 Then
                        For z = 0 To WindowReturn.Counter
                            If WindowReturn.CommandType(z) = 3 Then
                                ReturnValue.NewScreen = WindowReturn.CommandData(z)
                                Return ReturnValue
                            End If
                        Next z
                    End If
                End If
            Next Counter
            ' With any window present, a redraw is requested whatever the windows returned.
            ReturnValue.flag = True
            Return ReturnValue
        End If
        Return ReturnValue

    End Function
End Class
