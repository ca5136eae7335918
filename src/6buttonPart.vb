''' <summary>
''' Two button parts, a square one and a round one, paint an icon from BitmapStore into the
''' OwnBitmap their base class holds. Each has a plain look drawn by Paint and a second look drawn
''' by PaintOverlay, and both methods return that same bitmap object. Each constructor can copy a
''' patch of a caller's bitmap into a private backbitmap. Every paint writes that patch back first,
''' so repeated paints start from the same pixels instead of stacking on the last result. SubDispose
''' releases the copy. The square part picks its frame by otherback and its drawing style by
''' colorized; the round part fills a circle in one of two colours and centres the icon in it.
''' </summary>
Public Class BradatroButtonPartClass
    Inherits SubPartClass
    ''' <summary>
    ''' Index in BitmapStore of the icon drawn on top of the frame.
    ''' </summary>
    Dim OwnBitmapNr As Integer
    ''' <summary>
    ''' 0 draws frame and icon through DrawSimple, 1 draws them through DrawMod.Draw and DrawGray;
    ''' any other value draws neither, leaving only the background.
    ''' </summary>
    Dim colorized As Integer
    ''' <summary>
    ''' Private copy of the caller's background patch, the same size as OwnBitmap; when it is
    ''' Nothing, paints draw over whatever OwnBitmap already holds.
    ''' </summary>
    Dim backbitmap As Bitmap
    ''' <summary>
    ''' Picks the frame: 0 uses BUTTONMARC1 with the icon inset by 2 pixels, and 1 to 4 use
    ''' MARCBACK1 to MARCBACK4 with the icon at the origin; values outside 0 to 4 draw no frame and
    ''' no icon.
    ''' </summary>
    Dim otherback As Integer
    ''' <summary>
    ''' Setting the field to Nothing after disposing makes a second call do nothing.
    ''' </summary>
    Public Overrides Sub SubDispose()
        If Not IsNothing(backbitmap) Then
            backbitmap.Dispose()
            backbitmap = Nothing
        End If
    End Sub
    ''' <summary>
    ''' The part is square, tsize by tsize, 35 by default. bbx and bby give the top-left corner of
    ''' the patch taken from tBackbitmap and only matter when a background is passed; tBackbitmap is
    ''' only read here, never reassigned, despite ByRef.
    ''' </summary>
    Public Sub New(ByVal tbmpnr As Integer, Optional ByVal tcolorized As Integer = 0, Optional ByVal tDescript As String = "", Optional ByRef tBackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional totherback As Integer = 0, Optional tsize As Integer = 35)
        MyBase.New(tsize, tsize)
        OwnBitmapNr = tbmpnr
        colorized = tcolorized
        Descript = tDescript
        otherback = totherback
        If Not IsNothing(tBackbitmap) Then
            ' This runs after MyBase.New so that OwnBitmap exists to size the copy; the copy takes
            ' DrawMod's DPI so it is drawn back at one-to-one scale.
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            Dim g As Graphics = Graphics.FromImage(backbitmap)
            ' SourceCopy stores the source pixels, alpha included, instead of blending them; with
            ' bbx 100, bby 40 and size 35, the source pixels from (100,40) to (134,74) fill the
            ' whole copy.
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tBackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
            If Not IsNothing(g) Then
                g.Dispose()
                g = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the plain look in OwnBitmap and returns that same object, so a caller holding an
    ''' earlier return value sees the new pixels.
    ''' </summary>
    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        ' SourceCopy replaces every pixel, so frame and icon pixels from an earlier paint do not
        ' survive; without a background, new drawing blends over the old image.
        If Not IsNothing(backbitmap) Then
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If
        Dim bmpx As Bitmap
        ' In each branch the frame is drawn before the icon so the icon lies on top.
        If colorized = 0 Then
            If otherback = 0 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.BUTTONMARC1, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.DrawSimple(g, bmpx, 2, 2)
            ElseIf otherback = 1 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK1, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
            ElseIf otherback = 2 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK2, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
            ElseIf otherback = 3 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK3, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
            ElseIf otherback = 4 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK4, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
            End If
        ElseIf colorized = 1 Then
            If otherback = 0 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.BUTTONMARC1, 0)
                DrawMod.Draw(g, bmpx, 0, 0, 0.0F, 0.0F, 0.0F, 0.2)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.DrawGray(g, bmpx, 2, 2)
            ElseIf otherback = 1 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK1, 0)
                DrawMod.Draw(g, bmpx, 0, 0, 0.0F, 0.0F, 0.0F, 0.2)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.DrawGray(g, bmpx, 0, 0)
            ElseIf otherback = 2 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK2, 0)
                DrawMod.Draw(g, bmpx, 0, 0, 0.0F, 0.0F, 0.0F, 0.2)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.DrawGray(g, bmpx, 0, 0)
            ElseIf otherback = 3 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK3, 0)
                DrawMod.Draw(g, bmpx, 0, 0, 0.0F, 0.0F, 0.0F, 0.2)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.DrawGray(g, bmpx, 0, 0)
            ElseIf otherback = 4 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK4, 0)
                DrawMod.Draw(g, bmpx, 0, 0, 0.0F, 0.0F, 0.0F, 0.2)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.DrawGray(g, bmpx, 0, 0)
            End If
        End If
        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap
    End Function
    ''' <summary>
    ''' Follows Paint's layout but uses the B-suffixed frames; when colorized is 1 the icon is drawn
    ''' with DrawMod.Draw and 0.4 instead of DrawGray, so the two looks differ in both frame and
    ''' icon.
    ''' </summary>
    Public Overrides Function PaintOverlay() As Bitmap
        Dim g As Graphics
        g = Graphics.FromImage(OwnBitmap)

        If Not IsNothing(backbitmap) Then
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If
        Dim bmpx As Bitmap
        If colorized = 0 Then
            If otherback = 0 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.BUTTONMARC1b, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.DrawSimple(g, bmpx, 2, 2)
            ElseIf otherback = 1 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK1B, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
            ElseIf otherback = 2 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK2B, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
            ElseIf otherback = 3 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK3B, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
            ElseIf otherback = 4 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK4B, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.DrawSimple(g, bmpx, 0, 0)
            End If
        ElseIf colorized = 1 Then
            If otherback = 0 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.BUTTONMARC1b, 0)
                DrawMod.Draw(g, bmpx, 0, 0, 0.0F, 0.0F, 0.0F, 0.2)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                ' The 2-pixel inset matches the one used with BUTTONMARC1b when colorized is 0.
                DrawMod.Draw(g, bmpx, 2, 2, 0.0F, 0.0F, 0.0F, 0.4)
            ElseIf otherback = 1 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK1B, 0)
                DrawMod.Draw(g, bmpx, 0, 0, 0.0F, 0.0F, 0.0F, 0.2)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.Draw(g, bmpx, 0, 0, 0.0F, 0.0F, 0.0F, 0.4)
            ElseIf otherback = 2 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK2B, 0)
                DrawMod.Draw(g, bmpx, 0, 0, 0.0F, 0.0F, 0.0F, 0.2)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.Draw(g, bmpx, 0, 0, 0.0F, 0.0F, 0.0F, 0.4)
            ElseIf otherback = 3 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK3B, 0)
                DrawMod.Draw(g, bmpx, 0, 0, 0.0F, 0.0F, 0.0F, 0.2)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.Draw(g, bmpx, 0, 0, 0.0F, 0.0F, 0.0F, 0.4)
            ElseIf otherback = 4 Then
                bmpx = BitmapStore.GetBitmap(DrawMod.TGame.MARCBACK4B, 0)
                DrawMod.Draw(g, bmpx, 0, 0, 0.0F, 0.0F, 0.0F, 0.2)
                bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
                DrawMod.Draw(g, bmpx, 0, 0, 0.0F, 0.0F, 0.0F, 0.4)
            End If
        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap
    End Function
