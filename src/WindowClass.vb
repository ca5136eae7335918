''' <summary>
''' A window of a screen: its own bitmap (OwnBitmap) holding a background and the parts added to
''' it, plus mouse regions for tooltips. Parts are kept in lists by id (ids start at 1, so 0 can
''' mean "none"); SubPartFlag marks the parts Paint must redraw. The handlers return what the
''' screen must do (WindowReturnClass); windows override the ones they answer to.
''' </summary>
Public Class WindowClass
    Inherits MouseRegionsClass
    Public game As GameClass
    Public OwnBitmap As Bitmap
    ''' <summary>A copy of the background a window keeps to hand to its parts.</summary>
    Public BackBitmap As Bitmap
    Public NewGfx As Boolean
    ''' <summary>The window is one block the screen blits whole.</summary>
    Public BlockBlit As Boolean
    ''' <summary>The window is a map frame (its map part has been painted).</summary>
    Public mapframe As Boolean
    ''' <summary>Set by the screen on each mouse move: the mouse is inside this window.</summary>
    Public MouseInThisWindow As Boolean
    ''' <summary>The window this one lies over, and this one's place on it.</summary>
    Public LowerWindow As WindowClass
    Public LowerRect As Rectangle
    ''' <summary>The order dialog (Form3) hands its result to the window here; a tick takes it up.</summary>
    Public form3_returnInstruction As Boolean
    Public form3_data1 As Integer
    Public form3_orderResult As OrderResult

    Public SubPartList() As SubPartClass = New SubPartClass(0) {}
    Public SubPartCounter As Integer = -1
    Public SubPartID() As Integer = New Integer(0) {}
    Public SubPartX() As Integer = New Integer(0) {}
    Public SubPartY() As Integer = New Integer(0) {}
    Public SubPartW() As Integer = New Integer(0) {}
    Public SubPartH() As Integer = New Integer(0) {}
    ''' <summary>Above 0: the part shows its PaintOverlay look while the mouse is over it.</summary>
    Public SubPartOverlay() As Integer = New Integer(0) {}
    Public SubPartFlag() As Boolean = New Boolean(0) {}
    Dim LastSubPartID As Integer
    ''' <summary>Id of the part now shown highlighted (0 = none).</summary>
    Dim OverlayPartID As Integer

    ''' <summary>The screen bitmap and the window's place on it: the default background.</summary>
    Dim ScreenBitmap As Bitmap
    Dim ScreenX, ScreenY As Integer

    ''' <summary>
    ''' tw x th window with bitmap tBackBitmap (a BitmapStore id, -1 none) as background, or else
    ''' the part of tScreenBitmap at sx, sy. tStyle, the flags and the title are taken as the
    ''' callers pass them: each window draws its own frame and title.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tw As Integer, ByVal th As Integer, Optional ByVal tStyle As Integer = -1, Optional ByVal tBackBitmap As Integer = -1, Optional ByVal b6 As Boolean = False, Optional ByVal i7 As Integer = 0, Optional ByVal b8 As Boolean = True, Optional ByVal tTitle As String = "", Optional ByVal b10 As Boolean = True, Optional ByVal tScreenBitmap As Bitmap = Nothing, Optional ByVal sx As Integer = -1, Optional ByVal sy As Integer = -1, Optional ByVal b14 As Boolean = False)
        game = tGame
        ScreenBitmap = tScreenBitmap
        ScreenX = sx
        ScreenY = sy
        NewBackGroundAndClearAll(tw, th, tBackBitmap)
    End Sub

    Public ReadOnly Property formref As Form1
        Get
            Return game.FormRef
        End Get
    End Property

    ''' <summary>
    ''' Gives OwnBitmap a fresh background (bitmap nr scaled to fit, else the screen part, else
    ''' transparent) and flags every part for repainting. The same bitmap object is reused when the
    ''' size is unchanged.
    ''' </summary>
    Public Sub NewBackGroundAndClearAll(ByVal tw As Integer, ByVal th As Integer, Optional ByVal bitmapNr As Integer = -1)
        tw = Math.Max(1, tw)
        th = Math.Max(1, th)
        If IsNothing(OwnBitmap) OrElse OwnBitmap.Width <> tw OrElse OwnBitmap.Height <> th Then
            OwnBitmap = New Bitmap(tw, th, Imaging.PixelFormat.Format32bppPArgb)
            OwnBitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        End If
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.Transparent)
        If bitmapNr > -1 Then
            DrawMod.DrawScaled(g, BitmapStore.GetBitmap(bitmapNr), 0, 0, tw, th)
        ElseIf Not IsNothing(ScreenBitmap) And ScreenX > -1 Then
            DrawMod.DrawSimplePart2(g, ScreenBitmap, New Rectangle(ScreenX, ScreenY, tw, th), New Rectangle(0, 0, tw, th))
        End If
        g.Dispose()
        ' The clean background: parts are painted over it and a removed part's area is put back from it.
        If Not IsNothing(BackBitmap) Then BackBitmap.Dispose()
        BackBitmap = OwnBitmap.Clone
        FlagAll()
    End Sub

    Public Function AddSubPart(ByVal tPart As SubPartClass, ByVal tx As Integer, ByVal ty As Integer, ByVal tw As Integer, ByVal th As Integer, Optional ByVal tOverlay As Integer = 0) As Integer
        SubPartCounter += 1
        ReDim Preserve SubPartList(SubPartCounter)
        ReDim Preserve SubPartID(SubPartCounter)
        ReDim Preserve SubPartX(SubPartCounter)
        ReDim Preserve SubPartY(SubPartCounter)
        ReDim Preserve SubPartW(SubPartCounter)
        ReDim Preserve SubPartH(SubPartCounter)
        ReDim Preserve SubPartOverlay(SubPartCounter)
        ReDim Preserve SubPartFlag(SubPartCounter)
        LastSubPartID += 1
        SubPartList(SubPartCounter) = tPart
        SubPartID(SubPartCounter) = LastSubPartID
        SubPartX(SubPartCounter) = tx
        SubPartY(SubPartCounter) = ty
        SubPartW(SubPartCounter) = tw
        SubPartH(SubPartCounter) = th
        SubPartOverlay(SubPartCounter) = tOverlay
        SubPartFlag(SubPartCounter) = True
        Return LastSubPartID
    End Function

    Public Sub RemoveSubPart(ByVal tid As Integer)
        Dim nr As Integer = SubpartNr(tid)
        If nr = -1 Then Exit Sub
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        RestorePartBack(g, nr, SubPartList(nr).OwnBitmap)
        g.Dispose()
        SubPartList(nr).Dispose()
        If OverlayPartID = tid Then OverlayPartID = 0
        For i As Integer = nr To SubPartCounter - 1
            SubPartList(i) = SubPartList(i + 1)
            SubPartID(i) = SubPartID(i + 1)
            SubPartX(i) = SubPartX(i + 1)
            SubPartY(i) = SubPartY(i + 1)
            SubPartW(i) = SubPartW(i + 1)
            SubPartH(i) = SubPartH(i + 1)
            SubPartOverlay(i) = SubPartOverlay(i + 1)
            SubPartFlag(i) = SubPartFlag(i + 1)
        Next
        SubPartList(SubPartCounter) = Nothing
        SubPartCounter -= 1
    End Sub

    ''' <summary>Slot of the part with this id, -1 when there is none.</summary>
    Public Function SubpartNr(ByVal tid As Integer) As Integer
        For i As Integer = 0 To SubPartCounter
            If SubPartID(i) = tid Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Slot of the first part whose inside (edges excluded) holds the point, or -1.</summary>
    Function SubPartAt(ByVal x As Integer, ByVal y As Integer) As Integer
        For i As Integer = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then Return i
        Next
        Return -1
    End Function

    Public Sub FlagAll()
        For i As Integer = 0 To SubPartCounter
            SubPartFlag(i) = True
        Next
    End Sub

    ''' <summary>Copies a part's bitmap as it is now, without asking the part to paint.</summary>
    Public Sub PaintCurrentBitmap(ByVal tid As Integer)
        Dim nr As Integer = SubpartNr(tid)
        If nr > -1 Then BlitPart(nr, SubPartList(nr).OwnBitmap)
    End Sub

    Sub BlitPart(ByVal nr As Integer, ByVal bmp As Bitmap)
        If IsNothing(bmp) Then Exit Sub
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        ' The part goes over the background BackBitmap keeps, not over its own last look.
        RestorePartBack(g, nr, bmp)
        DrawMod.DrawSimple(g, bmp, SubPartX(nr), SubPartY(nr))
        g.Dispose()
    End Sub

    ''' <summary>Puts BackBitmap's background back on the bmp-sized area of part nr.</summary>
    Sub RestorePartBack(ByVal g As Graphics, ByVal nr As Integer, ByVal bmp As Bitmap)
        If IsNothing(BackBitmap) OrElse IsNothing(bmp) OrElse BackBitmap.Size <> OwnBitmap.Size Then Exit Sub
        Dim r As New Rectangle(SubPartX(nr), SubPartY(nr), bmp.Width, bmp.Height)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        DrawMod.DrawSimplePart2(g, BackBitmap, r, r)
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
    End Sub

    ''' <summary>Redraws the flagged parts into OwnBitmap and returns it.</summary>
    Public Overridable Function Paint() As Bitmap
        For i As Integer = 0 To SubPartCounter
            If SubPartFlag(i) Then
                If SubPartID(i) = OverlayPartID Then BlitPart(i, SubPartList(i).PaintOverlay()) Else BlitPart(i, SubPartList(i).Paint())
                SubPartFlag(i) = False
            ElseIf mapframe Then
                ' Map windows paint their map part themselves: its bitmap is copied as it stands.
                BlitPart(i, SubPartList(i).OwnBitmap)
            End If
        Next
        Return OwnBitmap
    End Function

    ''' <summary>Puts the highlighted part back to its normal look.</summary>
    Public Function ClearOverlay() As Boolean
        If OverlayPartID = 0 Then Return False
        Dim nr As Integer = SubpartNr(OverlayPartID)
        OverlayPartID = 0
        If nr > -1 Then SubPartFlag(nr) = True
        Return True
    End Function

    Public Overridable Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        Dim nr As Integer = SubPartAt(x, y)
        If nr > -1 Then
            If SubPartList(nr).Click(x - SubPartX(nr), y - SubPartY(nr), b) > -1 Then SubPartFlag(nr) = True : ret.SetFlag(True)
        End If
        Return ret
    End Function

    Public Overridable Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Return New WindowReturnClass
    End Function

    Public Overridable Function handleTimer() As WindowReturnClass
        Return New WindowReturnClass
    End Function

    ''' <summary>
    ''' Moves the highlight to the overlay part under the mouse and passes the move to a part that
    ''' wants moves (or is dragging its scroller). Overlay tells the screen a highlight is shown.
    ''' </summary>
    Public Overridable Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        Dim nr As Integer = SubPartAt(x, y)
        Dim overId As Integer = 0
        If nr > -1 Then If SubPartOverlay(nr) > 0 Then overId = SubPartID(nr)
        If overId <> OverlayPartID Then
            ClearOverlay()
            OverlayPartID = overId
            If nr > -1 Then SubPartFlag(nr) = True
            ret.SetFlag(True)
        End If
        For i As Integer = 0 To SubPartCounter
            If SubPartList(i).Scroller Or (i = nr And SubPartList(i).MouseOver) Then
                If SubPartList(i).MouseMove(x - SubPartX(i), y - SubPartY(i)) Then SubPartFlag(i) = True : ret.SetFlag(True)
            End If
        Next
        ret.SetOverlay(OverlayPartID > 0)
        Return ret
    End Function

    ''' <summary>Every part hears the release (it ends drags that left the part).</summary>
    Public Overridable Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        For i As Integer = 0 To SubPartCounter
            If SubPartList(i).HandleMouseUp(x - SubPartX(i), y - SubPartY(i)) > -1 Then SubPartFlag(i) = True : ret.SetFlag(True)
        Next
        Return ret
    End Function

    Public Overridable Function HandleKeyup(ByVal nr As Integer) As WindowReturnClass
        Return New WindowReturnClass
    End Function

    ''' <summary>
    ''' Sets EditObj's tip from the part under the mouse (its own tip, else its Descript), else from
    ''' the mouse region under it. TipButton marks a tip that is shown.
    ''' </summary>
    Public Overridable Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        Dim nr As Integer = SubPartAt(x, y)
        If nr > -1 Then
            game.EditObj.TipButton = False
            SubPartList(nr).HandleToolTip(x - SubPartX(nr), y - SubPartY(nr))
            If game.EditObj.TipButton Then Exit Sub
            SubPartList(nr).DescriptInfo(x - SubPartX(nr), y - SubPartY(nr))
            If SubPartList(nr).Descript > "" Then
                game.EditObj.TipButton = True
                game.EditObj.TipTitle = ""
                game.EditObj.TipText = SubPartList(nr).Descript
                Exit Sub
            End If
        End If
        nr = MouseRegionAt(x, y)
        If nr > -1 Then
            If MouseData(nr) > 0 Then game.EditObj.TipButton = True
            game.EditObj.TipTitle = MouseTitle(nr)
            game.EditObj.TipText = MouseText(nr)
        End If
    End Sub

    ''' <summary>Rebuilds the window's content after data changed elsewhere.</summary>
    Public Overridable Sub DoRefresh()
        FlagAll()
    End Sub

    Public Overridable Sub Dispose()
        For i As Integer = SubPartCounter To 0 Step -1
            SubPartList(i).Dispose()
        Next
        SubPartCounter = -1
        If Not IsNothing(OwnBitmap) Then OwnBitmap.Dispose() : OwnBitmap = Nothing
        If Not IsNothing(BackBitmap) Then BackBitmap.Dispose() : BackBitmap = Nothing
    End Sub

    ''' <summary>Memory held by the window's bitmaps, in kilobytes as Form1 counts them.</summary>
    Public Function GetMemorySize() As Integer
        Dim total As Integer = BitmapKB(OwnBitmap) + BitmapKB(BackBitmap)
        For i As Integer = 0 To SubPartCounter
            total += BitmapKB(SubPartList(i).OwnBitmap)
        Next
        Return total
    End Function

    Shared Function BitmapKB(ByVal bmp As Bitmap) As Integer
        If IsNothing(bmp) Then Return 0
        Return CInt(32.0 * bmp.Width * bmp.Height / 8000)
    End Function
End Class
