''' <summary>
''' Builds a button image for the scene on the inherited OwnBitmap, either from a stored bitmap
''' picked by number or from a caller-supplied bitmap. Paint and PaintOverlay share the same
''' structure and differ only in the colour values, the branches they handle and the triangle
''' opacity; the colour values presumably give the normal and the highlighted look. Each call opens
''' a Graphics on OwnBitmap, draws the stored bitmap plain or scaled according to colorized and
''' resizex, optionally adds a two-layer play triangle, then disposes the Graphics and returns
''' OwnBitmap. Nothing clears OwnBitmap first, so each call draws over whatever the previous call
''' left.
''' </summary>
Public Class ButtonPartClass
    Inherits SubPartClass
    'zum Triangle Button Objekt im Szenenbild
    Public OwnBitmapNr As Integer
    ''' <summary>
    ''' Drawing variant, 0 to 4. Paint handles all five. PaintOverlay handles only 0, 1 and 3, so
    ''' with 2, 4 or any other value it draws nothing from the store.
    ''' </summary>
    Dim colorized As Integer
    ''' <summary>
    ''' True only when the Bitmap constructor is used. Both paint methods then skip the store
    ''' drawing and keep the cloned image as it is.
    ''' </summary>
    Dim overrule As Boolean
    ''' <summary>
    ''' -1 means draw unscaled. Paint and PaintOverlay test only resizex to choose between the plain
    ''' and the scaled draw calls.
    ''' </summary>
    Dim resizex, resizey As Integer
    ''' <summary>
    ''' When True, both paint methods draw a translucent triangle centred on the stored bitmap's
    ''' size.
    ''' </summary>
    Dim videoMode As Boolean

    Public Sub New(ByVal tbmpnr As Integer, Optional ByVal tcolorized As Integer = 0, Optional ByVal tDescript As String = "", Optional ByVal tResizeX As Integer = -1, Optional ByVal tresizeY As Integer = -1, Optional ByVal tVideoMode As Boolean = False)
        ' The base surface gets the stored bitmap's own size. A requested resize is applied
        ' afterwards, and only when both sizes are given.
        MyBase.New(BitmapStore.GetWidth(tbmpnr), BitmapStore.Getheight(tbmpnr))
        'OwnBitmap als Zeichenfläche reservieren
        If tResizeX > -1 And tresizeY > -1 Then
            Resize(tResizeX, tresizeY)
        End If

        OwnBitmapNr = tbmpnr
        overrule = False
        colorized = tcolorized
        Descript = tDescript
        resizex = tResizeX
        resizey = tresizeY
        videoMode = tVideoMode
    End Sub

    ''' <summary>
    ''' Uses a ready-made image instead of a store number. OwnBitmapNr, colorized and videoMode keep
    ''' their default values.
    ''' </summary>
    Public Sub New(ByVal tbmpnr As Bitmap, Optional ByVal tDescript As String = "") 'wenn man eine vorgefertigte Bitmap nutzen möchte
        MyBase.New(tbmpnr.Width, tbmpnr.Height)
        'OwnBitmap als Zeichenfläche reservieren
        OwnBitmap = CType(tbmpnr.Clone, Bitmap)
        overrule = True

        Descript = tDescript
    End Sub

    Public Overrides Function Paint() As System.Drawing.Bitmap
        'Bild soll erneut gezeichnet werden.
        'Gibt Bitmap zurück

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        If Not overrule Then
            If colorized = 0 Then
                ' Unscaled variants place the stored bitmap at 0,0. Scaled variants pass resizex
                ' and resizey plus the store's original size as the source size.
                If resizex = -1 Then
                    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0)
                Else
                    DrawMod.DrawScaled(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, False)
                End If
            ElseIf colorized = 1 Then
                If resizex = -1 Then
                    ' Variants 1 to 4 pass different colour values to DrawMod. Variants 3 and 4
                    ' use -0.3 and -0.6 with a final 1, the same shape of arguments as the scaled
                    ' calls.
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, 0, 0, 0, 0.2)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), -0.3, -0.3, -0.3, 1)
                End If
            ElseIf colorized = 2 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, 0, 0, 0, 0.5)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), -0.6, -0.6, -0.6, 1)
                End If
            ElseIf colorized = 3 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, -0.3, -0.3, -0.3, 1)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), -0.6, -0.6, -0.6, 1)
                End If
            ElseIf colorized = 4 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, -0.6, -0.6, -0.6, 1)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), -0.6, -0.6, -0.6, 1)
                End If
            End If
        End If
        ' The triangle geometry always uses the store bitmap's size, not resizex and resizey.
        If videoMode Then
            Dim width As Integer
            Dim height As Integer
            Dim midx, midy As Integer
            Dim size As Integer
            Dim x0, y0, x1, y1, x2, y2 As Integer
            width = BitmapStore.GetWidth(OwnBitmapNr)
            height = BitmapStore.Getheight(OwnBitmapNr)
            ' Integer assignment from a Double rounds. For example, width 60 and height 45 give
            ' midx 30 and midy 22, because 22.5 rounds to even.
            midx = width / 2
            midy = height / 2

            ' The size is the smaller of a third of the width and a third of the height. For 60 by
            ' 45 that gives min(20, 15) = 15.
            size = width / 3
            If CInt(height / 3) < size Then
                size = height / 3
            End If

            ' For 60 by 45 this gives a right-pointing triangle: (15,7), (15,37) and (45,22).
            x0 = midx - size
            y0 = midy - size

            x1 = midx - size
            y1 = midy + size

            x2 = midx + size
            y2 = midy
            Dim points As Point()
            points = New Point(2) {}

            points(0).X = x0
            points(0).Y = y0
            points(1).X = x1
            points(1).Y = y1
            points(2).X = x2
            points(2).Y = y2


            ' A grey outer triangle with alpha 50 is drawn first, without antialiasing.
            Dim myBrush As New SolidBrush(Color.FromArgb(50, 155, 155, 155))
            g.FillPolygon(myBrush, points)
            myBrush.Dispose()

            ' Antialiasing is switched on only after the outer fill, so only the inner triangle is
            ' smoothed.
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            ' The inner triangle is inset by 3 and 5 pixels. For the example above it becomes
            ' (18,12), (18,32) and (40,22).
            points(0).X = x0 + 3
            points(0).Y = y0 + 5
            points(1).X = x1 + 3
            points(1).Y = y1 - 5
            points(2).X = x2 - 5
            points(2).Y = y2

            myBrush = New SolidBrush(Color.FromArgb(100, 255, 255, 255))
            g.FillPolygon(myBrush, points)
            myBrush.Dispose()
        End If


        ' Releases the Graphics, while OwnBitmap itself stays owned by the base class and is
        ' returned.
        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap

    End Function

    ''' <summary>
    ''' Draws the same layout as Paint but with different colour values. The triangle here is more
    ''' opaque: alpha 100 grey and solid white.
    ''' </summary>
    Public Overrides Function PaintOverlay() As System.Drawing.Bitmap
        'Bild soll erneut gezeichnet werden.
        'Gibt Bitmap zurück

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        If Not overrule Then
            If colorized = 0 Then
                If resizex = -1 Then
                    ' Variant 0 gets 0.2 shifts or, when scaled, 1,0,0. Variants 1 and 3 unscaled
                    ' use neutral values.
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, 0.2, 0.2, 0.2, 1)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), 1, 0, 0, 1)
                End If
            ElseIf colorized = 1 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, 0, 0, 0, 1)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), 0, 0, 0, 1)
                End If
            ElseIf colorized = 3 Then
                If resizex = -1 Then
                    DrawMod.Draw(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, 0, 0, 0, 1)
                Else
                    DrawMod.DrawScaledColorized(g, BitmapStore.GetBitmap(OwnBitmapNr), 0, 0, resizex, resizey, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr), -0.6, -0.6, -0.6, 1)
                End If
            End If
        End If

        If videoMode Then
            Dim width As Integer
            Dim height As Integer
            Dim midx, midy As Integer
            Dim size As Integer
            Dim x0, y0, x1, y1, x2, y2 As Integer
            width = BitmapStore.GetWidth(OwnBitmapNr)
            height = BitmapStore.Getheight(OwnBitmapNr)
            midx = width / 2
            midy = height / 2

            size = width / 3
            If CInt(height / 3) < size Then
                size = height / 3
            End If

            x0 = midx - size
            y0 = midy - size

            x1 = midx - size
            y1 = midy + size

            x2 = midx + size
            y2 = midy
            Dim points As Point()
            points = New Point(2) {}

            points(0).X = x0
            points(0).Y = y0
            points(1).X = x1
            points(1).Y = y1
            points(2).X = x2
            points(2).Y = y2


            ' Outer triangle alpha 100, double the value used in Paint.
            Dim myBrush As New SolidBrush(Color.FromArgb(100, 155, 155, 155))
            g.FillPolygon(myBrush, points)
            myBrush.Dispose()

            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            points(0).X = x0 + 3
            points(0).Y = y0 + 5
            points(1).X = x1 + 3
            points(1).Y = y1 - 5
            points(2).X = x2 - 5
            points(2).Y = y2

            ' The inner triangle is fully opaque white.
            myBrush = New SolidBrush(Color.FromArgb(255, 255, 255, 255))
            g.FillPolygon(myBrush, points)
            myBrush.Dispose()
        End If


        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap

    End Function

End Class
