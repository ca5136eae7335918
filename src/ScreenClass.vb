''' <summary>
''' A screen Form1 shows: a background (OwnBackground) and windows placed on it, kept in lists by
''' id (ids start at 1; 0 and -1 mean none). Paint puts the windows over the background, plus the
''' tooltip, in OwnBitmap. Input is passed to the top window under the mouse (clicks, moves,
''' wheel, tooltips) or to all windows (keys, ticks, mouse up); their commands 3, 5 and 6 become
''' the ScreenReturnClass Form1 acts on (RunCommands, ScreenClass.CommandLoop.vb). Screens with their own
''' layout override the handlers.
''' </summary>
Public Class ScreenClass
    Public Game As GameClass
    Public FormRef As Form1
    Public OwnBackground As Bitmap
    Public OwnBitmap As Bitmap

    Public WindowList() As WindowClass = New WindowClass(0) {}
    Public WindowCounter As Integer = -1
    Public WindowFlag() As Boolean = New Boolean(0) {}
    Public WindowX() As Integer = New Integer(0) {}
    Public WindowY() As Integer = New Integer(0) {}
    Public WindowW() As Integer = New Integer(0) {}
    Public WindowH() As Integer = New Integer(0) {}
    Public WindowID() As Integer = New Integer(0) {}
    Dim LastWindowID As Integer
    ''' <summary>Id of the window showing a highlighted part (0 = none).</summary>
    Public LastOverlayWindow As Integer
    ''' <summary>The mouse is over the minimize / quit button at the top right.</summary>
    Public doMinimize As Boolean
    Public doQuit As Boolean
    Public AllowRightMouse As Boolean
    Dim TipX, TipY As Integer

    Public Sub New(ByRef tGame As GameClass, Optional ByVal tBackground As Integer = -1, Optional ByVal tFormRef As Form1 = Nothing)
        Game = tGame
        FormRef = If(IsNothing(tFormRef), tGame.FormRef, tFormRef)
        OwnBackground = New Bitmap(Math.Max(1, ScreenWidth), Math.Max(1, ScreenHeight), Imaging.PixelFormat.Format32bppPArgb)
        OwnBackground.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        Dim g As Graphics = Graphics.FromImage(OwnBackground)
        g.Clear(Color.Black)
        If tBackground > -1 Then DrawMod.DrawScaled(g, BitmapStore.GetBitmap(tBackground), 0, 0, ScreenWidth, ScreenHeight)
        g.Dispose()
    End Sub

    Public ReadOnly Property ScreenWidth As Integer
        Get
            Return Game.ScreenWidth
        End Get
    End Property

    Public ReadOnly Property ScreenHeight As Integer
        Get
            Return Game.ScreenHeight
        End Get
    End Property

    Public Property EditObj As EditClass
        Get
            Return Game.EditObj
        End Get
        Set(ByVal value As EditClass)
            Game.EditObj = value
        End Set
    End Property

    Public Property Data As DataClass
        Get
            Return Game.Data
        End Get
        Set(ByVal value As DataClass)
            Game.Data = value
        End Set
    End Property

    Public ReadOnly Property AppPath As String
        Get
            Return Game.AppPath
        End Get
    End Property

    Public ReadOnly Property ModIntroType As Integer
        Get
            Return Game.ModIntroType
        End Get
    End Property

    Public Function AddWindow(ByVal tWindow As WindowClass, ByVal tx As Integer, ByVal ty As Integer, ByVal tw As Integer, ByVal th As Integer) As Integer
        WindowCounter += 1
        ReDim Preserve WindowList(WindowCounter)
        ReDim Preserve WindowFlag(WindowCounter)
        ReDim Preserve WindowX(WindowCounter)
        ReDim Preserve WindowY(WindowCounter)
        ReDim Preserve WindowW(WindowCounter)
        ReDim Preserve WindowH(WindowCounter)
        ReDim Preserve WindowID(WindowCounter)
        LastWindowID += 1
        WindowList(WindowCounter) = tWindow
        WindowFlag(WindowCounter) = True
        WindowX(WindowCounter) = tx
        WindowY(WindowCounter) = ty
        WindowW(WindowCounter) = tw
        WindowH(WindowCounter) = th
        WindowID(WindowCounter) = LastWindowID
        Return LastWindowID
    End Function

    Public Sub RemoveWindow(ByVal tid As Integer)
        Dim nr As Integer = -1
        For i As Integer = 0 To WindowCounter
            If WindowID(i) = tid Then nr = i
        Next
        If nr = -1 Then Exit Sub
        WindowList(nr).Dispose()
        If LastOverlayWindow = tid Then LastOverlayWindow = 0
        For i As Integer = nr To WindowCounter - 1
            WindowList(i) = WindowList(i + 1)
            WindowFlag(i) = WindowFlag(i + 1)
            WindowX(i) = WindowX(i + 1)
            WindowY(i) = WindowY(i + 1)
            WindowW(i) = WindowW(i + 1)
            WindowH(i) = WindowH(i + 1)
            WindowID(i) = WindowID(i + 1)
        Next
        WindowList(WindowCounter) = Nothing
        WindowCounter -= 1
    End Sub

    ''' <summary>
    ''' Slot of the window with this id. An id that is not (or no longer) in the list gives slot 0,
    ''' so a refresh sent for a panel a layout left out lands harmlessly on the first window.
    ''' </summary>
    Public Function GetNr(ByVal tid As Integer) As Integer
        For i As Integer = 0 To WindowCounter
            If WindowID(i) = tid Then Return i
        Next
        Return 0
    End Function

    ''' <summary>The first window of the given class, or Nothing.</summary>
    Public Function GetWindow(ByVal tType As Type) As WindowClass
        For i As Integer = 0 To WindowCounter
            If tType.IsInstanceOfType(WindowList(i)) Then Return WindowList(i)
        Next
        Return Nothing
    End Function

    ''' <summary>Slot of the top (last added) window whose inside (edges excluded) holds the point, or -1.</summary>
    Function WindowAt(ByVal x As Integer, ByVal y As Integer) As Integer
        For i As Integer = WindowCounter To 0 Step -1
            If x > WindowX(i) And x < WindowX(i) + WindowW(i) And y > WindowY(i) And y < WindowY(i) + WindowH(i) Then Return i
        Next
        Return -1
    End Function

    Public Sub ClearOverlaySpecificWindow(ByVal tid As Integer)
        For i As Integer = 0 To WindowCounter
            If WindowID(i) = tid Then
                If WindowList(i).ClearOverlay() Then WindowFlag(i) = True
            End If
        Next
        LastOverlayWindow = 0
    End Sub

    ''' <summary>The top window under the mouse takes the click (ClickWindows).</summary>
    Public Overridable Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Return ClickWindows(x, y, b)
    End Function

    Public Overridable Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Return KeyWindows(nr)
    End Function

    Public Overridable Function HandleTimer() As ScreenReturnClass
        Return TickWindows()
    End Function

    ''' <summary>Takes a window's repaint flag, then its commands; True when a command ends the event.</summary>
    Function TakeReturn(ByVal nr As Integer, ByVal wret As WindowReturnClass, ByVal tret As ScreenReturnClass) As Boolean
        If wret.Flag Then WindowFlag(nr) = True : tret.flag = True
        Return RunCommands(wret, tret)
    End Function

    Public Overridable Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim tret As New ScreenReturnClass
        Dim nr As Integer = WindowAt(x, y)
        For i As Integer = 0 To WindowCounter
            WindowList(i).MouseInThisWindow = (i = nr)
        Next
        If nr > -1 Then
            Dim wret As WindowReturnClass = WindowList(nr).HandleMouseMove(x - WindowX(nr), y - WindowY(nr))
            If LastOverlayWindow > 0 And LastOverlayWindow <> WindowID(nr) Then ClearOverlaySpecificWindow(LastOverlayWindow) : tret.flag = True
            If wret.Overlay Then LastOverlayWindow = WindowID(nr)
            TakeReturn(nr, wret, tret)
        ElseIf LastOverlayWindow > 0 Then
            ClearOverlaySpecificWindow(LastOverlayWindow)
            tret.flag = True
        End If
        Return tret
    End Function

    Public Overridable Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer, ByVal b As MouseButtons) As ScreenReturnClass
        Dim tret As New ScreenReturnClass
        Dim bnr As Integer = If(b = MouseButtons.Right, 2, 1)
        For i As Integer = WindowCounter To 0 Step -1
            If TakeReturn(i, WindowList(i).HandleMouseUp(x - WindowX(i), y - WindowY(i), bnr), tret) Then Return tret
        Next
        Return tret
    End Function

    ''' <summary>A release that came while Form1 was busy: the windows still hear it, nothing more.</summary>
    Public Overridable Sub HandleBLOCKEDMouseUp(ByVal x As Integer, ByVal y As Integer, ByVal b As MouseButtons)
        HandleMouseUp(x, y, b)
    End Sub

    Public Overridable Function HandleKeyup(ByVal nr As Integer) As ScreenReturnClass
        Dim tret As New ScreenReturnClass
        For i As Integer = WindowCounter To 0 Step -1
            If TakeReturn(i, WindowList(i).HandleKeyup(nr), tret) Then Return tret
        Next
        Return tret
    End Function

    ''' <summary>
    ''' Hands the wheel turns counted in EditObj.MouseWheel to the part under the mouse. Turns no
    ''' part takes are dropped.
    ''' </summary>
    Public Overridable Function HandleTimerWheel(ByVal x As Integer, ByVal y As Integer) As ScreenReturnClass
        Dim tret As New ScreenReturnClass
        If Game.EditObj.MouseWheel = 0 Or Game.EditObj.MouseWheelWait > 0 Then Return tret
        Dim nr As Integer = WindowAt(x, y)
        If nr > -1 Then
            Dim w As WindowClass = WindowList(nr)
            Dim p As Integer = w.SubPartAt(x - WindowX(nr), y - WindowY(nr))
            If p > -1 Then
                If w.SubPartList(p).HandleTimerWheel(x - WindowX(nr) - w.SubPartX(p), y - WindowY(nr) - w.SubPartY(p), w) Then
                    w.SubPartFlag(p) = True
                    WindowFlag(nr) = True
                    tret.flag = True
                End If
            End If
        End If
        Game.EditObj.MouseWheel = 0
        Return tret
    End Function

    ''' <summary>
    ''' Clears the tip (unless skipReset) and, once Form1 has made tooltips visible, asks the window
    ''' under the mouse for one, so the tip text changes exactly when a tooltip must be drawn.
    ''' </summary>
    Public Overridable Sub HandleTooltip(ByVal x As Integer, ByVal y As Integer, Optional ByVal skipReset As Boolean = False)
        If Not skipReset Then
            Game.EditObj.TipText = ""
            Game.EditObj.TipTitle = ""
            Game.EditObj.TipButton = False
        End If
        If Not Game.EditObj.MouseOverVisible Then Exit Sub
        TipX = x
        TipY = y
        Dim nr As Integer = WindowAt(x, y)
        If nr > -1 Then WindowList(nr).HandleToolTip(x - WindowX(nr), y - WindowY(nr))
    End Sub

    ''' <summary>
    ''' Redraws the flagged parts of every window, then puts background, windows, button hover and
    ''' tooltip together in OwnBitmap. onlyToolTip skips the windows' own repaint.
    ''' </summary>
    Public Overridable Function Paint(Optional ByVal onlyToolTip As Boolean = False) As Bitmap
        If IsNothing(OwnBitmap) Then
            OwnBitmap = New Bitmap(OwnBackground.Width, OwnBackground.Height, Imaging.PixelFormat.Format32bppPArgb)
            OwnBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        End If
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        DrawMod.DrawSimple(g, OwnBackground, 0, 0)
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        For i As Integer = 0 To WindowCounter
            If Not onlyToolTip Then WindowList(i).Paint() : WindowFlag(i) = False
            g.SetClip(New Rectangle(WindowX(i), WindowY(i), WindowW(i), WindowH(i)))
            DrawMod.DrawSimple(g, WindowList(i).OwnBitmap, WindowX(i), WindowY(i))
            g.ResetClip()
        Next
        If doMinimize Then DrawMod.DrawBlock(g, ScreenWidth - 52, 0, 24, 25, 255, 255, 255, 80)
        If doQuit Then DrawMod.DrawBlock(g, ScreenWidth - 28, 0, 24, 25, 255, 255, 255, 80)
        DrawToolTip(g)
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>The tip box: title and wrapped text in a dark frame beside the mouse, kept on screen.</summary>
    Sub DrawToolTip(ByVal g As Graphics)
        Dim title As String = Game.EditObj.TipTitle & ""
        Dim text As String = Game.EditObj.TipText & ""
        If Not Game.EditObj.MouseOverVisible Or (title = "" And text = "") Then Exit Sub
        Dim tsize As SizeF = If(title = "", New SizeF(0, 0), g.MeasureString(title, Game.BradatroFont4))
        Dim bsize As SizeF = If(text = "", New SizeF(0, 0), g.MeasureString(text, Game.BradatroFont5, 360))
        Dim w As Integer = CInt(Math.Max(tsize.Width, bsize.Width)) + 12
        Dim h As Integer = CInt(tsize.Height + bsize.Height) + 10
        Dim x As Integer = Math.Max(0, Math.Min(TipX + 16, ScreenWidth - w - 2))
        Dim y As Integer = Math.Max(0, Math.Min(TipY + 20, ScreenHeight - h - 2))
        If TipY + 20 > ScreenHeight - h - 2 Then y = Math.Max(0, TipY - h - 4)
        DrawMod.DrawBlock(g, x, y, w, h, 20, 20, 20, 225)
        DrawMod.DrawRectangle(g, x, y, w, h, 200, 200, 200, 255)
        If title <> "" Then DrawMod.DrawTextColoured(g, title, Game.BradatroFont4, x + 6, y + 5, Color.White)
        If text <> "" Then g.DrawString(text, Game.BradatroFont5, Brushes.WhiteSmoke, New RectangleF(x + 6, y + 5 + tsize.Height, bsize.Width + 2, bsize.Height + 2))
    End Sub

    ''' <summary>The windows rebuild their content (data may have changed) and are repainted.</summary>
    Public Overridable Sub DoRefresh()
        For i As Integer = 0 To WindowCounter
            WindowList(i).DoRefresh()
            WindowFlag(i) = True
        Next
    End Sub

    Public Sub FlagAll()
        For i As Integer = 0 To WindowCounter
            WindowFlag(i) = True
        Next
    End Sub

    ''' <summary>As DoRefresh, and every part of every window is repainted too.</summary>
    Public Sub FlagAllIncludingRefresh()
        DoRefresh()
        For i As Integer = 0 To WindowCounter
            WindowList(i).FlagAll()
        Next
    End Sub

    Public Function HasOwnBitmap() As Boolean
        Return Not IsNothing(OwnBackground)
    End Function

    ''' <summary>Kilobytes held by the screen's and its windows' bitmaps.</summary>
    Public Function GetMemorySize() As Integer
        Dim total As Integer = WindowClass.BitmapKB(OwnBackground) + WindowClass.BitmapKB(OwnBitmap)
        For i As Integer = 0 To WindowCounter
            total += WindowList(i).GetMemorySize()
        Next
        Return total
    End Function

    Public Overridable Sub Dispose()
        For i As Integer = WindowCounter To 0 Step -1
            WindowList(i).Dispose()
        Next
        WindowCounter = -1
        If Not IsNothing(OwnBitmap) Then OwnBitmap.Dispose() : OwnBitmap = Nothing
        If Not IsNothing(OwnBackground) Then OwnBackground.Dispose() : OwnBackground = Nothing
    End Sub
End Class
