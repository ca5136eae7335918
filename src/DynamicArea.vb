''' <summary>
''' Renders a markup string as a scrollable page. The markup is parsed by DynamicData into text and
''' picture elements, which MakeBitmap lays out once onto a tall "paper" bitmap. Each Paint then
''' copies a Height-tall window of that paper, starting at scroll offset curY, into OwnBitmap, and
''' adds a scrollbar when the content is taller than the view. Tooltip regions from the text areas
''' are stored in the base mouse lists in paper coordinates, and Paint shifts them whenever curY has
''' changed. Scrolling comes from the wheel, ShiftUp/ShiftDown, clicks on the bar, and a drag that
''' runs from Click through MouseMove until HandleMouseUp ends it.
''' </summary>
Public Class DynamicArea
    Inherits SubPartClass

    Private OwnFont As System.Drawing.Font
    Private Width As Integer
    Private Height As Integer
    Private game As GameClass
    ''' <summary>
    ''' Copy of the caller's background region, drawn under the paper on every Paint; stays Nothing
    ''' when no background was given or only the height is being measured.
    ''' </summary>
    Private backbitmap As Bitmap
    ''' <summary>
    ''' Source offsets into the caller's background bitmap, kept as passed to the constructor.
    ''' </summary>
    Private bx As Integer
    Private by As Integer

    ''' <summary>
    ''' Set to 1 while the scrollbar thumb is being dragged; MouseMove only scrolls while it is 1,
    ''' and HandleMouseUp clears it.
    ''' </summary>
    Private clickscroll As Integer
    ''' <summary>
    ''' Markup source that DynamicData parses on every MakeBitmap and DoJustCheckHeight call.
    ''' </summary>
    Public texty As String

    ''' <summary>
    ''' Paper row shown at the top of the view, kept between 0 and maxY - Height by every scroll
    ''' path.
    ''' </summary>
    Private curY As Integer

    ''' <summary>
    ''' Height of the paper bitmap, which is the full scrollable content height; it stays 0 if
    ''' MakeBitmap never ran.
    ''' </summary>
    Private maxY As Integer
    ''' <summary>
    ''' Value of curY at the last Paint, used to move the mouse rectangles by the scroll difference.
    ''' </summary>
    Private lastY As Integer

    Private paper As Bitmap

    ''' <summary>
    ''' When True there is no scrollbar, no paper background tiles, and the paper is the full Width.
    ''' </summary>
    Private alwaysBlockScrollBar As Boolean

    ''' <summary>
    ''' When True (and scrolling is allowed) the paper is Width - 30 wide instead of the fixed 540.
    ''' </summary>
    Private useActualWidth As Boolean

    ''' <summary>
    ''' Releases both owned bitmaps; setting backbitmap to Nothing also makes Paint skip the
    ''' background step.
    ''' </summary>
    Overrides Sub SubDispose()

        If Not IsNothing(backbitmap) Then
            backbitmap.Dispose()
            backbitmap = Nothing
        End If

        If Not IsNothing(paper) Then
            paper.Dispose()
            paper = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Each wheel notch scrolls 20 pixels through ShiftUp or ShiftDown. For example, MouseWheel = 3
    ''' lowers curY by 60, stopping at 0. The counter is consumed and MouseWheelWait is set to 4,
    ''' and True reports that the wheel was handled.
    ''' </summary>
    Overrides Function HandleTimerWheel(ByVal x As Integer, ByVal y As Integer, ByRef tWindow As WindowClass) As Boolean

        If game.EditObj.MouseWheel > 0 Then
            For i As Integer = 1 To game.EditObj.MouseWheel Step 1
                ShiftUp()
            Next

            game.EditObj.MouseWheel = 0
            game.EditObj.MouseWheelWait = 4
            Return True
        ElseIf game.EditObj.MouseWheel < 0 Then
            For i As Integer = -1 To game.EditObj.MouseWheel Step -1
                ShiftDown()
            Next
            game.EditObj.MouseWheel = 0
            game.EditObj.MouseWheelWait = 4
            Return True
        Else
            Return False
        End If

    End Function

    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal theight As Integer, ByVal tTexty As String, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal talwaysBlockScrollBar As Boolean = False, Optional ByVal tJustCheckHeight As Boolean = False, Optional ByVal tUseActualWidth As Boolean = False)

        ' Reaching this point requires the base constructor, because OwnBitmap is sized by it and
        ' used just below.
        MyBase.New(twidth, theight)
        Width = twidth
        Height = theight
        game = tgame

        texty = tTexty
        useActualWidth = tUseActualWidth

        alwaysBlockScrollBar = talwaysBlockScrollBar

        ' The background region is captured only when it will be drawn; a measuring instance skips
        ' it along with MakeBitmap.
        If Not IsNothing(tbackbitmap) And Not tJustCheckHeight Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            Dim g As Graphics = Graphics.FromImage(backbitmap)
            ' SourceCopy makes the copied pixels, alpha included, replace the new bitmap's
            ' contents instead of blending with them.
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.DrawImage(tbackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
            g.Dispose()
        End If

        bx = bbx
        by = bby

        MouseOver = True

        ' With tJustCheckHeight no paper is built, so Paint must not be called and HeightUsed
        ' returns 0; such an instance is meant for DoJustCheckHeight.
        If Not tJustCheckHeight Then MakeBitmap()

    End Sub


        Overrides Function HeightUsed() As Integer
            Return maxY
        End Function

    ''' <summary>
    ''' The first rectangle that strictly contains the point supplies the tip; edge pixels do not
    ''' count. TipColor is reset first so that a miss leaves it at 0. The rectangles are in view
    ''' coordinates because Paint keeps them shifted by the scroll.
    ''' </summary>
    Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)

        game.EditObj.TipColor = 0

        For i As Integer = 0 To MouseCounter Step 1
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    game.EditObj.TipButton = True
                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)
                    game.EditObj.TipColor = MouseData(i)


                    ' An empty tip text is replaced by a dotted placeholder so the tip still has
                    ' content.
                    If game.EditObj.TipText.Length = 0 Then game.EditObj.TipText = "..................."

                    Exit For
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the height of the tallest single element, not the bottom of the lowest one. A text
    ''' field counts as its measured height plus 24, and a picture as the height of its event
    ''' picture. For example, a text area measuring 200 gives 224.
    ''' </summary>
    Function DoJustCheckHeight() As Integer

        Dim dat As DynamicData

        dat = New DynamicData(texty)

        Dim BestH As Integer = 0

        For I As Integer = 0 To dat.elementCounter Step 1
            Dim newHeight As Integer
            If dat.element(I).type = DynamicType.TextField Then

                ' Font names containing "courier" use the game's BradatroFont4b instead of a dynamic
                ' font.
                If InStr(dat.element(I).fontName, "courier") > 0 Then

                    Dim checkarea As New TextAreaClass2(game, dat.element(I).w, dat.element(I).h / dat.element(I).lineHeight, game.BradatroFont4b, dat.element(I).texty, dat.element(I).lineHeight, Nothing, -1, -1, True, True, , , dat.element(I).color.R, dat.element(I).color.G, dat.element(I).color.B, dat.element(I).color.A, , True, , True)
                    newHeight = checkarea.HeightUsed + 24


                    If newHeight > BestH Then BestH = newHeight
                Else
                    Dim dynfont As Integer = game.AddDynFont(dat.element(I).fontName, dat.element(I).fontSize, dat.element(I).fontStyle)
                    If dynfont > -1 Then
                        Dim checkarea As New TextAreaClass2(game, dat.element(I).w, dat.element(I).h / dat.element(I).lineHeight, game.DynFont(dynfont), dat.element(I).texty, dat.element(I).lineHeight, Nothing, -1, -1, True, True, , , dat.element(I).color.R, dat.element(I).color.G, dat.element(I).color.B, dat.element(I).color.A, , True, , True)
                        newHeight = checkarea.HeightUsed + 24


                        If newHeight > BestH Then BestH = newHeight
                    End If
                End If

            End If
            ' Only pictures with an event picture index are measured; portrait-only pictures do
            ' not add to the height.
            If dat.element(I).type = DynamicType.PictureField Then
                If dat.element(I).eventPicture > -1 Then
                    newHeight = BitmapStore.Getheight(game.Data.EventPicNr(dat.element(I).eventPicture))
                    If newHeight > BestH Then BestH = newHeight
                End If
            End If
        Next

        Return BestH

    End Function


    ''' <summary>
    ''' Builds the paper in three passes: measure the text fields, size and tile the paper, then
    ''' draw every element and collect its tooltip regions. It must run before Paint, since Paint
    ''' reads paper.
    ''' </summary>
    Sub MakeBitmap()

        ClearMouse()
        Dim dat As DynamicData

        dat = New DynamicData(texty)

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        Dim maxL As Integer = 0

        For I As Integer = 0 To dat.elementCounter Step 1
            ' First pass: each text field is measured with the same arguments used for drawing,
            ' and its h is overwritten, so the sizing and drawing passes below use the measured
            ' height.
            If dat.element(I).type = DynamicType.TextField Then

                Dim Dynfont As Integer = game.AddDynFont(dat.element(I).fontName, dat.element(I).fontSize, dat.element(I).fontStyle)
                Dim maxL2 As Integer = 0

                If InStr(dat.element(I).fontName, "courier") > 0 Then

                    Dim checkarea As New TextAreaClass2(game, dat.element(I).w, dat.element(I).h / dat.element(I).lineHeight, game.BradatroFont4b, dat.element(I).texty, dat.element(I).lineHeight, Nothing, -1, -1, True, True, , , dat.element(I).color.R, dat.element(I).color.G, dat.element(I).color.B, dat.element(I).color.A, , True, , True)

                    maxL2 = checkarea.HeightUsed + dat.element(I).y
                    If maxL2 > maxL Then maxL = maxL2 + dat.element(I).lineHeight * 1 + 48

                    ' New height = measured text height + one lineHeight + 48; for example, 300 +
                    ' 20 + 48 = 368. That value also sets the row count passed when the field is
                    ' drawn.
                    dat.element(I).h = checkarea.HeightUsed + dat.element(I).lineHeight * 1 + 48

                ElseIf Dynfont > -1 Then


                    ' When the font cannot be created (Dynfont = -1) neither branch runs, and the
                    ' element keeps its parsed h.
                    If dat.element(I).center = False Then

                        Dim checkarea As New TextAreaClass2(game, dat.element(I).w, dat.element(I).h / dat.element(I).lineHeight, game.DynFont(Dynfont), dat.element(I).texty, dat.element(I).lineHeight, Nothing, -1, -1, True, True, , , dat.element(I).color.R, dat.element(I).color.G, dat.element(I).color.B, dat.element(I).color.A, , True, , True)

                        maxL2 = checkarea.HeightUsed + dat.element(I).y
                        If maxL2 > maxL Then maxL = maxL2 + dat.element(I).lineHeight * 1 + 48
                        dat.element(I).h = checkarea.HeightUsed + dat.element(I).lineHeight * 1 + 48

                    Else

                        ' The centered variant differs only by a True in one more optional
                        ' argument.
                        Dim checkarea As New TextAreaClass2(game, dat.element(I).w, dat.element(I).h / dat.element(I).lineHeight, game.DynFont(Dynfont), dat.element(I).texty, dat.element(I).lineHeight, Nothing, -1, -1, True, True, , True, dat.element(I).color.R, dat.element(I).color.G, dat.element(I).color.B, dat.element(I).color.A, , True, , True)

                        maxL2 = checkarea.HeightUsed + dat.element(I).y
                        If maxL2 > maxL Then maxL = maxL2 + dat.element(I).lineHeight * 1 + 48
                        dat.element(I).h = checkarea.HeightUsed + dat.element(I).lineHeight * 1 + 48
                    End If

                End If

            Else
                If dat.element(I).type = DynamicType.PictureField Then
                    If dat.element(I).y + dat.element(I).h > maxL Then
                        maxL = dat.element(I).y + dat.element(I).h + 48
                    End If
                End If
            End If

        Next

        If maxY < Height Then maxY = Height

        ' The minimum paper height is Height rounded down to a multiple of 100, at least 100, so
        ' the tiles below fit. For example, Height 350 gives 300.
        maxY = Height
        maxY = maxY - (maxY Mod 100)

        If maxY < 100 Then maxY = 100

        ' The paper then grows to the lowest element's bottom. For example, y 40 + h 500 gives
        ' maxY 540, which is not rounded to 100.
        For I As Integer = 0 To dat.elementCounter Step 1
            If dat.element(I).y + dat.element(I).h > maxY Then maxY = dat.element(I).y + dat.element(I).h
        Next

        ' Every rebuild starts the view at the top.
        curY = 0

        If alwaysBlockScrollBar = False Then
            If useActualWidth Then
                If alwaysBlockScrollBar = False Then
                    ' Leaving 30 pixels off the paper width makes room for the 20-pixel scrollbar
                    ' drawn at Width - 20.
                    paper = New Bitmap(Width - 30, maxY, Imaging.PixelFormat.Format32bppPArgb)
                Else
                    paper = New Bitmap(Width, maxY, Imaging.PixelFormat.Format32bppPArgb)
                End If

            Else
                paper = New Bitmap(540, maxY, Imaging.PixelFormat.Format32bppPArgb)
            End If
        Else
            paper = New Bitmap(Width, maxY, Imaging.PixelFormat.Format32bppPArgb)
        End If
        paper.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g.Dispose()
        g = Graphics.FromImage(paper)

        ' The paper is tiled with a 100-pixel top piece, middle pieces every 100 rows, and a
        ' bottom piece at maxY - 100. With maxY = 540, middles go at 100 through 400 and the
        ' bottom at 440, overlapping the last middle piece. When the scrollbar is blocked, nothing
        ' is tiled and the paper starts transparent.
        If alwaysBlockScrollBar = False Then
            If useActualWidth Then

                Dim pick As Integer = Width
                If alwaysBlockScrollBar = False Then pick = pick - 30

                g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                ' Here the tiles are stretched to the paper width; the branch below draws them at
                ' their native size.
                g.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK1), 0, 0, pick, 100)
                For i As Integer = 100 To maxY - 101 Step 100
                    g.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK2), 0, i, pick, 100)
                Next
                g.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK3), 0, maxY - 100, pick, 100)
                g.CompositingMode = Drawing2D.CompositingMode.SourceOver
            Else


                g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                g.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK1), 0, 0)
                For i As Integer = 100 To maxY - 101 Step 100
                    g.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK2), 0, i)
                Next
                g.DrawImage(BitmapStore.GetBitmap(game.PAPERBACK3), 0, maxY - 100)
                g.CompositingMode = Drawing2D.CompositingMode.SourceOver
            End If
        End If

        ' Third pass: each text field is painted into its own TextAreaClass2. Its mouse regions
        ' are offset by the element's x and y so they sit in paper coordinates, and its bitmap is
        ' stamped onto the paper.
        For I As Integer = 0 To dat.elementCounter Step 1
            If dat.element(I).type = DynamicType.TextField Then

                Dim Dynfont As Integer = game.AddDynFont(dat.element(I).fontName, dat.element(I).fontSize, dat.element(I).fontStyle)

                Dim maxL2 As Integer = 0

                If InStr(dat.element(I).fontName, "courier") > 0 Then

                    Dim area As New TextAreaClass2(game, dat.element(I).w, dat.element(I).h / dat.element(I).lineHeight, game.BradatroFont4b, dat.element(I).texty, dat.element(I).lineHeight, Nothing, -1, -1, True, True, , , dat.element(I).color.R, dat.element(I).color.G, dat.element(I).color.B, dat.element(I).color.A, , True, , True)
                    area.Paint()
                    For j As Integer = 0 To area.MouseCounter Step 1
                        AddMouse(New Rectangle(area.MouseRect(j).X + dat.element(I).x, area.MouseRect(j).Y + dat.element(I).y, area.MouseRect(j).Width, area.MouseRect(j).Height), area.MouseTitle(j), area.MouseText(j), area.MouseData(j))
                    Next

                    g.DrawImage(area.OwnBitmap, dat.element(I).x, dat.element(I).y)
                ElseIf Dynfont > -1 Then
                    If dat.element(I).center = False Then
                        Dim area As New TextAreaClass2(game, dat.element(I).w, dat.element(I).h / dat.element(I).lineHeight, game.DynFont(Dynfont), dat.element(I).texty, dat.element(I).lineHeight, Nothing, -1, -1, True, True, , , dat.element(I).color.R, dat.element(I).color.G, dat.element(I).color.B, dat.element(I).color.A, , True, , True)
                        area.Paint()
                        For j As Integer = 0 To area.MouseCounter Step 1
                            AddMouse(New Rectangle(area.MouseRect(j).X + dat.element(I).x, area.MouseRect(j).Y + dat.element(I).y, area.MouseRect(j).Width, area.MouseRect(j).Height), area.MouseTitle(j), area.MouseText(j), area.MouseData(j))
                        Next

                        g.DrawImage(area.OwnBitmap, dat.element(I).x, dat.element(I).y)
                    Else
                        Dim area As New TextAreaClass2(game, dat.element(I).w, dat.element(I).h / dat.element(I).lineHeight, game.DynFont(Dynfont), dat.element(I).texty, dat.element(I).lineHeight, Nothing, -1, -1, True, True, , True, dat.element(I).color.R, dat.element(I).color.G, dat.element(I).color.B, dat.element(I).color.A, , True, , True)
                        area.Paint()
                        For j As Integer = 0 To area.MouseCounter Step 1
                            AddMouse(New Rectangle(area.MouseRect(j).X + dat.element(I).x, area.MouseRect(j).Y + dat.element(I).y, area.MouseRect(j).Width, area.MouseRect(j).Height), area.MouseTitle(j), area.MouseText(j), area.MouseData(j))
                        Next

                        g.DrawImage(area.OwnBitmap, dat.element(I).x, dat.element(I).y)
                    End If

                End If


            End If
            If dat.element(I).type = DynamicType.PictureField Then
                ' A positive historicalUnitPortrait takes priority over eventPicture; an ID that
                ' is not found draws nothing.
                If dat.element(I).historicalUnitPortrait > 0 Then
                    Dim newX As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(dat.element(I).historicalUnitPortrait)
                    If newX > -1 Then
                        If dat.element(I).w > 0 Then
                            DrawOfficer(g, newX, dat.element(I).x, dat.element(I).y, dat.element(I).w, dat.element(I).h)
                        Else
                            ' Without a width, the portrait is drawn at the default size of 95 by
                            ' 105.
                            DrawOfficer(g, newX, dat.element(I).x, dat.element(I).y, 95, 105)
                        End If
                    End If

                Else
                    If dat.element(I).w > 0 Then
                        ' The color bytes become 0–1 multipliers. For example, (255,128,0,255)
                        ' becomes 1, about 0.5, 0, 1, which tints the image while it is scaled to
                        ' w by h.
                        DrawScaledColorized(g, BitmapStore.GetBitmap(game.Data.EventPicNr(dat.element(I).eventPicture)), dat.element(I).x, dat.element(I).y, dat.element(I).w, dat.element(I).h, BitmapStore.GetBitmap(game.Data.EventPicNr(dat.element(I).eventPicture)).Width, BitmapStore.GetBitmap(game.Data.EventPicNr(dat.element(I).eventPicture)).Height, dat.element(I).color.R / 255, dat.element(I).color.G / 255, dat.element(I).color.B / 255, dat.element(I).color.A / 255)
                    Else
                        ' Opaque white means no tint, so the plain draw at native size is used;
                        ' any other color goes through the tinted Draw.
                        If dat.element(I).color.R = 255 And dat.element(I).color.G = 255 And dat.element(I).color.B = 255 And dat.element(I).color.A = 255 Then

                            DrawSimple(g, BitmapStore.GetBitmap(game.Data.EventPicNr(dat.element(I).eventPicture)), dat.element(I).x, dat.element(I).y)
                        Else
                            Draw(g, BitmapStore.GetBitmap(game.Data.EventPicNr(dat.element(I).eventPicture)), dat.element(I).x, dat.element(I).y, dat.element(I).color.R / 255, dat.element(I).color.G / 255, dat.element(I).color.B / 255, dat.element(I).color.A / 255)
                        End If

                    End If
                End If
            End If
        Next
        g.Dispose()
        g = Nothing

    End Sub

    ''' <summary>
    ''' Order matters: shift the mouse rectangles, draw the background copy, draw the paper window,
    ''' then overlay the scrollbar.
    ''' </summary>
    Overrides Function Paint() As Bitmap

        Dim g As Graphics
        Dim i, ii As Integer
        Dim Tex As String

        Dim size As New SizeF
        Dim rescaleTo As Single

        g = Graphics.FromImage(OwnBitmap)

        ' The scroll difference d is applied to every rectangle. For example, scrolling down 20
        ' (curY 0 to 20) moves each rectangle up by 20, so the tooltips follow the content.
        If lastY <> curY Then
            Dim d As Integer = lastY - curY
            For i = 0 To MouseCounter Step 1
                MouseRect(i).Y = MouseRect(i).Y + d
            Next
            lastY = curY
        End If

        If Not IsNothing(backbitmap) Then
            ' SourceCopy resets every pixel from the background, erasing the previous frame.
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            DrawMod.DrawSimple(g, backbitmap, 0, 0)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If

        If alwaysBlockScrollBar = False Then

            If useActualWidth Then
                If alwaysBlockScrollBar = False Then
                    ' The source rectangle starts at row curY of the paper, which is the scroll
                    ' itself.
                    g.DrawImage(paper, New Rectangle(0, 0, Width - 30, Height), New Rectangle(0, curY, Width - 30, Height), GraphicsUnit.Pixel)
                Else
                    g.DrawImage(paper, New Rectangle(0, 0, Width, Height), New Rectangle(0, curY, Width, Height), GraphicsUnit.Pixel)
                End If
            Else
                g.DrawImage(paper, New Rectangle(0, 0, 540, Height), New Rectangle(0, curY, 540, Height), GraphicsUnit.Pixel)
            End If
        Else
            g.DrawImage(paper, New Rectangle(0, 0, Width, Height), New Rectangle(0, curY, Width, Height), GraphicsUnit.Pixel)
        End If

        If alwaysBlockScrollBar = False Then
            If maxY > Height Then
                Dim x As Integer
                Dim y As Integer
                Dim t As Integer

                x = Width - 20
                ' Thumb position maps curY onto the track between 8 and Height - 8. With Height
                ' 400, maxY 800 and curY 200: 384 × 0.5 + 8 = 200. At curY 400 the result 392 is
                ' clamped to 384.
                y = (Height - 16) * (curY / (maxY - Height)) + 8
                If y > Height - 16 Then y = Height - 16
                ii = 20
                i = 10

                ' A 4-pixel middle slice of the list background is stretched down the whole track,
                ' and then 3-pixel caps are drawn at the top and near the bottom.
                DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.LISTBACK), New Rectangle(0, 3, 20, 4), New Rectangle(x, 3, 20, Height))
                DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.LISTBACK), New Rectangle(0, 0, 20, 3), New Rectangle(x, 0, 20, 3))
                DrawSimplePart2(g, BitmapStore.GetBitmap(DrawMod.TGame.LISTBACK), New Rectangle(0, 7, 20, 3), New Rectangle(x, Height - 8, 20, 3))

                DrawSimple(g, BitmapStore.GetBitmap(DrawMod.TGame.LISTUP), x, 0)
                DrawSimple(g, BitmapStore.GetBitmap(DrawMod.TGame.LISTDOWN), x, Height - 8)
                DrawSimple(g, BitmapStore.GetBitmap(DrawMod.TGame.LISTBLOCK), x, y)
            End If
        End If

        Return OwnBitmap

    End Function

    ''' <summary>
    ''' Scrolls 20 pixels down, clamped to maxY - Height; it does nothing when the content fits the
    ''' view.
    ''' </summary>
    Overrides Sub ShiftDown()
        If maxY > Height Then
            curY = curY + 20
            If curY > maxY - Height Then curY = maxY - Height
        End If
    End Sub

    ''' <summary>
    ''' Scrolls 20 pixels up, clamped at 0; it does nothing when the content fits the view.
    ''' </summary>
    Overrides Sub ShiftUp()
        If maxY > Height Then
            curY = curY - 20
            If 0 > curY Then curY = 0
        End If
    End Sub

    ''' <summary>
    ''' Ends a thumb drag. It returns 1 if a drag was active, so the caller knows the release was
    ''' consumed, and -1 otherwise.
    ''' </summary>
    Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As Integer

        If clickscroll = 1 Or Scroller = True Then

            clickscroll = 0
            Scroller = False

            Return 1
        End If

        Return -1

    End Function

    ''' <summary>
    ''' Only clicks in the 20-pixel scrollbar column count, and only when the content is scrollable.
    ''' The top 8 pixels scroll up 20, the bottom 8 scroll down 20, and the rest of the track jumps
    ''' to the point and starts a drag. Any other click reaches End Function with no Return, so it
    ''' yields the Integer default 0.
    ''' </summary>
    Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer

        Dim i As Integer

        i = y
        If alwaysBlockScrollBar = False Then
            If Not (maxY <= Height) Then
                If x > Width - 20 Then
                    If y >= 0 And y <= 8 Then
                        curY = curY - 20
                        clickscroll = 0
                        If 0 > curY Then curY = 0
                        Return -1
                    ElseIf y > Height - 8 Then
                        curY = curY + 20
                        clickscroll = 0
                        If curY > maxY - Height Then
                            curY = maxY - Height
                        End If
                        Return -1
                    Else
                        clickscroll = 1
                        Scroller = True
                        ' The track position maps to curY through the inverse of the thumb
                        ' formula. With Height 400, maxY 800 and y = 200: 400 × (192 / 384) = 200.
                        curY = ((maxY - Height) * ((y - 8) / (Height - 16)))
                        If 0 > curY Then curY = 0
                        If curY > maxY - Height Then
                            curY = maxY - Height
                        End If
                        Return -1
                    End If
                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' While a drag is active, the same mapping as Click turns the pointer's y into curY, clamped
    ''' to the scroll range, and True is returned. Otherwise it returns False, which includes every
    ''' case when the scrollbar is blocked.
    ''' </summary>
    Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean

        Dim i As Integer

        i = y
        If alwaysBlockScrollBar = False Then
            If clickscroll = 1 Then
                clickscroll = 1
                Scroller = True

                clickscroll = 1
                Scroller = True
                curY = ((maxY - Height) * ((y - 8) / (Height - 16)))
                If 0 > curY Then curY = 0
                If curY > maxY - Height Then
                    curY = maxY - Height
                End If
                Return True

            End If
        End If

        Return False

    End Function

End Class
