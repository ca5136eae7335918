Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Drawing helpers shared by the screens, windows and parts, and the few globals they need: the
''' running game (TGame), the resolution given to new bitmaps, the shared random generator and
''' whether the left button is held. Bitmaps are always drawn at their pixel size (never scaled by
''' their own resolution). Colour values are 0-255; colour factors and offsets are 0-1 fractions.
''' </summary>
Public Module DrawMod
    Public TGame As GameClass
    Public DPIx As Single = 96
    Public DPIy As Single = 96
    Public RandyNumber As New Random
    Public MouseClicked As Boolean

    Public Sub DrawSimple(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer)
        If IsNothing(bmp) Then Exit Sub
        g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
    End Sub

    Public Sub DrawSimplePart(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal rect As Rectangle)
        DrawSimplePart2(g, bmp, rect, rect)
    End Sub

    Public Sub DrawSimplePart2(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal src As Rectangle, ByVal dst As Rectangle)
        If IsNothing(bmp) Then Exit Sub
        g.DrawImage(bmp, dst, src, GraphicsUnit.Pixel)
    End Sub

    Public Sub DrawScaled(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal tHighQuality As Boolean = False)
        If IsNothing(bmp) Then Exit Sub
        Dim old As InterpolationMode = g.InterpolationMode
        If tHighQuality Then g.InterpolationMode = InterpolationMode.HighQualityBicubic
        DrawSimplePart2(g, bmp, New Rectangle(0, 0, bmp.Width, bmp.Height), New Rectangle(x, y, w, h))
        g.InterpolationMode = old
    End Sub

    ''' <summary>
    ''' Draws src of bmp into dst through a colour matrix: the factors r, gg, b multiply the colour
    ''' channels (additive False) or are added to them (additive True); a multiplies the alpha.
    ''' </summary>
    Sub DrawMatrix(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal src As Rectangle, ByVal dst As Rectangle, ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal a As Single, ByVal additive As Boolean, Optional ByVal ia As ImageAttributes = Nothing)
        If IsNothing(bmp) Then Exit Sub
        Dim cm As New ColorMatrix
        If additive Then
            cm.Matrix40 = r : cm.Matrix41 = gg : cm.Matrix42 = b
        Else
            cm.Matrix00 = r : cm.Matrix11 = gg : cm.Matrix22 = b
        End If
        cm.Matrix33 = a
        If IsNothing(ia) Then ia = New ImageAttributes
        ia.SetColorMatrix(cm)
        g.DrawImage(bmp, dst, src.X, src.Y, src.Width, src.Height, GraphicsUnit.Pixel, ia)
    End Sub

    Function Whole(ByVal bmp As Bitmap) As Rectangle
        If IsNothing(bmp) Then Return New Rectangle(0, 0, 1, 1)
        Return New Rectangle(0, 0, bmp.Width, bmp.Height)
    End Function

    ''' <summary>bmp at x, y with r, gg, b added to its colours and its alpha times a.</summary>
    Public Sub Draw(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal a As Single)
        Dim s As Rectangle = Whole(bmp)
        DrawMatrix(g, bmp, s, New Rectangle(x, y, s.Width, s.Height), r, gg, b, a, True)
    End Sub

    Public Sub DrawGray(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer)
        If IsNothing(bmp) Then Exit Sub
        Dim cm As New ColorMatrix(New Single()() {New Single() {0.3F, 0.3F, 0.3F, 0, 0}, New Single() {0.59F, 0.59F, 0.59F, 0, 0}, New Single() {0.11F, 0.11F, 0.11F, 0, 0}, New Single() {0, 0, 0, 1, 0}, New Single() {0, 0, 0, 0, 1}})
        Dim ia As New ImageAttributes
        ia.SetColorMatrix(cm)
        g.DrawImage(bmp, New Rectangle(x, y, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, ia)
    End Sub

    Public Sub DrawSimplePartAlpha(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal src As Rectangle, ByVal dst As Rectangle, ByVal alpha As Single)
        DrawMatrix(g, bmp, src, dst, 1, 1, 1, alpha, False)
    End Sub

    ''' <summary>srcw x srch of bmp scaled to w x h at x, y, with r, gg, b added to the colours.</summary>
    Public Sub DrawScaledColorized(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal srcw As Integer, ByVal srch As Integer, ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal a As Single)
        DrawMatrix(g, bmp, New Rectangle(0, 0, srcw, srch), New Rectangle(x, y, w, h), r, gg, b, a, True)
    End Sub

    ''' <summary>As DrawScaledColorized, but the colours are multiplied by r, gg, b (a tint).</summary>
    Public Sub DrawScaledColorized2(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal srcw As Integer, ByVal srch As Integer, ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal a As Single)
        DrawMatrix(g, bmp, New Rectangle(0, 0, srcw, srch), New Rectangle(x, y, w, h), r, gg, b, a, False)
    End Sub

    Public Sub DrawSimplePart2Coloured(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal src As Rectangle, ByVal dst As Rectangle, ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal a As Single)
        DrawMatrix(g, bmp, src, dst, r, gg, b, a, False)
    End Sub

    Public Sub DrawSimplePart2ColouredNew(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal src As Rectangle, ByVal dst As Rectangle, ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal a As Single)
        DrawMatrix(g, bmp, src, dst, r, gg, b, a, False)
    End Sub

    ''' <summary>As DrawSimplePart2ColouredNew, reusing the caller's ImageAttributes when given.</summary>
    Public Sub DrawSimplePart2ColouredNewFast(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal src As Rectangle, ByVal dst As Rectangle, ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal a As Single, Optional ByVal ia As ImageAttributes = Nothing)
        DrawMatrix(g, bmp, src, dst, r, gg, b, a, False, ia)
    End Sub

    ''' <summary>src of bmp into dst with r, gg, b added to the colours (lighter or darker).</summary>
    Public Sub DrawSimplePart2ColouredOld(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal src As Rectangle, ByVal dst As Rectangle, ByVal r As Single, ByVal gg As Single, ByVal b As Single, ByVal a As Single)
        DrawMatrix(g, bmp, src, dst, r, gg, b, a, True)
    End Sub

    ''' <summary>
    ''' Draws one w x h cell of the sheet bmp at x, y (scaled to tw x th when given). The cell is the
    ''' troop type's art code for the people's art code slot; the first cell when either is unset
    ''' or the sheet has no such cell.
    ''' </summary>
    Public Sub DrawWithArtCode(ByVal g As Graphics, ByVal bmp As Bitmap, ByVal w As Integer, ByVal h As Integer, ByVal sfType As Integer, ByVal people As Integer, ByVal x As Integer, ByVal y As Integer, ByVal tw As Integer, ByVal th As Integer)
        If IsNothing(bmp) Then Exit Sub
        Dim cell As Integer = 0
        If sfType > -1 And people > -1 Then
            If sfType <= TGame.Data.SFTypeCounter And people <= TGame.Data.PeopleCounter Then
                Dim slot As Integer = TGame.Data.PeopleObj(people).artCode
                If slot >= 0 And slot <= 9 Then cell = TGame.Data.SFTypeObj(sfType).artCode(slot)
            End If
        End If
        If cell < 0 Or (cell + 1) * w > bmp.Width Then cell = 0
        If tw < 0 Then tw = w
        If th < 0 Then th = h
        DrawSimplePart2(g, bmp, New Rectangle(cell * w, 0, w, h), New Rectangle(x, y, tw, th))
    End Sub

    ''' <summary>The portrait of historical unit hisNr's commander, scaled to w x h.</summary>
    Public Sub DrawOfficer(ByVal g As Graphics, ByVal hisNr As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        If hisNr < 0 Or hisNr > TGame.Data.HistoricalUnitCounter Then Exit Sub
        Dim sprite As Integer = TGame.Data.HistoricalUnitObj(hisNr).CommanderSpriteID
        If sprite > -1 Then DrawScaled(g, BitmapStore.GetBitmap(sprite), x, y, w, h, True)
        DrawRectangle(g, x, y, w, h, 0, 0, 0, 255)
    End Sub

    Public Sub DrawBlock(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal a As Integer)
        Dim br As New SolidBrush(Color.FromArgb(a, r, gg, b))
        g.FillRectangle(br, x, y, w, h)
        br.Dispose()
    End Sub

    Public Sub DrawRectangle(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal a As Integer, Optional ByVal thickness As Integer = 1)
        Dim p As New Pen(Color.FromArgb(a, r, gg, b), thickness)
        g.DrawRectangle(p, x, y, w, h)
        p.Dispose()
    End Sub

    Public Sub drawLine(ByVal g As Graphics, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal a As Integer, Optional ByVal thickness As Integer = 1)
        Dim p As New Pen(Color.FromArgb(a, r, gg, b), thickness)
        g.DrawLine(p, x1, y1, x2, y2)
        p.Dispose()
    End Sub

    Public Sub drawLineDot(ByVal g As Graphics, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal c As Color, Optional ByVal thickness As Integer = 1)
        Dim p As New Pen(c, thickness)
        p.DashStyle = DashStyle.Dot
        g.DrawLine(p, x1, y1, x2, y2)
        p.Dispose()
    End Sub

    ''' <summary>A block fading from c1 at the top to c2 at the bottom.</summary>
    Public Sub DrawBlockGradient(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal c1 As Color, ByVal c2 As Color)
        Gradient(g, New Rectangle(x, y, w, h), c1, c2, LinearGradientMode.Vertical)
    End Sub

    ''' <summary>A block fading from c1 on the left to c2 on the right.</summary>
    Public Sub DrawBlockGradient2(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal c1 As Color, ByVal c2 As Color)
        Gradient(g, New Rectangle(x, y, w, h), c1, c2, LinearGradientMode.Horizontal)
    End Sub

    Sub Gradient(ByVal g As Graphics, ByVal rect As Rectangle, ByVal c1 As Color, ByVal c2 As Color, ByVal mode As LinearGradientMode)
        If rect.Width < 1 Or rect.Height < 1 Then Exit Sub
        Dim br As New LinearGradientBrush(New Rectangle(rect.X, rect.Y, rect.Width + 1, rect.Height + 1), c1, c2, mode)
        g.FillRectangle(br, rect)
        br.Dispose()
    End Sub

    Public Sub DrawFilledCircle(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal a As Integer)
        Dim br As New SolidBrush(Color.FromArgb(a, r, gg, b))
        g.FillEllipse(br, x, y, w, h)
        br.Dispose()
    End Sub

    Public Sub DrawFilledPolygon(ByVal g As Graphics, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal x3 As Integer, ByVal y3 As Integer, ByVal x4 As Integer, ByVal y4 As Integer, ByVal r As Integer, ByVal gg As Integer, ByVal b As Integer, ByVal a As Integer)
        Dim br As New SolidBrush(Color.FromArgb(a, r, gg, b))
        g.FillPolygon(br, New Point() {New Point(x1, y1), New Point(x2, y2), New Point(x3, y3), New Point(x4, y4)})
        br.Dispose()
    End Sub

    Public Function LightenColor(ByVal c As Color, ByVal amount As Integer) As Color
        Return Color.FromArgb(c.A, Math.Max(0, Math.Min(255, c.R + amount)), Math.Max(0, Math.Min(255, c.G + amount)), Math.Max(0, Math.Min(255, c.B + amount)))
    End Function

    ''' <summary>A thin light border with a dark line inside it around x, y, w, h.</summary>
    Public Sub DrawFrame(ByVal bmp As Bitmap, ByVal back As Bitmap, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal i8 As Integer = -1, Optional ByVal i9 As Integer = -1)
        DrawRectangle(g, x, y, w, h, 170, 170, 160, 220)
        DrawRectangle(g, x + 1, y + 1, w - 2, h - 2, 0, 0, 0, 160)
    End Sub

    ''' <summary>The panel of a message or popup: a dark block with a double border.</summary>
    Public Sub DrawMessFrame(ByVal bmp As Bitmap, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal i7 As Integer = -1)
        DrawBlockGradient(g, x, y, w, h, Color.FromArgb(255, 45, 48, 52), Color.FromArgb(255, 25, 27, 30))
        DrawRectangle(g, x, y, w - 1, h - 1, 150, 150, 140, 255, 2)
        DrawRectangle(g, x + 4, y + 4, w - 9, h - 9, 90, 90, 85, 255)
    End Sub

    Public Sub DrawLeather(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        DrawBlockGradient(g, x, y, w, h, Color.FromArgb(255, 96, 62, 38), Color.FromArgb(255, 66, 40, 24))
        DrawRectangle(g, x, y, w - 1, h - 1, 40, 24, 14, 255, 2)
    End Sub

    Public Sub DrawPaperSheet(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        DrawBlock(g, x, y, w, h, 236, 228, 205, 255)
        DrawRectangle(g, x, y, w - 1, h - 1, 150, 140, 115, 255)
    End Sub

    Public Sub DrawLorvezaBlock(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        DrawBlock(g, x, y, w, h, 0, 0, 0, 150)
        DrawRectangle(g, x, y, w - 1, h - 1, 200, 200, 190, 160)
    End Sub

    ''' <summary>A troop picture frame; with tabw given, a dark name strip of tabw x tabh at its top.</summary>
    Public Sub DrawDc4TroopFrame(ByVal bmp As Bitmap, ByVal back As Bitmap, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, Optional ByVal tabw As Integer = -1, Optional ByVal tabh As Integer = -1)
        If tabw > 0 And tabh > 0 Then
            DrawBlock(g, x, y, tabw, tabh, 0, 0, 0, 190)
            DrawRectangle(g, x, y, tabw, tabh, 160, 160, 150, 255)
        End If
        DrawRectangle(g, x, y, w, h, 160, 160, 150, 255)
    End Sub

    ''' <summary>
    ''' The background of a tab panel w x h with a title tab at its top left (x offset tx); returns
    ''' the tab's rectangle, which closes the tab when clicked.
    ''' </summary>
    Public Function DrawBackTab(ByVal g As Graphics, ByVal w As Integer, ByVal h As Integer, ByVal title As String, ByVal tx As Integer) As Rectangle
        Dim tabRect As New Rectangle(tx, 0, CInt(g.MeasureString(title, TGame.BradatroFont4).Width) + 30, 28)
        DrawBlock(g, 0, tabRect.Height, w, h - tabRect.Height, 25, 27, 30, 235)
        DrawRectangle(g, 0, tabRect.Height, w - 1, h - tabRect.Height - 1, 150, 150, 140, 255)
        DrawBlock(g, tabRect.X, tabRect.Y, tabRect.Width, tabRect.Height, 45, 48, 52, 245)
        DrawRectangle(g, tabRect.X, tabRect.Y, tabRect.Width, tabRect.Height, 150, 150, 140, 255)
        DrawTextColouredBradatro(g, title, TGame.BradatroFont4, tabRect.X + 15, tabRect.Y + 6, Color.White)
        Return tabRect
    End Function

    Public Sub DrawText(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single)
        DrawTextColoured(g, s, f, x, y, Color.Black)
    End Sub

    Public Sub DrawTextColoured(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single, ByVal c As Color)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        Dim br As New SolidBrush(c)
        g.DrawString(s, f, br, x, y)
        br.Dispose()
    End Sub

    ''' <summary>Text in colour c, with a dark drop shadow one pixel down-right unless shadow is False.</summary>
    Public Sub DrawTextColouredBradatro(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single, ByVal c As Color, Optional ByVal shadow As Boolean = True)
        If shadow Then DrawTextColoured(g, s, f, x + 1, y + 1, Color.FromArgb(c.A \ 2, 0, 0, 0))
        DrawTextColoured(g, s, f, x, y, c)
    End Sub

    ''' <summary>As DrawTextColouredBradatro, centred on x.</summary>
    Public Sub DrawTextColouredBradatroCenter(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single, ByVal c As Color, Optional ByVal shadow As Boolean = True)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        DrawTextColouredBradatro(g, s, f, x - g.MeasureString(s, f).Width / 2, y, c, shadow)
    End Sub

    ''' <summary>Cinematic captions: centred on x, no shadow (the pages draw their own).</summary>
    Public Sub DrawTextColouredBradatroCenterCinematic(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single, ByVal c As Color)
        DrawTextColouredBradatroCenter(g, s, f, x, y, c, False)
    End Sub

    ''' <summary>Counter labels on unit markers.</summary>
    Public Sub DrawTextColouredBradatroCounter(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single, ByVal c As Color, Optional ByVal shadow As Boolean = True)
        DrawTextColouredBradatro(g, s, f, x, y, c, shadow)
    End Sub

    Public Sub DrawTextColouredConsole(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single, ByVal c As Color)
        DrawTextColoured(g, s, f, x, y, c)
    End Sub

    Public Sub DrawTextColouredConsoleCenter(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single, ByVal c As Color)
        DrawTextColouredBradatroCenter(g, s, f, x, y, c, False)
    End Sub

    ''' <summary>Text wrapped inside the w x h box at x, y.</summary>
    Public Sub DrawTextColouredConsoleMultiline(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single, ByVal c As Color, ByVal w As Integer, ByVal h As Integer)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        Dim br As New SolidBrush(c)
        g.DrawString(s, f, br, New RectangleF(x, y, w, h))
        br.Dispose()
    End Sub

    ''' <summary>Text with a dark halo one pixel wide; strength sets the halo's opacity (16 per step).</summary>
    Public Sub DrawTextColouredNicely(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single, ByVal c As Color, ByVal strength As Integer)
        Halo(g, s, f, x, y, c, Color.FromArgb(Math.Max(0, Math.Min(255, strength * 16)), 0, 0, 0))
    End Sub

    ''' <summary>White text with a black outline.</summary>
    Public Sub DrawTextOutline(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single)
        Halo(g, s, f, x, y, Color.White, Color.Black)
    End Sub

    Sub Halo(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single, ByVal c As Color, ByVal haloColor As Color)
        For dx As Integer = -1 To 1
            For dy As Integer = -1 To 1
                If dx <> 0 Or dy <> 0 Then DrawTextColoured(g, s, f, x + dx, y + dy, haloColor)
            Next
        Next
        DrawTextColoured(g, s, f, x, y, c)
    End Sub

    ''' <summary>White text running upwards (turned a quarter left), starting at x, y.</summary>
    Public Sub DrawTextVert(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single)
        If IsNothing(s) Or IsNothing(f) Then Exit Sub
        Dim state As GraphicsState = g.Save()
        g.TranslateTransform(x, y + g.MeasureString(s, f).Width)
        g.RotateTransform(-90)
        DrawTextColoured(g, s, f, 0, 0, Color.White)
        g.Restore(state)
    End Sub

    Public Sub DrawTextVertEasier(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single)
        DrawTextVert(g, s, f, x, y)
    End Sub

    ''' <summary>Text in colour c over its shade colour one pixel down-right.</summary>
    Public Sub DrawTextVic(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single, ByVal c As Color, ByVal shade As Color)
        DrawTextColoured(g, s, f, x + 1, y + 1, shade)
        DrawTextColoured(g, s, f, x, y, c)
    End Sub

    Public Sub DrawTextVic2(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single, ByVal c As Color, ByVal shade As Color)
        DrawTextVic(g, s, f, x, y, c, shade)
    End Sub

    Public Sub DrawTextVic3(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single, ByVal c As Color, ByVal shade As Color)
        DrawTextVic(g, s, f, x, y, c, shade)
    End Sub

    Public Sub DrawTextPridania2(ByVal g As Graphics, ByVal s As String, ByVal f As Font, ByVal x As Single, ByVal y As Single, ByVal c As Color, ByVal shade As Color)
        DrawTextVic(g, s, f, x, y, c, shade)
    End Sub

    ''' <summary>Puts the whole bitmap on the form's client area as it is (no blending).</summary>
    Public Sub CopyToForm2(ByVal bmp As Bitmap, ByVal form As Form)
        CopyToForm2rect(bmp, form, New Rectangle(0, 0, bmp.Width, bmp.Height))
    End Sub

    Public Sub CopyToForm2rect(ByVal bmp As Bitmap, ByVal form As Form, ByVal rect As Rectangle)
        Dim g As Graphics = form.CreateGraphics()
        g.CompositingMode = CompositingMode.SourceCopy
        DrawSimplePart(g, bmp, rect)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Copies w x h pixels of src at sx, sy to dst at dx, dy at twice the size: each pixel becomes
    ''' a 2 x 2 block, line by line.
    ''' </summary>
    Public Sub CopyPerLine_DOUBLE(ByVal src As Bitmap, ByVal dst As Bitmap, ByVal sx As Integer, ByVal sy As Integer, ByVal w As Integer, ByVal h As Integer, ByVal dx As Integer, ByVal dy As Integer)
        Dim dw As Integer = Math.Min(w * 2, dst.Width - dx)
        Dim dh As Integer = Math.Min(h * 2, dst.Height - dy)
        If dw < 1 Or dh < 1 Then Exit Sub
        Dim sd As BitmapData = src.LockBits(New Rectangle(sx, sy, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppPArgb)
        Dim dd As BitmapData = dst.LockBits(New Rectangle(dx, dy, dw, dh), ImageLockMode.WriteOnly, PixelFormat.Format32bppPArgb)
        Dim line(w - 1) As Integer
        Dim line2(w * 2 - 1) As Integer
        For y As Integer = 0 To (dh - 1) \ 2
            Marshal.Copy(New IntPtr(sd.Scan0.ToInt64 + CLng(y) * sd.Stride), line, 0, w)
            For x As Integer = 0 To w - 1
                line2(x * 2) = line(x)
                line2(x * 2 + 1) = line(x)
            Next
            For k As Integer = 0 To 1
                If y * 2 + k < dh Then Marshal.Copy(line2, 0, New IntPtr(dd.Scan0.ToInt64 + CLng(y * 2 + k) * dd.Stride), dw)
            Next
        Next
        src.UnlockBits(sd)
        dst.UnlockBits(dd)
    End Sub
End Module
