''' <summary>
''' Draws a three-part button frame, with an image or icon centred on it, onto the inherited
''' OwnBitmap. Paint and PaintOverlay each draw a frame of three slices, a left cap, a stretched
''' middle and a right cap, then either a stored bitmap centred by its own size or one cell of the
''' icon strip. A grayed-out button uses the frame from DC4_BUTTON2A with 0.25 colour values in both
''' methods. Otherwise PaintOverlay switches the frame to DC4_BUTTON2B and takes the icon from the
''' strip's second row. Each call draws over OwnBitmap without clearing it and disposes its Graphics
''' before returning.
''' </summary>
Public Class ImageButtonPartClass
    Inherits SubPartClass
    ''' <summary>
    ''' width and height repeat the size passed to the base class and are used for all layout
    ''' arithmetic.
    ''' </summary>
    Dim OwnBitmapNr, iconNr, width, height As Integer
    Dim gray As Boolean

    ''' <summary>
    ''' Left empty, so no extra cleanup happens for this part.
    ''' </summary>
    Public Overrides Sub SubDispose()
    End Sub

    ''' <summary>
    ''' The default size is 35 by 35, matching the 35-pixel-high frame slices. An iconNr of -1 means
    ''' tbmpnr is drawn instead of an icon cell.
    ''' </summary>
    Public Sub New(ByVal tbmpnr As Integer, Optional ByVal tDescript As String = "", Optional ByVal twidth As Integer = 35, Optional ByVal theight As Integer = 35, Optional ByVal ticonNr As Integer = -1, Optional ByVal tgrayedOut As Boolean = False)
        MyBase.New(twidth, theight)
        'OwnBitmap als Zeichenfläche reservieren
        width = twidth
        height = theight
        OwnBitmapNr = tbmpnr
        Descript = tDescript
        iconNr = ticonNr
        gray = tgrayedOut

    End Sub

    Public Overrides Function Paint() As System.Drawing.Bitmap
        'Bild soll erneut gezeichnet werden.
        'Gibt Bitmap zurück

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        Dim icol As Integer
        Dim irow As Integer
        Dim x As Integer
        Dim y As Integer

        Dim tempBitmap As Bitmap
        Dim srcrec, drec As Rectangle

        ' The frame is built from source columns 0–13 (left cap), 14–20 (middle) and 21–34 (right
        ' cap). Each slice is stretched to the button's height.
        If gray Then
            tempBitmap = BitmapStore.GetBitmap(TGame.DC4_BUTTON2A)
            srcrec = New Rectangle(14, 0, 7, 35)
            ' The 7-pixel middle column fills width-28 pixels. With width 100 it is stretched to
            ' 72, and with the default 35 it stays 7.
            drec = New Rectangle(14, 0, Me.width - 28, height)
            DrawMod.DrawSimplePart2ColouredOld(g, tempBitmap, srcrec, drec, 0.25, 0.25, 0.25, 1)

            tempBitmap = BitmapStore.GetBitmap(TGame.DC4_BUTTON2A)
            srcrec = New Rectangle(0, 0, 14, 35)
            drec = New Rectangle(0, 0, 14, height)
            DrawMod.DrawSimplePart2ColouredOld(g, tempBitmap, srcrec, drec, 0.25, 0.25, 0.25, 1)

            tempBitmap = BitmapStore.GetBitmap(TGame.DC4_BUTTON2A)
            srcrec = New Rectangle(21, 0, 14, 35)
            ' The right cap is placed at width-14, so widths below 28 make the caps overlap.
            drec = New Rectangle(width - 14, 0, 14, height)
            DrawMod.DrawSimplePart2ColouredOld(g, tempBitmap, srcrec, drec, 0.25, 0.25, 0.25, 1)
        Else
            tempBitmap = BitmapStore.GetBitmap(TGame.DC4_BUTTON2A)
            srcrec = New Rectangle(14, 0, 7, 35)
            drec = New Rectangle(14, 0, Me.width - 28, height)
            DrawMod.DrawSimplePart2(g, tempBitmap, srcrec, drec)

            tempBitmap = BitmapStore.GetBitmap(TGame.DC4_BUTTON2A)
            srcrec = New Rectangle(0, 0, 14, 35)
            drec = New Rectangle(0, 0, 14, height)
            DrawMod.DrawSimplePart2(g, tempBitmap, srcrec, drec)

            tempBitmap = BitmapStore.GetBitmap(TGame.DC4_BUTTON2A)
            srcrec = New Rectangle(21, 0, 14, 35)
            drec = New Rectangle(width - 14, 0, 14, height)
            DrawMod.DrawSimplePart2(g, tempBitmap, srcrec, drec)
        End If
        ' A stored bitmap is centred by its own size. For width 100, height 35 and a 40 by 20
        ' image, x = 30 and y = 7.5, which rounds to 8.
        If iconNr < 0 Then
            icol = BitmapStore.GetWidth(OwnBitmapNr)
            irow = BitmapStore.Getheight(OwnBitmapNr)
            x = (width - icol) / 2
            y = (height - irow) / 2
            tempBitmap = BitmapStore.GetBitmap(OwnBitmapNr)
            DrawMod.DrawSimple(g, tempBitmap, x, y)
        Else
            ' Icons go into a 48 by 32 box. At 100 by 35, x = 26 and y = 1.5, which rounds to 2.
            x = (width - 48) / 2
            y = (height - 32) / 2
            If gray Then
                tempBitmap = BitmapStore.GetBitmap(TGame.DC4_ICONS)
                ' The cell is 42 by 32 at column iconNr*42 of the icon strip. It is passed where
                ' the frame calls pass their source rectangle, and the centred 48 by 32 box is
                ' passed as the destination.
                drec = New Rectangle(iconNr * 42, 0, 42, 32)
                srcrec = New Rectangle(x, y, 48, 32)
                DrawMod.DrawSimplePart2ColouredOld(g, tempBitmap, drec, srcrec, 0.3, 0.3, 0.3, 1)
            Else
                tempBitmap = BitmapStore.GetBitmap(TGame.DC4_ICONS)
                drec = New Rectangle(iconNr * 42, 0, 42, 32)
                srcrec = New Rectangle(x, y, 48, 32)
                DrawMod.DrawSimplePart2(g, tempBitmap, drec, srcrec)
            End If

        End If
        ' Only the Graphics is released. OwnBitmap stays with the base class and is returned.
        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap

    End Function


    Public Overrides Function PaintOverlay() As System.Drawing.Bitmap
        'Bild soll erneut gezeichnet werden.
        'Gibt Bitmap zurück

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        Dim icol As Integer
        Dim irow As Integer
        Dim x As Integer
        Dim y As Integer

        Dim tempBitmap As Bitmap
        Dim srcrec, drec As Rectangle

        ' The grayed-out look is identical to Paint, so a disabled button shows no change here.
        If gray Then
            tempBitmap = BitmapStore.GetBitmap(TGame.DC4_BUTTON2A)
            srcrec = New Rectangle(14, 0, 7, 35)
            drec = New Rectangle(14, 0, Me.width - 28, height)
            DrawMod.DrawSimplePart2ColouredOld(g, tempBitmap, srcrec, drec, 0.25, 0.25, 0.25, 1)

            tempBitmap = BitmapStore.GetBitmap(TGame.DC4_BUTTON2A)
            srcrec = New Rectangle(0, 0, 14, 35)
            drec = New Rectangle(0, 0, 14, height)
            DrawMod.DrawSimplePart2ColouredOld(g, tempBitmap, srcrec, drec, 0.25, 0.25, 0.25, 1)

            tempBitmap = BitmapStore.GetBitmap(TGame.DC4_BUTTON2A)
            srcrec = New Rectangle(21, 0, 14, 35)
            drec = New Rectangle(width - 14, 0, 14, height)
            DrawMod.DrawSimplePart2ColouredOld(g, tempBitmap, srcrec, drec, 0.25, 0.25, 0.25, 1)
        Else
            ' The non-gray frame comes from DC4_BUTTON2B instead of DC4_BUTTON2A, using the same
            ' slice layout.
            tempBitmap = BitmapStore.GetBitmap(TGame.DC4_BUTTON2B)
            srcrec = New Rectangle(14, 0, 7, 35)
            drec = New Rectangle(14, 0, Me.width - 28, height)
            DrawMod.DrawSimplePart2(g, tempBitmap, srcrec, drec)

            tempBitmap = BitmapStore.GetBitmap(TGame.DC4_BUTTON2B)
            srcrec = New Rectangle(0, 0, 14, 35)
            drec = New Rectangle(0, 0, 14, height)
            DrawMod.DrawSimplePart2(g, tempBitmap, srcrec, drec)

            tempBitmap = BitmapStore.GetBitmap(TGame.DC4_BUTTON2B)
            srcrec = New Rectangle(21, 0, 14, 35)
            drec = New Rectangle(width - 14, 0, 14, height)
            DrawMod.DrawSimplePart2(g, tempBitmap, srcrec, drec)
        End If
        If iconNr < 0 Then
            icol = BitmapStore.GetWidth(OwnBitmapNr)
            irow = BitmapStore.Getheight(OwnBitmapNr)
            x = (width - icol) / 2
            y = (height - irow) / 2
            tempBitmap = BitmapStore.GetBitmap(OwnBitmapNr)
            DrawMod.DrawSimple(g, tempBitmap, x, y)
        Else
            x = (width - 48) / 2
            y = (height - 32) / 2
            If gray Then
                tempBitmap = BitmapStore.GetBitmap(TGame.DC4_ICONS)
                drec = New Rectangle(iconNr * 42, 0, 42, 32)
                srcrec = New Rectangle(x, y, 48, 32)
                DrawMod.DrawSimplePart2ColouredOld(g, tempBitmap, drec, srcrec, 0.3, 0.3, 0.3, 1)
            Else
                tempBitmap = BitmapStore.GetBitmap(TGame.DC4_ICONS)
                ' Row y=32 of the icon strip is used here, while Paint and the gray branch use row
                ' 0.
                drec = New Rectangle(iconNr * 42, 32, 42, 32)
                srcrec = New Rectangle(x, y, 48, 32)
                DrawMod.DrawSimplePart2(g, tempBitmap, drec, srcrec)
            End If

        End If
        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap

    End Function



End Class