End Class
''' <summary>
''' Round button part: it fills a circle the size of the part and draws either a cut-out of a store
''' bitmap or an art-code image centred inside it.
''' </summary>
Public Class CircleButtonPartClass
    Inherits SubPartClass

    Dim OwnBitmapNr As Integer
    ''' <summary>
    ''' Only Width and Height are used; the circle is always drawn from (0,0), so X and Y have no
    ''' effect on painting.
    ''' </summary>
    Dim useRect As Rectangle
    ''' <summary>
    ''' Source rectangle inside the store bitmap; its size drives the centring of the icon in the
    ''' circle.
    ''' </summary>
    Dim bmpRect As Rectangle
    Dim useCol As Color
    ''' <summary>
    ''' Fill colour for PaintOverlay; Paint uses useCol.
    ''' </summary>
    Dim useColHigh As Color
    Dim backbitmap As Bitmap
    ''' <summary>
    ''' Passed to DrawWithArtCode without checks; it only matters when drawArtCodePpl is above -1.
    ''' </summary>
    Dim drawArtCodeSfType As Integer
    Dim drawArtCodePpl As Integer
    Public Overrides Sub SubDispose()
        If Not IsNothing(backbitmap) Then
            backbitmap.Dispose()
            backbitmap = Nothing
        End If
    End Sub
    ''' <summary>
    ''' The part's size comes from trect; the background patch arguments work as they do for the
    ''' square part.
    ''' </summary>
    Public Sub New(ByVal tbmpnr As Integer, ByVal tbmpRect As Rectangle, ByVal trect As Rectangle, ByVal tUseCol As Color, ByVal tUseColHigh As Color, Optional ByVal tDescript As String = "", Optional ByRef tBackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tArtCodeSfType As Integer = -1, Optional ByVal tArtCodePeople As Integer = -1)
        MyBase.New(trect.Width, trect.Height)
        OwnBitmapNr = tbmpnr
        Descript = tDescript
        useRect = trect
        useCol = tUseCol
        drawArtCodePpl = tArtCodePeople
        drawArtCodeSfType = tArtCodeSfType
        bmpRect = tbmpRect
        useColHigh = tUseColHigh
        If Not IsNothing(tBackbitmap) Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            Dim g As Graphics = Graphics.FromImage(backbitmap)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tBackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
            If Not IsNothing(g) Then
                g.Dispose()
                g = Nothing
            End If
        End If
    End Sub
    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim bmpx As Bitmap

        If Not IsNothing(backbitmap) Then
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If

        ' The previous smoothing mode is saved and restored so that only the circle fill is
        ' anti-aliased.
        Dim Mode As Integer = g.SmoothingMode
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        DrawMod.DrawFilledCircle(g, 0, 0, useRect.Width, useRect.Height, useCol.R, useCol.G, useCol.B, useCol.A)
        g.SmoothingMode = Mode
        ' Assigning a Double to an Integer rounds halves to even: a width of 40 with a 35-wide
        ' bmpRect gives 2.5, stored as 2, while 43 with 36 gives 3.5, stored as 4.
        Dim x As Integer = (useRect.Width - bmpRect.Width) / 2.0
        Dim y As Integer = (useRect.Height - bmpRect.Height) / 2.0
        ' The art-code branch ignores bmpRect and centres a 35 by 17 area; a 45 by 37 circle gives
        ' x 5 and y 10. The call passes 34 and 17 as the drawn size.
        If drawArtCodePpl > -1 Then
            x = (useRect.Width - 35) / 2.0
            y = (useRect.Height - 17) / 2.0
            bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
            DrawMod.DrawWithArtCode(g, bmpx, 34, 17, drawArtCodeSfType, drawArtCodePpl, x, y, -1, -1)
        Else
            bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
            ' Only the bmpRect portion of the store bitmap is drawn, at its own size, to the
            ' centred spot.
            DrawMod.DrawSimplePart2(g, bmpx, bmpRect, New Rectangle(x, y, bmpRect.Width, bmpRect.Height))
        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If
        Return OwnBitmap
    End Function
    ''' <summary>
    ''' Identical to Paint except that the circle is filled with useColHigh.
    ''' </summary>
    Public Overrides Function PaintOverlay() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim bmpx As Bitmap

        If Not IsNothing(backbitmap) Then
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If

        Dim Mode As Integer = g.SmoothingMode
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        DrawMod.DrawFilledCircle(g, 0, 0, useRect.Width, useRect.Height, useColHigh.R, useColHigh.G, useColHigh.B, useColHigh.A)
        g.SmoothingMode = Mode
        Dim x As Integer = (useRect.Width - bmpRect.Width) / 2.0
        Dim y As Integer = (useRect.Height - bmpRect.Height) / 2.0
        If drawArtCodePpl > -1 Then
            x = (useRect.Width - 35) / 2.0
            y = (useRect.Height - 17) / 2.0
            bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
            DrawMod.DrawWithArtCode(g, bmpx, 34, 17, drawArtCodeSfType, drawArtCodePpl, x, y, -1, -1)
        Else
            bmpx = BitmapStore.GetBitmap(OwnBitmapNr, 0)
            DrawMod.DrawSimplePart2(g, bmpx, bmpRect, New Rectangle(x, y, bmpRect.Width, bmpRect.Height))
        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If
        Return OwnBitmap
    End Function
End Class
