' Hosts the whole game in one window: a timer drives a staged startup, and after that the form
' passes every mouse, keyboard, focus and timer event to the active screen object in Screeny and
' copies the bitmap that screen paints onto the form. Each screen handler returns a
' ScreenReturnClass. Its NewScreen code picks the next screen class, its OpenPopUp and ClosePopUp
' flags park and restore the underlying screen in StoredScreeny, and its flag asks for a repaint.
' Every handler waits until StartupPhase reaches 2, and the shared Buisy flag drops events that
' arrive while another handler is still running, because Application.DoEvents can reenter the
' form. Form pixel positions become game coordinates by subtracting the screen origin in
' full-screen mode and by scaling with doubleModX and doubleModY when the picture is resized.
Imports system
Imports System.Windows.Forms.Form
Imports system.math
Imports System.Drawing
Imports system.windows.forms
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits ImmoveableForm


#Region "Declarations"
    ''' <summary>
    ''' Native imports from user32 and the Steam API. P/Invoke resolves each one from its DLL only
    ''' when it is first called, so a missing DLL fails at that call rather than at load.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> _
    Public Shared Function GetSystemMetrics(ByVal nIndex As Integer) As Integer
    End Function

    Declare Function SetProcessDPIAware Lib "user32.dll" () As Boolean

    <System.Runtime.InteropServices.DllImport("steam_api.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> _
    Public Shared Function SteamAPI_RestartAppIfNecessary() As Integer
    End Function

    ''' <summary>
    ''' Win32 display-settings constants used with ChangeDisplaySettings and EnumDisplaySettings.
    ''' The literal &amp;HFFFFFFFF typed as Integer holds -1.
    ''' </summary>
    Public Const ENUM_CURRENT_SETTINGS As Integer = &HFFFFFFFF

    Public Const CDS_UPDATEREGISTRY As Integer = &H1
    Public Const CDS_TEST As Integer = &H2
    Public Const CDS_FULLSCREEN As Integer = &H4

    Public Const DISP_CHANGE_SUCCESSFUL As Integer = 0
    Public Const DISP_CHANGE_RESTART As Integer = 1
    Public Const DISP_CHANGE_FAILED As Integer = -1

    ''' <summary>
    ''' The aliases bind the ANSI entry points, so DEVMODE1 must match the ANSI DEVMODE layout. It
    ''' is passed ByRef so the API reads and fills the caller's structure in place.
    ''' </summary>
    Declare Function ChangeDisplaySettings Lib "user32" Alias "ChangeDisplaySettingsA" (ByRef lpDevMode As DEVMODE1, ByVal dwFlags As Integer) As Integer
    Declare Function EnumDisplaySettings Lib "user32" Alias "EnumDisplaySettingsA" (ByVal lpszDeviceName As Integer, ByVal iModeNum As Integer, ByRef lpDevMode As DEVMODE1) As Boolean
    Private TempKeyTest As Integer
    ''' <summary>
    ''' The single game object, created in Startup and handed to every screen constructor.
    ''' </summary>
    Dim Game As GameClass
    ''' <summary>
    ''' The active screen. Input and timer events go to it, and the bitmap its Paint returns is what
    ''' reaches the form.
    ''' </summary>
    Public Screeny As ScreenClass
    ''' <summary>
    ''' Holds the screen beneath an open popup. It is only set while empty, so a popup opened from a
    ''' popup still returns to the first underlying screen. ClosePopUp clears it.
    ''' </summary>
    Public StoredScreeny As ScreenClass

    ''' <summary>
    ''' True from a left-button down until the next left or right button up. It is mirrored into
    ''' DrawMod.MouseClicked.
    ''' </summary>
    Public MouseClicked As Boolean
    Dim MouseTime As DateTime

    Public FullScreen As Boolean
    Public RightMousePressed As Boolean

    ''' <summary>
    ''' The last pointer position in game coordinates, after the origin shift and doubleMod scaling.
    ''' The timer uses it for HandleTooltip and HandleTimerWheel because a tick carries no mouse
    ''' position.
    ''' </summary>
    Public LastMouseX As Int32
    Public LastMouseY As Int32
    Public LastMouseOverX As Int32
    Public LastMouseOverY As Int32
    ''' <summary>
    ''' The pointer position recorded when a tick saw the tooltip text change.
    ''' </summary>
    Public LastTipX As Int32
    Public LastTipY As Int32

    ''' <summary>
    ''' The text and game-coordinate anchor of the current tooltip. MouseMove hides the tip when the
    ''' text changes or the pointer drifts 20 or more pixels away from the anchor.
    ''' </summary>
    Public LastTipText As String
    Public LastTipTextX As Int32
    Public LastTipTextY As Int32
    ''' <summary>
    ''' 0 before the first timer tick, 1 while Startup runs, and 2 once the first screen exists.
    ''' Every handler ignores events until it reaches 2.
    ''' </summary>
    Dim StartupPhase As Int32
    ''' <summary>
    ''' Reentrancy guard shared by all handlers. It is set before calling into Screeny and cleared
    ''' afterward. Events that arrive in between are dropped, except a mouse-up, which goes to
    ''' HandleBLOCKEDMouseUp.
    ''' </summary>
    Public Buisy As Boolean
    Dim CollectCount As Integer
    ''' <summary>
    ''' Timer ticks since the last mouse move. The tooltip is made visible once this exceeds 6.
    ''' </summary>
    Dim CheckMouseMove As Int32
    ''' <summary>
    ''' When doubleSize is on, the game is drawn at a size other than the form. doubleModX = 100 /
    ''' DoubleSizePercentage maps form pixels to game pixels. For example, 200% gives 0.5, so a
    ''' 1920-wide form shows a 960-wide game picture.
    ''' </summary>
    Public doubleSize As Boolean
    Public doubleModX As Single
    Public doubleModY As Single
    ''' <summary>
    ''' True only during the EmpireStyle tooltip repaint in Timer1_Tick. It is passed to
    ''' Screeny.Paint.
    ''' </summary>
    Private tempOnlyToolTip As Boolean
    Public startedWithDPIaware As Boolean
    ''' <summary>
    ''' Windowed mode, where mouse event coordinates are used unchanged. Startup only allows it when
    ''' not full screen.
    ''' </summary>
    Public windowsTxtFormPlease As Boolean
    Public windowsFormWidth As Int32
    Public windowsFormHeight As Int32
    ''' <summary>
    ''' Kept up to date by GotFocus and LostFocus. It gates painting when noDrawNoFocus is set,
    ''' full-screen edge scrolling, and cursor clipping.
    ''' </summary>
    Private hasFocus As boolean
    ''' <summary>
    ''' Remembers that cursor clipping was active, so turning mouseScreenLock off releases the clip
    ''' once.
    ''' </summary>
    Private currentlyInMouseLock As boolean
    Public clickInProgress As Boolean
    ''' <summary>
    ''' A reusable form-sized back buffer for scaled painting in high-speed mode. It is rebuilt
    ''' whenever its size no longer matches the form.
    ''' </summary>
    Private sbmp As System.Drawing.Bitmap
    Public DebugL As SimpleStringList
#End Region


    ''' <summary>
    ''' Shows the wait cursor during loading. Startup restores the default cursor at its end.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Cursor = Cursors.WaitCursor

    End Sub

    ''' <summary>
    ''' The constructor only starts the timer. The game is built on the first tick, once the form is
    ''' on screen and can show its loading label.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Runs on the first tick: builds the game, takes the display settings from EditObj, loads
    ''' the graphics and shows the first screen (the intro when its art is installed).
    ''' </summary>
    Private Sub Startup()
        ' DPI is read from a temporary Graphics on the form and given to DrawMod before any game
        ' object exists.
        Dim g As Graphics = CreateGraphics()
        DrawMod.DPIx = g.DpiX
        DrawMod.DPIy = g.DpiY
        g.Dispose()
        ' Each label change is followed by DoEvents so the text is actually painted before the
        ' next long step blocks the message loop.
        Label1.Text = "Loading 1/3"
        Application.DoEvents()
        Game = New GameClass
        Game.FormRef = Me
        DrawMod.TGame = Game
        Label1.Text = "Loading 2/3"
        Application.DoEvents()
        FullScreen = Game.EditObj.FullScreen
        ' Windowed text-form mode is only honored when not full screen. The form is made movable
        ' exactly when windowed.
        windowsTxtFormPlease = Game.EditObj.windowsTxtFormPlease And Not FullScreen
        windowsFormWidth = Game.EditObj.windowsFormWidth
        windowsFormHeight = Game.EditObj.windowsFormHeight
        Moveable = windowsTxtFormPlease
        ' A zero or negative percentage turns scaling off, which also prevents a division by zero
        ' on the next line. For example, 75 gives doubleModX = 100 / 75 ≈ 1.333, and 200 gives
        ' 0.5.
        doubleSize = Game.EditObj.doubleSize And Game.EditObj.DoubleSizePercentage > 0
        doubleModX = If(doubleSize, 100.0F / Game.EditObj.DoubleSizePercentage, 1)
        doubleModY = doubleModX
        ' The drawing area is the whole primary screen, or a window of the configured size
        ' centered on it. For example, a 1280x720 window on a 1920x1080 screen starts at (320,
        ' 180).
        Dim area As Rectangle = Screen.PrimaryScreen.Bounds
        If windowsTxtFormPlease Then area = New Rectangle(area.X + (area.Width - windowsFormWidth) \ 2, area.Y + (area.Height - windowsFormHeight) \ 2, windowsFormWidth, windowsFormHeight)
        ' RealScreenWidth keeps the physical width, while ScreenWidth and ScreenHeight are in game
        ' pixels. For example, 1920x1080 at 200% gives 960x540, and at 75% it gives 2560x1440.
        Game.RealScreenWidth = area.Width
        Game.ScreenWidth = CInt(area.Width * doubleModX)
        Game.ScreenHeight = CInt(area.Height * doubleModY)
        Label1.Text = "Loading 3/3"
        Application.DoEvents()
        ' Graphics load only after the game size is known and before any screen is constructed.
        Game.Data.LoadGraphics(Me)
        ' Three cases. A mod intro with intro art installed starts the cinematics, a mod intro
        ' without the art starts FirstScreenClass2, and otherwise FirstScreenClass starts.
        If Game.ModIntroType <> 0 And IO.File.Exists(Game.AppPath & "intrographics/cin0.jpg") Then
            Screeny = New CinematicsScreenClass(Game, Me)
        ElseIf Game.ModIntroType <> 0 Then
            Screeny = New FirstScreenClass2(Game, Me, True)
        Else
            Screeny = New FirstScreenClass(Game, Me)
        End If
        ' In full-screen mode the bounds come from the timer's maximize and full-screen bounds
        ' instead.
        If Not FullScreen Then Bounds = area
        Label1.Visible = False
        Cursor = Cursors.Default
        ' The phase must reach 2 before painting, because PaintScreeny relies on Screeny and the
        ' handlers start accepting events from here on.
        StartupPhase = 2
        PaintScreeny()
    End Sub

    ''' <summary>
    ''' The background is erased only until startup ends. After that the game bitmap covers the
    ''' client area, and skipping the erase keeps the back colour from flashing before each bitmap.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)


        If StartupPhase < 2 Then
            MyBase.OnPaintBackground(e)
        End If


    End Sub

    ''' <summary>
    ''' An estimate in kilobytes: 32 bits per form pixel divided by 8000 (8 bits per byte, 1000
    ''' bytes per kilobyte), plus whatever the active screen reports. For example, 1920x1080 gives
    ''' 32 × 2,073,600 / 8000 ≈ 8294.
    ''' </summary>
    Public Function GetMemorySize() As Integer

        Dim TotalSize As Integer
        TotalSize = CInt(32 * Width * Height / 8000)
        TotalSize = TotalSize + Screeny.GetMemorySize
        Return TotalSize

    End Function
    Public Sub SuperImposeMessage(ByVal texty As String, ByVal texty2 As String)
        ' The two texts are drawn over the current screen's picture, which is put on the form; the
        ' screen's next paint covers them again.
        Dim bmp As Bitmap = Screeny.Paint()
        Dim g As Graphics = Graphics.FromImage(bmp)
        DrawTextColouredBradatroCenter(g, texty, Game.BradatroFont1, bmp.Width / 2, bmp.Height / 2 - 30, Color.White)
        DrawTextColouredBradatroCenter(g, texty2, Game.BradatroFont4, bmp.Width / 2, bmp.Height / 2 + 4, Color.White)
        g.Dispose()
        CopyToForm2(bmp, Me)
    End Sub

    ''' <summary>
    ''' Repaints only the invalidated rectangle and is dropped while a handler runs. Exceptions are
    ''' swallowed so Buisy is still cleared after a failed paint.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        If StartupPhase < 2 Then
            Exit Sub
        End If
        If Buisy = True Then
            Exit Sub
        End If
        Buisy = True
        Try
            If Not Screeny Is Nothing Then
                ' An empty clip rectangle is skipped. With scaling, the clip is converted to game
                ' coordinates; at 0.5, (100, 50, 200, 100) becomes (50, 25, 100, 50).
                If e.ClipRectangle.Width > 0 And e.ClipRectangle.Height > 0 Then
                    If doubleSize = True Then
                        PaintScreeny(New rectangle(CInt(e.ClipRectangle.X * doubleModX), CInt(e.ClipRectangle.Y * doubleModY), CInt(e.ClipRectangle.Width * doubleModX), CInt(e.ClipRectangle.Height * doubleModY)))
                    Else
                        PaintScreeny(e.ClipRectangle)
                    End If
                End If
            End If
        Catch
        End Try
        Buisy = False

    End Sub

    ''' <summary>
    ''' Accepts only the left and right buttons. It maps them to the key codes 1 and 2 that
    ''' HandleMouseClick expects, then applies the returned screen change.
    ''' </summary>
    Private Sub Form1_Mousedown(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDown

        If StartupPhase < 2 Then
            Exit Sub
        End If
        If (Not (e.Button = MouseButtons.Left) And Not (e.Button = MouseButtons.Right)) Then
            Exit Sub
        End If
        If Buisy = True Then
            Exit Sub
        End If

        Buisy = True
        ' A click brings back sound that was muted by focus loss, except inside the editor.
        If SoundMod.NOSOUND = True Then
            If Not IsNothing(Game) Then
                If Not IsNothing(Game.EditObj) Then
                    If Game.EditObj.InEditor = False Then
                        SoundMod.NOSOUND = False
                        SoundMod.RestartLastBackground(Game.EditObj)
                    End If
                End If
            End If
        End If
        Dim ConvertedKey As Integer
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ConvertedKey = 1
            ' A left press records when it happened and sets the click state. A right press clears
            ' the left click state so only one button counts as held.
            MouseTime = Now
            MouseClicked = True
            DrawMod.MouseClicked = True
            RightMousePressed = False
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            ConvertedKey = 2
            MouseClicked = False
            DrawMod.MouseClicked = False
            RightMousePressed = True
        End If
        Dim tempX, tempY As Int32
        ' In windowed mode the client coordinates are used directly. Otherwise the monitor's
        ' origin is subtracted, then the result is scaled into game pixels. For example, at 0.5 a
        ' click at (800, 600) becomes (400, 300).
        If windowsTxtFormPlease = True Then
            tempX = e.X
            tempY = e.Y
        Else
            tempX = e.X - System.Windows.Forms.Screen.FromControl(Me).Bounds.X
            tempY = e.Y - System.Windows.Forms.Screen.FromControl(Me).Bounds.Y
        End If
        If doubleSize = True Then
            tempX = CInt(tempX * doubleModX)
            tempY = CInt(tempY * doubleModY)
        End If
        LastMouseX = tempX
        LastMouseY = tempY
        Dim ExitValue As ScreenReturnClass = Screeny.HandleMouseClick(tempX, tempY, ConvertedKey)

        ' Screen switch. A popup keeps the current screen alive in StoredScreeny; otherwise the
        ' old screen is disposed before the new one is built. Every code a screen returns must
        ' match one of the lines below, or Screeny is left empty.
        If ExitValue.NewScreen > 0 Then
            If ExitValue.OpenPopUp = True Then
                If IsNothing(StoredScreeny) Then StoredScreeny = Screeny

            Else
                Screeny.Dispose()
                Screeny = Nothing
            End If
            ' Code 1 becomes 12 when a mod intro type is set, so returning to the first screen
            ' uses FirstScreenClass2, as Startup does.
            If ExitValue.NewScreen = 1 And TGame.ModIntroType <> 0 Then
                ExitValue.NewScreen = 12
            End If
            If ExitValue.NewScreen = 24 Then Screeny = New ManagementScreenClass(Game, Me)
            If ExitValue.NewScreen = 12 Then Screeny = New FirstScreenClass2(Game, Me, True)
            If ExitValue.NewScreen = 13 Then Screeny = New GameLoopScreenClass2(Game, Me, True)
            If ExitValue.NewScreen = 14 Then Screeny = New MessagePopUpScreenClass2(Game, Me)
            If ExitValue.NewScreen = 16 Then Screeny = New HistoryScreenClass2(Game, Me)
            If ExitValue.NewScreen = 15 Then Screeny = New SFScreenClass2(Game, Me, True)
            If ExitValue.NewScreen = 11 Then Screeny = New PlayScreenClass2(Game, Me)

            If ExitValue.NewScreen = 22 Then Screeny = New DynamicCinematicsScreenClass(Game, Me)

            If ExitValue.NewScreen = 17 Then Screeny = New SimpleEditScreenClass(Game, Me)
            If ExitValue.NewScreen = 25 Then Screeny = New SS_ScreenClass(Game, Me)
            If ExitValue.NewScreen = 18 Then Screeny = New SimpleTroopTypeScreenClass(Game, Me)
            If ExitValue.NewScreen = 19 Then Screeny = New SimpleHisScreenClass(Game, Me)
            If ExitValue.NewScreen = 20 Then Screeny = New SimpleOfficerScreenClass(Game, Me)
            If ExitValue.NewScreen = 21 Then Screeny = New SimpleMapScreenClass(Game, Me)
            If ExitValue.NewScreen = 23 Then Screeny = New RandomScreenClass2(Game, Me)
            If ExitValue.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If ExitValue.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If ExitValue.NewScreen = 1 Then Screeny = New FirstScreenClass(Game, Me)
            If ExitValue.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me)
            If ExitValue.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If ExitValue.NewScreen = 6 Then Screeny = New HistoryScreenClass(Game)
            If ExitValue.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If ExitValue.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me)
            If ExitValue.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            If ExitValue.NewScreen = 10 Then Screeny = New MessagePopUpScreenClass(Game, Me)
            ' The new screen is painted in full. The flag is cleared so the check at the end does
            ' not paint it a second time.
            PaintScreeny()
            ExitValue.flag = False
        ElseIf ExitValue.ClosePopUp = True Then
            Screeny.Dispose()
            Screeny = Nothing
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.MapPopupMode = False
            Game.EditObj.TempCoordList = New CoordList
            Game.EditObj.MyDelegate()
            ' For Product 7 and above, the map delegate also runs when one is assigned.
            If Game.Data.Product >= 7 Then If Not IsNothing(Game.EditObj.MyDelegateMap) Then Game.EditObj.MyDelegateMap()
            Screeny.FlagAllIncludingRefresh()
            PaintScreeny()
            ' Buisy is cleared first, otherwise Timer1_Tick would reject the call through its own
            ' guard. The tick then makes one full timer pass on the restored screen and clears
            ' Buisy itself, which is why the handler exits straight after.
            Buisy = False
            Timer1_Tick(sender, e)

            Exit Sub 'recursive
        End If
        If ExitValue.flag = True Then
            PaintScreeny()
        End If
        ' DoEvents runs with Buisy still set. Queued events handled here hit the guard and are
        ' dropped, except a mouse-up, which is routed to HandleBLOCKEDMouseUp.
        Application.DoEvents()
        Buisy = False

    End Sub


    ''' <summary>
    ''' Handles left and right releases. Unlike the other handlers, a busy state does not drop a
    ''' release: it is delivered through HandleBLOCKEDMouseUp so a screen whose handler is still
    ''' running can see the button go up.
    ''' </summary>
    Private Sub Form1_Mouseup(sender As Object, e As MouseEventArgs) Handles MyBase.MouseUp

        If (Not (e.Button = MouseButtons.Left) And Not (e.Button = MouseButtons.Right)) Then
            Exit Sub
        End If
        If StartupPhase < 2 Then
            Exit Sub
        End If

        Dim ConvertedKey As Integer = 0

        If Buisy = True Then
            Dim tempX, tempY As Int32
            If windowsTxtFormPlease = True Then
                tempX = e.X
                tempY = e.Y
            Else
                tempX = e.X - System.Windows.Forms.Screen.FromControl(Me).Bounds.X
                tempY = e.Y - System.Windows.Forms.Screen.FromControl(Me).Bounds.Y
            End If
            If doubleSize = True Then
                tempX = CInt(tempX * doubleModX)
                tempY = CInt(tempY * doubleModY)
            End If

            If Not IsNothing(Screeny) Then
                Try
                    ' The blocked path converts coordinates the same way but does not update
                    ' LastMouseX or LastMouseY, and it ignores any exception from the screen.
                    Screeny.HandleBLOCKEDMouseUp(tempX, tempY, e.Button)
                Catch e1 As Exception
                End Try
            End If
            Exit Sub
        End If

        Buisy = True
        ' Any left or right release ends the click state. Only a right release clears
        ' RightMousePressed.
        MouseClicked = False
        DrawMod.MouseClicked = False
        If e.Button = Windows.Forms.MouseButtons.Right Then RightMousePressed = False
        Dim tempX2, tempY2 As Int32
        If windowsTxtFormPlease = True Then
            tempX2 = e.X
            tempY2 = e.Y
        Else
            tempX2 = e.X - System.Windows.Forms.Screen.FromControl(Me).Bounds.X
            tempY2 = e.Y - System.Windows.Forms.Screen.FromControl(Me).Bounds.Y
        End If
        If doubleSize = True Then
            tempX2 = CInt(tempX2 * doubleModX)
            tempY2 = CInt(tempY2 * doubleModY)
        End If
        LastMouseX = tempX2
        LastMouseY = tempY2
        ' HandleMouseUp gets the raw MouseButtons value, not the 1 and 2 codes that MouseDown
        ' passes.
        Dim ExitValue As ScreenReturnClass = Screeny.HandleMouseUp(tempX2, tempY2, e.Button)

        If ExitValue.NewScreen > 0 Then
            If ExitValue.OpenPopUp = True Then
                If IsNothing(StoredScreeny) Then StoredScreeny = Screeny
            Else
                Screeny.Dispose()
                Screeny = Nothing
            End If
            If ExitValue.NewScreen = 1 And TGame.ModIntroType <> 0 Then
                ExitValue.NewScreen = 12
            End If
            If ExitValue.NewScreen = 24 Then Screeny = New ManagementScreenClass(Game, Me)
            If ExitValue.NewScreen = 12 Then Screeny = New FirstScreenClass2(Game, Me, True)
            If ExitValue.NewScreen = 13 Then Screeny = New GameLoopScreenClass2(Game, Me, True)
            If ExitValue.NewScreen = 14 Then Screeny = New MessagePopUpScreenClass2(Game, Me)
            If ExitValue.NewScreen = 16 Then Screeny = New HistoryScreenClass2(Game, Me)
            If ExitValue.NewScreen = 15 Then Screeny = New SFScreenClass2(Game, Me, True)
            If ExitValue.NewScreen = 11 Then Screeny = New PlayScreenClass2(Game, Me)

            If ExitValue.NewScreen = 17 Then Screeny = New SimpleEditScreenClass(Game, Me)
            If ExitValue.NewScreen = 25 Then Screeny = New SS_ScreenClass(Game, Me)
            If ExitValue.NewScreen = 18 Then Screeny = New SimpleTroopTypeScreenClass(Game, Me)
            If ExitValue.NewScreen = 19 Then Screeny = New SimpleHisScreenClass(Game, Me)
            If ExitValue.NewScreen = 20 Then Screeny = New SimpleOfficerScreenClass(Game, Me)
            If ExitValue.NewScreen = 21 Then Screeny = New SimpleMapScreenClass(Game, Me)
            If ExitValue.NewScreen = 22 Then Screeny = New DynamicCinematicsScreenClass(Game, Me)
            If ExitValue.NewScreen = 23 Then Screeny = New RandomScreenClass2(Game, Me)
            If ExitValue.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If ExitValue.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If ExitValue.NewScreen = 1 Then Screeny = New FirstScreenClass(Game, Me)
            If ExitValue.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me)
            If ExitValue.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If ExitValue.NewScreen = 6 Then Screeny = New HistoryScreenClass(Game)
            If ExitValue.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If ExitValue.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me)
            If ExitValue.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            If ExitValue.NewScreen = 10 Then Screeny = New MessagePopUpScreenClass(Game, Me)
            PaintScreeny()
            ExitValue.flag = False
        ElseIf ExitValue.ClosePopUp = True Then
            Screeny.Dispose()
            Screeny = Nothing
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.MapPopupMode = False
            Game.EditObj.TempCoordList = New CoordList
            Game.EditObj.MyDelegate()
            Screeny.FlagAllIncludingRefresh()
            PaintScreeny()
            Buisy = False
            Timer1_Tick(sender, e)
            Exit Sub 'recursive
        End If

        If ExitValue.flag = True Then
            PaintScreeny()
        End If
        Buisy = False

    End Sub

    ''' <summary>
    ''' Leaving the form clears only the DrawMod copy of the click flag. The form's own MouseClicked
    ''' keeps its value until a button is released.
    ''' </summary>
    Private Sub Form1_mouseleave(sender As Object, e As EventArgs) Handles MyBase.MouseLeave

        If StartupPhase < 2 Then
            Exit Sub
        End If
        DrawMod.MouseClicked = False


    End Sub
    ''' <summary>
    ''' Tooltip bookkeeping runs on every move, even while busy. The move is forwarded to the screen
    ''' only when no other handler is running.
    ''' </summary>
    Private Sub Form1_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove

        ' Resetting the counter keeps the tooltip hidden for at least seven more timer ticks.
        CheckMouseMove = 0
        Dim tempX, tempY As Int32
        If windowsTxtFormPlease = True Then
            tempX = e.X
            tempY = e.Y
        Else
            tempX = e.X - System.Windows.Forms.Screen.FromControl(Me).Bounds.X
            tempY = e.Y - System.Windows.Forms.Screen.FromControl(Me).Bounds.Y
        End If

        If doubleSize = True Then
            tempX = CInt(tempX * doubleModX)
            tempY = CInt(tempY * doubleModY)
        End If
        'there is a small but extremely annoying thing: if you leave the mouse over the screen with the toolip visible this tooltip gets invisible after a while.
        'this happens if you leave the form so you cannot inititiate your own timer since doObj.update in that timer is paused due to the inactive form.
        'hence we ar going to prevent this next:
        If StartupPhase < 2 Then
            Exit Sub
        End If
        If IsNothing(LastTipText) = True Then LastTipText = ""
        If IsNothing(Game.EditObj.TipText) = True Then Game.EditObj.TipText = ""
        ' The tip is hidden if its text changed while visible, or if the previous pointer position
        ' differs from the anchor by 20 or more on either axis. For example, an anchor of (100,
        ' 100) and a previous position of (125, 105) hides it. An anchor of (0, 0) counts as
        ' unset.
        If LastTipText <> Game.EditObj.TipText And Game.EditObj.MouseOverVisible = True Then
            CheckMouseMove = 0
            Game.EditObj.MouseOverVisible = False
            LastTipText = Game.EditObj.TipText
            LastTipTextX = tempX
            LastTipTextY = tempY
        ElseIf Not (Abs(LastTipTextX - LastMouseX) < 20 And Abs(LastTipTextY - LastMouseY) < 20) And (LastTipTextX > 0 Or LastTipTextY > 0) Then
            Game.EditObj.MouseOverVisible = False
            CheckMouseMove = 0
            LastTipTextX = tempX
            LastTipTextY = tempY
        End If
        If Buisy = True Then
            Exit Sub
        End If
        Buisy = True
        ' Hover coordinates are reset to -1 before each dispatch so values from an earlier move do
        ' not carry over.
        Game.EditObj.MouseOverX = -1
        Game.EditObj.MouseOverY = -1
        LastMouseX = tempX
        LastMouseY = tempY
        Dim ExitValue As ScreenReturnClass = Screeny.HandleMouseMove(tempX, tempY)
        If ExitValue.flag = True Then
            PaintScreeny()
        End If
        Buisy = False

        ' While the lock is on and the form has focus, the cursor is confined to the form bounds,
        ' and Clip is only reassigned when it differs. Without focus, the clip is released unless
        ' it already equals the primary screen. When the lock is turned off, the clip is released
        ' once.
        If Game.EditObj.mouseScreenLock = True Then
            currentlyInMouseLock = True
            If hasFocus = True Then
                If Not (Cursor.Clip.X = Bounds.X And Cursor.Clip.Y = Bounds.Y And Bounds.Width = Cursor.Clip.Width And Bounds.Height = Cursor.Clip.Height) Then
                    Cursor.Clip = Bounds
                End If
            Else
                If Not IsNothing(System.Windows.Forms.Cursor.Clip) Then
                    If hasFocus = False Then
                        If Not (Cursor.Clip.X = Screen.PrimaryScreen.Bounds.X And Cursor.Clip.Y = Screen.PrimaryScreen.Bounds.Y And Screen.PrimaryScreen.Bounds.Width = Cursor.Clip.Width And Screen.PrimaryScreen.Bounds.Height = Cursor.Clip.Height) Then
                            Cursor.Clip = Nothing
                        End If
                    End If
                End If
            End If
        ElseIf currentlyInMouseLock = True Then
            currentlyInMouseLock = False
            If Not IsNothing(Cursor.Clip) Then Cursor.Clip = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Every key press is marked handled. Allowed characters are appended to TextInputString:
    ''' digits, ASCII letters, codes 128 to 165, backspace, space, '@', '_' and '.'. Backspace is
    ''' appended as a character rather than removing one.
    ''' </summary>
    Private Sub Form1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress

        e.Handled = True
        If StartupPhase < 2 Then
            Exit Sub
        End If

        Dim Doit As Boolean = False

        If e.KeyChar >= "0"c And e.KeyChar <= "9"c Then Doit = True
        If e.KeyChar >= "A"c And e.KeyChar <= "Z"c Then Doit = True
        If e.KeyChar >= "a"c And e.KeyChar <= "z"c Then Doit = True
        If e.KeyChar >= ChrW(128) And e.KeyChar <= ChrW(165) Then Doit = True
        If e.KeyChar = ChrW(8) Or e.KeyChar = ChrW(32) Then Doit = True
        If e.KeyChar = "@"c Or e.KeyChar = "_"c Then Doit = True
        If e.KeyChar = "."c Or e.KeyChar = "."c Then Doit = True

        ' The text input grows even while another handler is busy, because this handler has no
        ' Buisy check.
        If Doit = True Then Game.EditObj.TextInputString &= e.KeyChar

    End Sub

    ''' <summary>
    ''' Sends the key code to HandleKeyPress and applies the returned screen change the same way the
    ''' mouse handlers do.
    ''' </summary>
    Private Sub Form1_Keydown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown


        If StartupPhase < 2 Then
            Exit Sub
        End If

        If Buisy = True Then
            Exit Sub
        End If
        Buisy = True

        TempKeyTest += 1
        If TempKeyTest = 2 Then
            TempKeyTest = TempKeyTest
        End If

        ' CInt(Val(...)) yields the Keys code number itself; Escape, for example, arrives as 27.
        Dim ExitValue As ScreenReturnClass = Screeny.HandleKeyPress(CInt(Val(e.KeyValue)))
        If ExitValue.NewScreen > 0 Then
            If ExitValue.OpenPopUp = True Then
                If IsNothing(StoredScreeny) Then StoredScreeny = Screeny

            Else
                Screeny.Dispose()
                Screeny = Nothing
            End If
            If ExitValue.NewScreen = 1 And TGame.ModIntroType <> 0 Then
                ExitValue.NewScreen = 12
            End If
            If ExitValue.NewScreen = 24 Then Screeny = New ManagementScreenClass(Game, Me)
            If ExitValue.NewScreen = 12 Then Screeny = New FirstScreenClass2(Game, Me, True)
            If ExitValue.NewScreen = 13 Then Screeny = New GameLoopScreenClass2(Game, Me, True)
            If ExitValue.NewScreen = 14 Then Screeny = New MessagePopUpScreenClass2(Game, Me)
            If ExitValue.NewScreen = 16 Then Screeny = New HistoryScreenClass2(Game, Me)
            If ExitValue.NewScreen = 15 Then Screeny = New SFScreenClass2(Game, Me, True)
            If ExitValue.NewScreen = 11 Then Screeny = New PlayScreenClass2(Game, Me)

            If ExitValue.NewScreen = 17 Then Screeny = New SimpleEditScreenClass(Game, Me)
            If ExitValue.NewScreen = 25 Then Screeny = New SS_ScreenClass(Game, Me)
            If ExitValue.NewScreen = 18 Then Screeny = New SimpleTroopTypeScreenClass(Game, Me)
            If ExitValue.NewScreen = 19 Then Screeny = New SimpleHisScreenClass(Game, Me)
            If ExitValue.NewScreen = 20 Then Screeny = New SimpleOfficerScreenClass(Game, Me)
            If ExitValue.NewScreen = 21 Then Screeny = New SimpleMapScreenClass(Game, Me)
            If ExitValue.NewScreen = 22 Then Screeny = New DynamicCinematicsScreenClass(Game, Me)

            If ExitValue.NewScreen = 23 Then Screeny = New RandomScreenClass2(Game, Me)
            If ExitValue.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If ExitValue.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If ExitValue.NewScreen = 1 Then Screeny = New FirstScreenClass(Game, Me)
            If ExitValue.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me)
            If ExitValue.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If ExitValue.NewScreen = 6 Then Screeny = New HistoryScreenClass(Game)
            If ExitValue.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If ExitValue.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me)
            If ExitValue.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            If ExitValue.NewScreen = 10 Then Screeny = New MessagePopUpScreenClass(Game, Me)
            PaintScreeny()
            ExitValue.flag = False
        ElseIf ExitValue.ClosePopUp = True Then
            Screeny.Dispose()
            Screeny = Nothing
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.MapPopupMode = False
            Game.EditObj.TempCoordList = New CoordList
            Game.EditObj.MyDelegate()
            Screeny.FlagAllIncludingRefresh()
            PaintScreeny()
            Buisy = False
            Timer1_Tick(sender, e)

            Exit Sub 'recursive
        End If

        If ExitValue.flag = True Then
            PaintScreeny()
        End If

        Buisy = False
    End Sub

    ''' <summary>
    ''' Key release goes to HandleKeyup with the same switching and popup logic as KeyDown.
    ''' </summary>
    Private Sub Form1_Keyup(sender As Object, e As KeyEventArgs) Handles MyBase.KeyUp

        If StartupPhase < 2 Then
            Exit Sub
        End If

        If Buisy = True Then
            Exit Sub
        End If

        Buisy = True
        Dim ExitValue As ScreenReturnClass = Screeny.HandleKeyup(CInt(Val(e.KeyValue)))
        If ExitValue.NewScreen > 0 Then
            If ExitValue.OpenPopUp = True Then
                If IsNothing(StoredScreeny) Then StoredScreeny = Screeny

            Else
                Screeny.Dispose()
                Screeny = Nothing
            End If
            If ExitValue.NewScreen = 1 And TGame.ModIntroType <> 0 Then
                ExitValue.NewScreen = 12
            End If
            If ExitValue.NewScreen = 24 Then Screeny = New ManagementScreenClass(Game, Me)
            If ExitValue.NewScreen = 12 Then Screeny = New FirstScreenClass2(Game, Me, True)
            If ExitValue.NewScreen = 13 Then Screeny = New GameLoopScreenClass2(Game, Me, True)
            If ExitValue.NewScreen = 14 Then Screeny = New MessagePopUpScreenClass2(Game, Me)
            If ExitValue.NewScreen = 16 Then Screeny = New HistoryScreenClass2(Game, Me)
            If ExitValue.NewScreen = 15 Then Screeny = New SFScreenClass2(Game, Me, True)
            If ExitValue.NewScreen = 11 Then Screeny = New PlayScreenClass2(Game, Me)

            If ExitValue.NewScreen = 17 Then Screeny = New SimpleEditScreenClass(Game, Me)
            If ExitValue.NewScreen = 25 Then Screeny = New SS_ScreenClass(Game, Me)
            If ExitValue.NewScreen = 18 Then Screeny = New SimpleTroopTypeScreenClass(Game, Me)
            If ExitValue.NewScreen = 19 Then Screeny = New SimpleHisScreenClass(Game, Me)
            If ExitValue.NewScreen = 20 Then Screeny = New SimpleOfficerScreenClass(Game, Me)
            If ExitValue.NewScreen = 21 Then Screeny = New SimpleMapScreenClass(Game, Me)
            If ExitValue.NewScreen = 22 Then Screeny = New DynamicCinematicsScreenClass(Game, Me)
            If ExitValue.NewScreen = 23 Then Screeny = New RandomScreenClass2(Game, Me)
            If ExitValue.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If ExitValue.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If ExitValue.NewScreen = 1 Then Screeny = New FirstScreenClass(Game, Me)
            If ExitValue.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me)
            If ExitValue.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If ExitValue.NewScreen = 6 Then Screeny = New HistoryScreenClass(Game)
            If ExitValue.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If ExitValue.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me)
            If ExitValue.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            If ExitValue.NewScreen = 10 Then Screeny = New MessagePopUpScreenClass(Game, Me)
            PaintScreeny()
            ExitValue.flag = False
        ElseIf ExitValue.ClosePopUp = True Then
            Screeny.Dispose()
            Screeny = Nothing
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.MapPopupMode = False
            Game.EditObj.TempCoordList = New CoordList
            Game.EditObj.MyDelegate()
            Screeny.FlagAllIncludingRefresh()
            PaintScreeny()
            Buisy = False
            Timer1_Tick(sender, e)

            Exit Sub 'recursive
        End If
        If ExitValue.flag = True Then
            PaintScreeny()
        End If

        Buisy = False
    End Sub
    ''' <summary>
    ''' Lets other code ask the current screen to rebuild and then repaint. The request is ignored,
    ''' not queued, while another handler is busy or before startup ends.
    ''' </summary>
    Public Sub DoRefresh()
        If StartupPhase < 2 Then
            Exit Sub
        End If

        If Buisy = True Then
            Exit Sub
        End If

        Buisy = True
        Screeny.DoRefresh()
        PaintScreeny()
        Buisy = False

    End Sub
    ''' <summary>
    ''' Counts wheel notches in EditObj.MouseWheel for the screens to read. A change of direction
    ''' resets the count to zero first: up, up gives 2, then one notch down gives -1. Wheel input is
    ''' dropped while busy.
    ''' </summary>
    Private Sub Form1_MouseWheel(sender As Object, e As MouseEventArgs) Handles MyBase.MouseWheel

        If StartupPhase < 2 Then
            Exit Sub
        End If

        If Buisy = True Then
            Exit Sub
        End If

        If e.Delta > 0 Then
            If Game.EditObj.MouseWheel < 0 Then Game.EditObj.MouseWheel = 0
            Game.EditObj.MouseWheel += 1
        ElseIf e.Delta < 0 Then
            If Game.EditObj.MouseWheel > 0 Then Game.EditObj.MouseWheel = 0
            Game.EditObj.MouseWheel -= 1
        End If

    End Sub
    ''' <summary>
    ''' The interval is reset to 50 ms on each tick, then changed below for slow AI turns or fast
    ''' scrolling.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        Timer1.Interval = 50
        If Not IsNothing(Game) Then
            If Not IsNothing(Game.Data) Then
                ' During a hidden AI move the tick slows to 250 ms. The RegimeCounter test keeps
                ' the RegimeObj index within range.
                If Game.Data.Turn > -1 Then
                    If Game.Data.DontShowAIMove = True Then
                        If Game.Data.RegimeCounter >= Game.Data.Turn Then
                            If (Game.Data.RegimeObj(Game.Data.Turn).AI) Then
                                Timer1.Interval = 250
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Until startup ends, the form covers the primary screen and is maximized when full
        ' screen. Startup later shrinks it to the centered area when windowed.
        If StartupPhase < 2 Then
            If FullScreen = True Then
                WindowState = FormWindowState.Maximized
            End If
            Me.Bounds = Screen.PrimaryScreen.Bounds
        End If
        ' The first tick runs Startup synchronously. Phase 1 makes ticks arriving during its
        ' DoEvents calls return at once instead of starting a second load.
        If StartupPhase = 0 Then
            StartupPhase = 1
            Startup()
            Exit Sub
        ElseIf StartupPhase < 2 Then
            Exit Sub
        End If

        CollectCount = CollectCount + 1

        ' MouseWheelWait counts down by one each tick and stops at zero, even when the rest of the
        ' tick is skipped as busy.
        Game.EditObj.MouseWheelWait -= 1

        If Game.EditObj.MouseWheelWait < 0 Then Game.EditObj.MouseWheelWait = 0


        If Buisy = True Then
            Exit Sub
        End If
        Buisy = True

        SoundMod.dssTimer(Game.EditObj)


        ' After the pointer has rested for seven ticks (about 350 ms at 50 ms), the tooltip is
        ' made visible.
        If Game.EditObj.MouseOverVisible = False And Game.EditObj.ShowMouseOver = True Then
            CheckMouseMove += 1
            If CheckMouseMove > 6 Then
                Game.EditObj.MouseOverVisible = True
            End If
        End If
        ' The tooltip text is saved before HandleTooltip runs so a change can be detected after
        ' the timer handlers.
        Dim s1 As String = Game.EditObj.TipText

        Screeny.HandleTooltip(LastMouseX, LastMouseY, False)

        If Not IsNothing(Game.EditObj.TipText) Then
            If Game.EditObj.TipText <> LastTipText Then
                'we dont want the tooltip to change immediately!
                LastTipText = Game.EditObj.TipText
                LastTipTextX = LastMouseX
                LastTipTextY = LastMouseY
            End If
        End If


        ' CounterAlpha pulses between 127 and 255 in steps of 32: 127, 159, 191, 223, 255 (287 is
        ' capped), then 223, 191, 159, 127 (95 is raised back). CounterAlpha2 holds the direction.
        If Game.EditObj.CounterAlpha2 < 1 Then
            If Game.EditObj.CounterAlpha < 128 Then Game.EditObj.CounterAlpha = 127   'ugly but speedy
            Game.EditObj.CounterAlpha += 32
            If Game.EditObj.CounterAlpha > 255 Then
                Game.EditObj.CounterAlpha = 255
                Game.EditObj.CounterAlpha2 = 1
            End If
        Else
            Game.EditObj.CounterAlpha -= 32
            If Game.EditObj.CounterAlpha < 128 Then
                Game.EditObj.CounterAlpha = 127  'ugly but speedy
                Game.EditObj.CounterAlpha2 = 0
            End If
        End If

        ' The tick has no mouse event, so the cursor position is read directly and made relative
        ' to the form's top-left corner.
        Dim tempX, tempY As Int32
        If FullScreen = True Then
            tempX = System.Windows.Forms.Cursor.Position.X - Bounds.X
            tempY = System.Windows.Forms.Cursor.Position.Y - Bounds.Y
        Else
            tempX = System.Windows.Forms.Cursor.Position.X - Bounds.X
            tempY = System.Windows.Forms.Cursor.Position.Y - Bounds.Y
        End If
        ' Edge scrolling runs only in full screen with focus. TempInt widens the trigger border
        ' when scaled pointer positions skip pixels: at 50%, doubleModX is 2, so form x 1919
        ' becomes 3838 against a 3840-wide game, and 3838 >= 3840 - 2 still scrolls.
        If FullScreen = True And hasFocus = True Then
            Dim TempInt As Int32 = 1
            If doubleSize = True Then
                tempX = CInt(tempX * doubleModX)
                tempY = CInt(tempY * doubleModY)
                If doubleModX >= 2 Then TempInt = CInt(doubleModX)
            End If
            If FullScreen = True Then
                Game.EditObj.ScrollDir = 0
                ' Side scrolling is turned off in the bottom 310 game rows, or 90 when GuiDown is
                ' set. Direction codes are 1 top, 2 right, 3 bottom and 4 left. Later tests win,
                ' so the top-left corner gives 4 and the top-right gives 1.
                Dim Td As Int32 = 310
                If Game.EditObj.GuiDown Then Td = 90
                If tempX >= Game.ScreenWidth - TempInt And tempY < Game.ScreenHeight - Td Then Game.EditObj.ScrollDir = 2
                If tempY >= Game.ScreenHeight - TempInt Then Game.EditObj.ScrollDir = 3
                If tempY <= 1 Then Game.EditObj.ScrollDir = 1
                If tempX <= 1 And tempY < Game.ScreenHeight - Td Then Game.EditObj.ScrollDir = 4
            Else
                Game.EditObj.ScrollDir = 0
                If tempX >= Game.ScreenWidth - TempInt Then Game.EditObj.ScrollDir = 2
                If tempY >= Game.ScreenHeight - TempInt Then Game.EditObj.ScrollDir = 3
                If tempY <= 1 Then Game.EditObj.ScrollDir = 1
                If tempX <= 1 Then Game.EditObj.ScrollDir = 4
            End If
        Else
            Game.EditObj.ScrollDir = 0
        End If


        ' HandleTimerWheel runs first, and HandleTimer only runs when it asked for no repaint.
        ' While scrolling, the interval drops to 1 ms, or 15 ms for Product 6 and above.
        Dim ExitValue As ScreenReturnClass = Screeny.HandleTimerWheel(LastMouseX, LastMouseY)
        If ExitValue.flag = False Then
            If Game.EditObj.ScrollDir > 0 Then
                Timer1.Interval = 1
                If Game.Data.Product >= 6 Then Timer1.Interval = 15
            End If
            ExitValue = Screeny.HandleTimer()
        End If

        ' If the timer handlers changed the tooltip text without switching screens, EmpireStyle
        ' repaints only the tooltip layer. Otherwise the whole screen is flagged and repainted
        ' below.
        If ExitValue.NewScreen <= 0 And ExitValue.ClosePopUp = False And s1 <> Game.EditObj.TipText Then
            LastTipX = LastMouseX
            LastTipY = LastMouseY
            If Game.EmpireStyle = True Then
                tempOnlyToolTip = True
                PaintScreeny()
                tempOnlyToolTip = False
            Else
                Screeny.FlagAll()
                ExitValue.flag = True
            End If
        End If


        If ExitValue.NewScreen > 0 Then
            If ExitValue.OpenPopUp = True Then
                ' As in the input handlers, only the first popup stores the screen beneath it.
                If IsNothing(StoredScreeny) Then StoredScreeny = Screeny
            Else
                Screeny.Dispose()
                Screeny = Nothing
            End If
            If ExitValue.NewScreen = 1 And TGame.ModIntroType <> 0 Then
                ExitValue.NewScreen = 12
            End If
            If ExitValue.NewScreen = 24 Then Screeny = New ManagementScreenClass(Game, Me)
            If ExitValue.NewScreen = 12 Then Screeny = New FirstScreenClass2(Game, Me, True)
            If ExitValue.NewScreen = 13 Then Screeny = New GameLoopScreenClass2(Game, Me, True)
            If ExitValue.NewScreen = 14 Then Screeny = New MessagePopUpScreenClass2(Game, Me)
            If ExitValue.NewScreen = 16 Then Screeny = New HistoryScreenClass2(Game, Me)
            If ExitValue.NewScreen = 15 Then Screeny = New SFScreenClass2(Game, Me, True)
            If ExitValue.NewScreen = 11 Then Screeny = New PlayScreenClass2(Game, Me)

            If ExitValue.NewScreen = 17 Then Screeny = New SimpleEditScreenClass(Game, Me)
            If ExitValue.NewScreen = 25 Then Screeny = New SS_ScreenClass(Game, Me)
            If ExitValue.NewScreen = 18 Then Screeny = New SimpleTroopTypeScreenClass(Game, Me)
            If ExitValue.NewScreen = 19 Then Screeny = New SimpleHisScreenClass(Game, Me)
            If ExitValue.NewScreen = 20 Then Screeny = New SimpleOfficerScreenClass(Game, Me)
            If ExitValue.NewScreen = 21 Then Screeny = New SimpleMapScreenClass(Game, Me)
            If ExitValue.NewScreen = 22 Then Screeny = New DynamicCinematicsScreenClass(Game, Me)
            If ExitValue.NewScreen = 23 Then Screeny = New RandomScreenClass2(Game, Me)
            If ExitValue.NewScreen = 3 Then Screeny = New PlayScreenClass(Game, Me)
            If ExitValue.NewScreen = 2 Then Screeny = New MainEditScreenClass(Game, Me)
            If ExitValue.NewScreen = 1 Then Screeny = New FirstScreenClass(Game, Me)
            If ExitValue.NewScreen = 4 Then Screeny = New GameLoopScreenClass(Game, Me)
            If ExitValue.NewScreen = 5 Then Screeny = New CombatScreenClass(Game)
            If ExitValue.NewScreen = 6 Then Screeny = New HistoryScreenClass(Game)
            If ExitValue.NewScreen = 7 Then Screeny = New EventScreenClass(Game, Me)
            If ExitValue.NewScreen = 8 Then Screeny = New SFScreenClass(Game, Me)
            If ExitValue.NewScreen = 9 Then Screeny = New StatsScreenClass(Game)
            If ExitValue.NewScreen = 10 Then Screeny = New MessagePopUpScreenClass(Game, Me)
            PaintScreeny()
            ExitValue.flag = False

        ElseIf ExitValue.ClosePopUp = True Then
            Screeny.Dispose()
            Screeny = Nothing
            Screeny = StoredScreeny
            StoredScreeny = Nothing
            Game.EditObj.MapPopupMode = False
            Game.EditObj.TempCoordList = New CoordList
            Game.EditObj.MyDelegate()
            Screeny.FlagAllIncludingRefresh()
            PaintScreeny()
            Buisy = False
            Timer1_Tick(sender, e)

            Exit Sub 'recursive
        End If
        If ExitValue.flag = True Then
            PaintScreeny()
        End If
        Buisy = False

    End Sub
    ''' <summary>
    ''' Full-area repaint in game coordinates. For example, a 1920x1080 form at 0.5 asks for (0, 0,
    ''' 960, 540). Nothing is drawn while unfocused when noDrawNoFocus is set.
    ''' </summary>
    Public Sub PaintScreeny()

        If hasFocus = False And Game.noDrawNoFocus = True Then
            Exit Sub
        End If
        If doubleSize = True Then
            PaintScreeny(New Rectangle(0, 0, CInt(Width * doubleModX), CInt(Height * doubleModY)))
        Else
            PaintScreeny(New Rectangle(0, 0, Width, Height))

        End If


    End Sub

    ''' <summary>
    ''' hasFocus is set before the startup check so early focus is still remembered. Muted sound
    ''' comes back outside the editor, and the screen is repainted because drawing may have been
    ''' skipped while unfocused.
    ''' </summary>
    Private Sub Form1_GotFocus(sender As Object, e As EventArgs) Handles MyBase.GotFocus
        hasFocus = True
        If StartupPhase < 2 Then
            Exit Sub
        End If

        If SoundMod.NOSOUND = True Then
            If Not IsNothing(Game) Then
                If Not IsNothing(Game.EditObj) Then
                    If Game.EditObj.InEditor = False Then
                        SoundMod.NOSOUND = False
                        SoundMod.RestartLastBackground(Game.EditObj)
                    End If
                End If
            End If
        End If

        If Buisy = False Then

            Buisy = True
            PaintScreeny()
            Buisy = False
        End If
    End Sub

    ''' <summary>
    ''' Losing focus stops background and event sound and mutes it, unless a system popup took the
    ''' focus.
    ''' </summary>
    Private Sub Form1_LostFocus(sender As Object, e As EventArgs) Handles MyBase.LostFocus
        hasFocus = False
        If StartupPhase < 2 Then
            Exit Sub
        End If

        If Game.EditObj.systemPopup = True Then Exit Sub

        If SoundMod.NOSOUND = False Then
            SoundMod.STopEventBackground()
            SoundMod.STopEventWave()
            SoundMod.NOSOUND = True
        End If

    End Sub

    ''' <summary>
    ''' rect is in game coordinates. Nothing is drawn when the screen has no bitmap of its own, or
    ''' when the form is unfocused and noDrawNoFocus is set. High-speed mode copies through the
    ''' CopyToForm2 helpers; otherwise a Graphics on the window handle draws directly.
    ''' </summary>
    Public Sub PaintScreeny(rect As rectangle)
        If Screeny.HasOwnBitmap = False Then Exit Sub
        If hasFocus = False And Game.noDrawNoFocus = True Then
            Exit Sub
        End If
        If TGame.EditObj.highGfxSpeedOn = True Then
            If doubleSize = True Then
                Dim tempbmp As bitmap

                tempbmp = Screeny.Paint(tempOnlyToolTip)

                Dim ownGraphic2 As Graphics
                Dim Failure As Boolean = False
                If IsNothing(sbmp) Then
                    Failure = True
                Else
                    ' The back buffer is created when missing and rebuilt whenever the form has
                    ' been resized since the last scaled paint.
                    If sbmp.Width <> Width Or sbmp.Height <> Height Then
                        Failure = True
                    End If
                End If

                If Failure = True Then
                    sbmp = New bitmap(Width, Height, Imaging.PixelFormat.Format32bppPArgb)
                End If
                ' At exactly 200% with even dimensions, CopyPerLine_DOUBLE expands each pixel into
                ' the back buffer; a 960x540 picture fills 1920x1080. Odd sizes and other
                ' percentages fall back to a scaled draw.
                If TGame.EditObj.DoubleSizePercentage = 200 And tempbmp.Width Mod 2 = 0 And tempbmp.Height Mod 2 = 0 Then
                    CopyPerLine_DOUBLE(tempbmp, sbmp, 0, 0, tempbmp.Width, tempbmp.Height, 0, 0)
                Else
                    ownGraphic2 = Graphics.FromImage(sbmp)
                    ' SourceCopy overwrites pixels instead of blending. 75% switches to bicubic
                    ' interpolation; other sizes use bilinear.
                    ownGraphic2.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                    ownGraphic2.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
                    ownGraphic2.SmoothingMode = Drawing2D.SmoothingMode.None
                    ownGraphic2.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                    ownGraphic2.InterpolationMode = Drawing2D.InterpolationMode.Bilinear
                    If TGame.EditObj.DoubleSizePercentage = 75 Then ownGraphic2.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    DrawSimplePart2(ownGraphic2, tempbmp, New Rectangle(0, 0, tempbmp.Width, tempbmp.Height), New Rectangle(0, 0, Width, Height))
                    ownGraphic2.Dispose()
                End If

                CopyToForm2(sbmp, Me)
            ElseIf Not (rect.X = 0 And rect.Y = 0 And rect.Width = Width And rect.Height = Height) Then
                Dim tempbmp As bitmap

                tempbmp = Screeny.Paint(tempOnlyToolTip)
                CopyToForm2rect(tempbmp, Me, rect)
            Else
                Dim tempbmp As bitmap

                tempbmp = Screeny.Paint(tempOnlyToolTip)
                CopyToForm2(tempbmp, Me)

            End If

        Else
            Dim ownGraphic As Graphics
            ' A Graphics taken from the window handle draws straight onto the window, outside any
            ' WM_PAINT cycle.
            ownGraphic = Graphics.FromHwnd(Handle)
            ownGraphic.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            ownGraphic.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
            ownGraphic.SmoothingMode = Drawing2D.SmoothingMode.None
            ownGraphic.PixelOffsetMode = Drawing2D.PixelOffsetMode.None

            If doubleSize = True Then
                ownGraphic.InterpolationMode = Drawing2D.InterpolationMode.Bilinear
                Dim tempbmp As bitmap
                tempbmp = Screeny.Paint(tempOnlyToolTip)
                ' The source rectangle is in game pixels and the destination divides by doubleModX
                ' back to form pixels. At 0.5, (0, 0, 960, 540) fills (0, 0, 1920, 1080).
                DrawSimplePart2(ownGraphic, tempbmp, rect, New Rectangle(CInt(rect.X / doubleModX), CInt(rect.Y / doubleModY), CInt(rect.Width / doubleModX), CInt(rect.Height / doubleModY)))
            Else

                ownGraphic.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor


                ' Part of the form is drawn with DrawSimplePart; the whole form is drawn in one
                ' call.
                If Not (rect.X = 0 And rect.Y = 0 And rect.Width = Width And rect.Height = Height) Then
                    Dim tempbmp As bitmap
                    tempbmp = Screeny.Paint(tempOnlyToolTip)
                    DrawSimplePart(ownGraphic, tempbmp, rect)
                ElseIf TGame.EditObj.highGfxSpeedOn = True Then
                    Dim tempbmp As bitmap
                    tempbmp = Screeny.Paint(tempOnlyToolTip)
                    CopyToForm2(tempbmp, Me)
                Else
                    Dim tempbmp As bitmap
                    tempbmp = Screeny.Paint(tempOnlyToolTip)
                    DrawSimple(ownGraphic, tempbmp, 0, 0)
                End If
            End If
            ' The compositing mode is set back to SourceOver before the Graphics is released.
            ownGraphic.CompositingMode = Drawing2D.CompositingMode.SourceOver
            ownGraphic.Dispose()
            ownGraphic = Nothing
        End If
    End Sub

    Private Sub Form1_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint

    End Sub

    End Class
