' Draws a scrollable, optionally headed list of rows from an ATListClass into the part's own
' bitmap, and turns mouse input into selection or scrolling. The constructor fixes the geometry,
' fonts and an optional background snapshot. Paint rebuilds the whole image from ListObj, TopItem
' and ListSelect on each call. Click, MouseMove and HandleMouseUp change those same fields: Click
' selects a row, steps the view with the arrow rows or starts a scrollbar drag (clickscroll = 1),
' MouseMove continues the drag and HandleMouseUp ends it. Refresh swaps in new list data and
' clamps TopItem before the next Paint.
Imports System.Drawing.Drawing2D

Public Class ATListSubPartClass
    Inherits SubPartClass
    ''' <summary>
    ''' Row count parameter; the box actually shows ListSize + 1 item rows, plus a header row and an
    ''' arrow row when DoTopAndBottom is set.
    ''' </summary>
    Dim ListSize As Integer
    Dim ListSelect As Integer
    ''' <summary>
    ''' Index of the first item shown. Refresh, Click and MouseMove clamp it to 0..ListCount -
    ''' ListSize; Paint forces it to 0 when the whole list fits.
    ''' </summary>
    Public TopItem As Integer

    Dim ListObj As ATListClass

    Dim OwnFont As Font
    Dim ownfont2 As Font
    ''' <summary>
    ''' Pixel height of every row. The base constructor call repeats this value as a literal 16, so
    ''' the two must change together.
    ''' </summary>
    Const ItemSize As Integer = 16
    Dim ItemFontOffset As Integer = 3
    Dim LeftTextOffset As Integer = 5

    Dim Width As Integer
    Dim Height As Integer
    Dim game As GameClass

    Dim Header As String
    Dim HeaderCenter As Boolean

    Dim Highlight As Boolean
    Dim ShowPair As Boolean
    ''' <summary>
    ''' Pixel width reserved at the right, left of the scrollbar, for the value columns drawn in
    ''' ShowPair mode.
    ''' </summary>
    Dim ValueWidth As Integer
    ''' <summary>
    ''' When True, row 0 holds the header and up arrow and row ListSize + 2 holds the down arrow, so
    ''' item rows start one row down.
    ''' </summary>
    Dim DoTopAndBottom As Boolean
    ''' <summary>
    ''' Private copy of the caller's background region, repainted under the list each Paint;
    ''' released in SubDispose.
    ''' </summary>
    Dim backbitmap As Bitmap
    ''' <summary>
    ''' 1 while the user drags in the scrollbar column; MouseMove only scrolls in that state.
    ''' </summary>
    Dim clickscroll As Integer


    ''' <summary>
    ''' Header is replaced only by a non-empty argument, and unlike the constructor it is not
    ''' upper-cased here. TopItem is clamped because the new list may be shorter than the old one.
    ''' </summary>
    Public Overrides Sub Refresh(ByVal tListObj As ATListClass, ByVal tlistselect As Integer, Optional ByVal theader As String = "")
        ListObj = tListObj
        ListSelect = tlistselect
        If Len(theader) > 0 Then Header = theader

        ' Example: ListCount 12, ListSize 10, TopItem 5 gives 2. A list shorter than ListSize
        ' drives this negative, which the next line turns into 0.
        If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
        If TopItem < 0 Then TopItem = 0


        ' Clears the part through the base class so the new data is drawn on the next paint cycle.
        Clear()
    End Sub

    Public Overrides Sub SubDispose()
        If IsNothing(backbitmap) = False Then
            backbitmap.Dispose()
            backbitmap = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The base size assumes header and arrow rows, (tlistsize + 3) * 16; for tlistsize 10 that is
    ''' 208 pixels high. The Resize below shrinks it to (tlistsize + 1) rows when those rows are
    ''' off.
    ''' </summary>
    Public Sub New(ByVal tListobj As ATListClass, ByVal tlistsize As Integer, ByVal twidth As Integer, ByVal tlistselect As Integer, ByVal tgame As GameClass, Optional ByVal systemfont As Boolean = False, Optional ByVal tHeader As String = "", Optional ByVal tHeaderCenter As Boolean = True, Optional ByVal tHighlight As Boolean = True, Optional ByVal tTop As Integer = 0, Optional ByVal tShowPair As Boolean = False, Optional ByVal tValueWidth As Integer = 50, Optional ByVal tdotopandbottom As Boolean = True, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1)
        MyBase.New(twidth, (tlistsize + 3) * 16)
        If tdotopandbottom = False Then
            Resize(twidth, (tlistsize + 1) * ItemSize)
        End If
        ShowPair = tShowPair
        ValueWidth = tValueWidth
        DoTopAndBottom = tdotopandbottom
        ' A background bitmap is sampled once, at (bbx, bby) with the part's own size, so Paint
        ' never needs the caller's bitmap again.
        If IsNothing(tbackbitmap) = False Then
            backbitmap = New Bitmap(OwnBitmap.Width, OwnBitmap.Height, Imaging.PixelFormat.Format32bppPArgb)
            backbitmap.SetResolution(DPIx, DPIy)
            Dim graphtemp As Graphics = Graphics.FromImage(backbitmap)
            ' SourceCopy makes the copied pixels, alpha included, replace the blank target instead
            ' of being blended onto it.
            graphtemp.CompositingMode = CompositingMode.SourceCopy
            graphtemp.DrawImage(tbackbitmap, New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height), New Rectangle(bbx, bby, OwnBitmap.Width, OwnBitmap.Height), GraphicsUnit.Pixel)
            graphtemp.CompositingMode = CompositingMode.SourceOver
            graphtemp.Dispose()

        End If
        Width = twidth
        ' Mirrors the size passed to the base constructor or Resize above; Paint uses these fields
        ' for all layout.
        Height = (tlistsize + 3) * ItemSize
        If DoTopAndBottom = False Then Height = (tlistsize + 1) * ItemSize

        ListSize = tlistsize
        ListSelect = tlistselect
        ListObj = tListobj
        MouseOver = True
        clickscroll = 0
        Highlight = tHighlight
        TopItem = tTop

        HeaderCenter = tHeaderCenter
        game = tgame

        If Len(tHeader) > 0 Then Header = tHeader
        ' The header is stored upper-cased, so any text passed in is always shown in capitals.
        Header = UCase(Header)

        ' With no explicit top row, the view is centred on the selection: ListSelect 12 and
        ' ListSize 10 give TopItem 12 - 5 = 7. Only the lower bound is enforced here; the upper
        ' bound is left to Refresh, Click and MouseMove.
        If tTop = 0 Then
            TopItem = (ListSelect - Int(ListSize / 2))

            If TopItem < 0 Then TopItem = 0
        End If

        ' systemfont and DoTopAndBottom together choose the fonts and the vertical and left text
        ' offsets used for every row.
        If systemfont = False Then
            If DoTopAndBottom = False Then
                OwnFont = game.VicFont2
                ownfont2 = game.VicFont2
                ItemFontOffset = 1
            Else
                OwnFont = game.VicFont3
                ownfont2 = game.VicFont3
                ItemFontOffset = 1
                LeftTextOffset = 2
            End If


        Else
            If DoTopAndBottom = False Then
                OwnFont = game.VicFont3
                ownfont2 = game.VicFont3
                ItemFontOffset = 1
            Else
                OwnFont = game.VicFont3
                ownfont2 = game.VicFont3
                ItemFontOffset = 0
                LeftTextOffset = 2
            End If


        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the whole image in layers: background, body block, one pass over the rows
    ''' (highlight, header and arrows, item text), then scrollbar track and thumb, then the border.
    ''' </summary>
    Public Overrides Function Paint() As Bitmap
        Dim cola As New Color
        Dim colb As New Color
        Dim colc As New Color
        Dim cold As New Color
        Dim cole As New Color

        Dim head_dim As New SizeF

        cola = Color.FromArgb(0, 255, 255, 255)
        colb = Color.FromArgb(0, 255, 255, 255)
        colc = Color.FromArgb(255, 255, 255, 255)
        cold = Color.FromArgb(255, 255, 255, 255)
        cole = Color.FromArgb(255, 255, 255, 255)


        Dim graphtemp As Graphics = Graphics.FromImage(OwnBitmap)
        ' When everything fits, scrolling is meaningless, so the view is pinned to the first item.
        If ListSize >= ListObj.ListCount Then TopItem = 0

        If IsNothing(backbitmap) Then
            graphtemp.Clear(Color.Transparent)
        Else

            graphtemp.CompositingMode = CompositingMode.SourceCopy
            DrawSimple(graphtemp, backbitmap, 0, 0)
            graphtemp.CompositingMode = CompositingMode.SourceOver
        End If

        ' With header and arrow rows, the body block covers only the item rows between them,
        ' leaving the first and last rows over the background.
        If DoTopAndBottom = True Then
            DrawBlock(graphtemp, 0, ItemSize, Width, Height - (ItemSize * 2), TGame.VicColor4.R, TGame.VicColor4.G, TGame.VicColor4.B, TGame.VicColor4.A)
        Else
            DrawBlock(graphtemp, 0, 0, Width, Height, TGame.VicColor4.R, TGame.VicColor4.G, TGame.VicColor4.B, TGame.VicColor4.A)
        End If

        ' The scrollbar column is 20 pixels wide and exists only when ListObj.ListCount is greater
        ' than ListSize; highlights, value columns and the border all narrow by this width.
        Dim scrollwidth As Integer = 20
        If ListSize >= ListObj.ListCount Then
            scrollwidth = 0
        End If

        ' With header and arrow rows, ofs extends the loop by two rows and top_offset maps row tj
        ' to item t - 1, so tj 1 shows TopItem. Without them, tj 0 shows TopItem directly.
        Dim ofs As Integer = 2
        Dim top_offset As Integer = 1
        If DoTopAndBottom = False Then
            ofs = 0
            top_offset = 0
        End If

        ' tj counts screen rows from 0 while t walks item indices; ItemSize * tj is the row's y
        ' position.
        Dim tj As Integer = -1

        For t = TopItem To TopItem + ListSize + ofs
            tj = tj + 1
            If tj = ListSize + 2 And DoTopAndBottom = True Then

            Else
                If (tj + 10) Mod 2 = 0 Then
                    ' The selected item gets a gradient bar from 64 alpha to full viccolor7,
                    ' ending before the scrollbar column; a negative ListSelect means nothing is
                    ' selected.
                    If ListSelect = t - top_offset And ListSelect > -1 Then
                        If Highlight = True Then
                            DrawBlockGradient2(graphtemp, 0, (ItemSize * tj), Width - scrollwidth, ItemSize, Color.FromArgb(64, game.viccolor7.R, game.viccolor7.G, game.viccolor7.B), game.viccolor7)
                        End If
                    End If
                Else
                    If ListSelect = t - top_offset And ListSelect > -1 Then
                        If Highlight = True Then
                            DrawBlockGradient2(graphtemp, 0, (ItemSize * tj), Width - scrollwidth, ItemSize, Color.FromArgb(64, game.viccolor7.R, game.viccolor7.G, game.viccolor7.B), game.viccolor7)
                        End If
                    End If
                End If
            End If
            If tj = 0 And DoTopAndBottom = True Then
                If Len(Header) > 0 Then
                    head_dim = graphtemp.MeasureString(Header, ownfont2)
                    If HeaderCenter = True Then
                        ' Centring subtracts half the measured text width from half the box: Width
                        ' 200 and a header 80 wide give x = 60.
                        DrawTextVic(graphtemp, Header, ownfont2, ((Width / 2) - (head_dim.Width / 2)), (ItemSize * tj) + ItemFontOffset - 1, game.VicColor1, game.VicColor1Shade)
                    Else
                        DrawTextVic(graphtemp, Header, ownfont2, LeftTextOffset, (ItemSize * tj) + ItemFontOffset - 1, game.VicColor1, game.VicColor1Shade)
                    End If
                End If
                ' The top-right glyph is an up arrow only when items are hidden above; otherwise
                ' the plain block image fills the slot. Both need a scrollbar to be present.
                If TopItem > 0 Then

                    If scrollwidth > 0 Then

                        DrawSimple(graphtemp, GetBitmap(game.LISTUP, 0), Width - 20, 3)
                    End If
                Else
                    If scrollwidth > 0 Then
                        DrawSimple(graphtemp, GetBitmap(game.LISTBLOCK, 0), Width - 20, 3)

                    End If
                End If

            Else
                If tj = ListSize + 2 And DoTopAndBottom = True Then
                    ' The down arrow appears only while items remain below the last visible row;
                    ' for example TopItem 30 with ListSize 10 and ListCount 40 shows the block
                    ' image instead.
                    If TopItem + ListSize >= ListObj.ListCount Then
                        If scrollwidth > 0 Then
                            DrawSimple(graphtemp, GetBitmap(game.LISTBLOCK, 0), Width - 20, (ItemSize * tj) + 3)
                        End If

                    Else

                        If scrollwidth > 0 Then

                            DrawSimple(graphtemp, GetBitmap(game.LISTDOWN, 0), Width - 20, (ItemSize * tj) + 3)
                        End If

                    End If
                Else
                    ' The item index is compared with ListObj.ListCount before any of the list
                    ' arrays are read for this row.
                    If t - top_offset <= ListObj.ListCount Then
                        If ShowPair = False Then

                            ' A negative ListColor selects the normal coloured text, with an
                            ' optional icon. Any other value draws the name in a fixed green.
                            If ListObj.ListColor(t - top_offset) < 0 Then
                                If IsNothing(ListObj.ListBmp(t - top_offset)) = False Then

                                    ' A non-negative ListR adds a tinted 24-pixel strip behind the
                                    ' icon, fading from half to a quarter of the item's RGB: ListR
                                    ' 200 gives 100 down to 50.
                                    If ListObj.ListR(t - top_offset) > -1 Then
                                        DrawBlockGradient2(graphtemp, 0, (ItemSize * tj), 24, ItemSize, Color.FromArgb(255, ListObj.ListR(t - top_offset) / 2, ListObj.ListG(t - top_offset) / 2, ListObj.ListB(t - top_offset) / 2), Color.FromArgb(255, ListObj.ListR(t - top_offset) / 4, ListObj.ListG(t - top_offset) / 4, ListObj.ListB(t - top_offset) / 4))
                                    End If

                                    ' At most a 32 by ItemSize slice of the icon is drawn; the
                                    ' name then starts 7 pixels past the icon's full width.
                                    DrawSimplePart2(graphtemp, ListObj.ListBmp(t - top_offset), New Rectangle(0, 0, 32, ItemSize), New Rectangle(LeftTextOffset, (ItemSize * tj) + 3, 32, ItemSize))
                                    DrawTextVic2(graphtemp, ListObj.ListName(t - top_offset), OwnFont, ((ListObj.ListBmp(t - top_offset).Width) + 7) + LeftTextOffset, (ItemSize * tj) + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                                Else
                                    DrawTextVic2(graphtemp, ListObj.ListName(t - top_offset), OwnFont, LeftTextOffset, (ItemSize * tj) + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                                End If
                            Else
                                DrawTextColoured(graphtemp, ListObj.ListName(t - top_offset), OwnFont, LeftTextOffset, (ItemSize * tj) + ItemFontOffset, Color.FromArgb(255, 0, 150, 0))
                            End If
                        Else


                            ' ShowPair rows get a divider line across their top. It stops at Width
                            ' - 21 when the scrollbar is present, so the scrollbar is not crossed.
                            If ListSize < ListObj.ListCount Then
                                drawLine(graphtemp, 0, (ItemSize * tj), Width - 21, (ItemSize * tj), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                            Else
                                drawLine(graphtemp, 0, (ItemSize * tj), Width - 1, (ItemSize * tj), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                            End If
                            DrawTextVic2(graphtemp, ListObj.ListName(t - top_offset), OwnFont, LeftTextOffset, (ItemSize * tj) + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                            ' The number of value columns follows which values are non-empty,
                            ' checked from the fourth value down. Four values split ValueWidth
                            ' into quarters, three into thirds and two into halves, each column
                            ' starting 3 pixels right of its line. With Width 200, scrollbar 20
                            ' and ValueWidth 50, quarter columns start near x 133, 145, 158 and
                            ' 170.
                            If ListObj.ListValue4(t - top_offset) <> "" Then
                                drawLine(graphtemp, Width - scrollwidth - (ValueWidth - 3), (ItemSize * tj), Width - scrollwidth - (ValueWidth - 3), (ItemSize * (tj + 1)), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                                drawLine(graphtemp, Width - scrollwidth - ((ValueWidth * 0.75) - 3), (ItemSize * tj), Width - scrollwidth - ((ValueWidth * 0.75) - 3), (ItemSize * (tj + 1)), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                                drawLine(graphtemp, Width - scrollwidth - ((ValueWidth * 0.5) - 3), (ItemSize * tj), Width - scrollwidth - ((ValueWidth * 0.5) - 3), (ItemSize * (tj + 1)), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                                drawLine(graphtemp, Width - scrollwidth - ((ValueWidth * 0.25) - 3), (ItemSize * tj), Width - scrollwidth - ((ValueWidth * 0.25) - 3), (ItemSize * (tj + 1)), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                                DrawTextVic2(graphtemp, ListObj.ListValue(t - top_offset), OwnFont, Width - scrollwidth - (ValueWidth - 3), (ItemSize * tj) + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                                DrawTextVic2(graphtemp, ListObj.ListValue2(t - top_offset), OwnFont, Width - scrollwidth - ((ValueWidth * 0.75) - 3), (ItemSize * tj) + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                                DrawTextVic2(graphtemp, ListObj.ListValue3(t - top_offset), OwnFont, Width - scrollwidth - ((ValueWidth * 0.5) - 3), (ItemSize * tj) + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                                DrawTextVic2(graphtemp, ListObj.ListValue4(t - top_offset), OwnFont, Width - scrollwidth - ((ValueWidth * 0.25) - 3), (ItemSize * tj) + ItemFontOffset, game.VicColor2, game.VicColor2Shade)

                            ElseIf ListObj.ListValue3(t - top_offset) <> "" Then

                                DrawTextVic2(graphtemp, ListObj.ListValue(t - top_offset), OwnFont, Width - scrollwidth - (ValueWidth - 3), (ItemSize * tj) + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                                DrawTextVic2(graphtemp, ListObj.ListValue2(t - top_offset), OwnFont, Width - scrollwidth - ((ValueWidth * 0.66) - 3), (ItemSize * tj) + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                                DrawTextVic2(graphtemp, ListObj.ListValue3(t - top_offset), OwnFont, Width - scrollwidth - ((ValueWidth * 0.33) - 3), (ItemSize * tj) + ItemFontOffset, game.VicColor2, game.VicColor2Shade)


                            ElseIf ListObj.ListValue2(t - top_offset) <> "" Then
                                drawLine(graphtemp, Width - scrollwidth - (ValueWidth - 3), (ItemSize * tj), Width - scrollwidth - (ValueWidth - 3), (ItemSize * (tj + 1)), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)

                                drawLine(graphtemp, Width - scrollwidth - ((ValueWidth / 2) - 3), (ItemSize * tj), Width - scrollwidth - ((ValueWidth / 2) - 3), (ItemSize * (tj + 1)), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                                DrawTextVic2(graphtemp, ListObj.ListValue(t - top_offset), OwnFont, Width - scrollwidth - (ValueWidth - 3), (ItemSize * tj) + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                                DrawTextVic2(graphtemp, ListObj.ListValue2(t - top_offset), OwnFont, Width - scrollwidth - ((ValueWidth / 2) - 3), (ItemSize * tj) + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                            Else

                                drawLine(graphtemp, Width - scrollwidth - (ValueWidth - 3), (ItemSize * tj), Width - scrollwidth - (ValueWidth - 3), (ItemSize * (tj + 1)), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
                                DrawTextVic2(graphtemp, ListObj.ListValue(t - top_offset), OwnFont, Width - scrollwidth - (ValueWidth - 3), (ItemSize * tj) + ItemFontOffset, game.VicColor2, game.VicColor2Shade)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' The track spans the item rows, (ListSize + 1) * ItemSize. Thumb length is the visible
        ' fraction of the list, capped at the full track, and thumb position is TopItem /
        ' ListCount of the track. Example: ListSize 10, ListCount 40, TopItem 20 gives track 176,
        ' thumb 44 long at 88, or 104 after the header row offset.
        Dim scrollheight As Integer = ((ListSize + 1) * ItemSize)
        Dim scrollsize As Single
        ' An empty list gets a full-length thumb at the top instead of dividing by zero.
        If ListObj.ListCount > 0 Then
            scrollsize = ListSize / ListObj.ListCount
        Else
            scrollsize = 1
        End If
        If scrollsize > 1 Then scrollsize = 1

        Dim ybarsize As Integer = Int(scrollheight * scrollsize)
        If ListObj.ListCount > 0 Then
            scrollsize = TopItem / ListObj.ListCount
        Else
            scrollsize = 0
        End If

        If scrollsize > 1 Then
            scrollsize = 1
        End If

        Dim ybarpos As Integer = Int(scrollheight * scrollsize)
        If DoTopAndBottom = True Then
            ybarpos = ybarpos + (ItemSize)
        End If

        If scrollheight < 5 Then scrollheight = 5
        ' Trims the thumb so it never runs past the track's bottom edge, scrollheight + ItemSize.
        If ybarpos + ybarsize > scrollheight + ItemSize Then
            ybarsize = (scrollheight + ItemSize) - ybarpos
        End If


        Dim ybarx As Integer = 0
        Dim ybarw As Integer = 0
        Dim ybary As Integer = 0
        Dim ybarh As Integer = 0

        ' The track and thumb are built from three pieces of their source images: rows 2 to 8
        ' stretched to the needed height, plus two-pixel top and bottom caps. The image keeps
        ' crisp ends at any length.
        If ListSize < ListObj.ListCount Then

            ybarx = Width - 19
            ybary = ybarpos + 3
            ybarw = (ItemSize)
            ybarh = ybarsize - 2
            If DoTopAndBottom = False Then
                ' Without header rows the track fills the full height, less 2 pixels at each end
                ' for the caps.
                DrawSimplePart2(graphtemp, GetBitmap(TGame.LISTBACK, 0), New Rectangle(0, 2, 20, 6), New Rectangle(ybarx, 2, 20, Height - 4))

                DrawSimplePart2(graphtemp, GetBitmap(TGame.LISTBACK, 0), New Rectangle(0, 0, 20, 2), New Rectangle(ybarx, 0, 20, 2))
                DrawSimplePart2(graphtemp, GetBitmap(TGame.LISTBACK, 0), New Rectangle(0, 8, 20, 2), New Rectangle(ybarx, Height - 2, 20, 2))
            Else

                ' With header rows the track runs between the arrow rows, starting 18 pixels down,
                ' just under the up-arrow row.
                DrawSimplePart2(graphtemp, GetBitmap(TGame.LISTBACK, 0), New Rectangle(0, 2, 20, 6), New Rectangle(ybarx, (18), 20, Height - (18 * 2)))

                DrawSimplePart2(graphtemp, GetBitmap(TGame.LISTBACK, 0), New Rectangle(0, 0, 20, 2), New Rectangle(ybarx, (ItemSize), 20, 2))
                DrawSimplePart2(graphtemp, GetBitmap(TGame.LISTBACK, 0), New Rectangle(0, 8, 20, 2), New Rectangle(ybarx, Height - 18, 20, 2))
            End If

            ' The thumb is drawn one pixel inside the track, its middle first and then the caps
            ' just above and below it.
            DrawSimplePart2(graphtemp, GetBitmap(TGame.LISTBLOCK, 0), New Rectangle(0, 2, 20, 6), New Rectangle(ybarx + 1, ybary, ybarw, ybarh - 2))

            DrawSimplePart2(graphtemp, GetBitmap(TGame.LISTBLOCK, 0), New Rectangle(0, 0, 20, 2), New Rectangle(ybarx + 1, ybary - 2, ybarw, 2))

            DrawSimplePart2(graphtemp, GetBitmap(TGame.LISTBLOCK, 0), New Rectangle(0, 8, 20, 2), New Rectangle(ybarx + 1, ybary + ybarh - 2, ybarw, 2))
        End If

        ' The border frames only the item area, excluding the scrollbar column when there is one,
        ' so its right edge sits at Width - 21.
        If DoTopAndBottom = True Then
            If ListSize < ListObj.ListCount Then
                DrawRectangle(graphtemp, 0, ItemSize, Width - 21, Height - (ItemSize * 2), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
            Else
                DrawRectangle(graphtemp, 0, ItemSize, Width - 1, Height - (ItemSize * 2), TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
            End If
        Else
            If ListSize < ListObj.ListCount Then
                DrawRectangle(graphtemp, 0, 0, Width - 21, Height - 1, TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
            Else
                DrawRectangle(graphtemp, 0, 0, Width - 1, Height - 1, TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
            End If
        End If
        If IsNothing(graphtemp) = False Then
            graphtemp.Dispose()
            graphtemp = Nothing
        End If

        Return OwnBitmap
    End Function

    ''' <summary>
    ''' Maps the selected row back to its ListData value; -1 means no selection or an index beyond
    ''' ListCount.
    ''' </summary>
    Public Overrides Function GetSelect() As Integer
        If ListSelect < 0 Then Return -1
        If ListSelect > ListObj.ListCount Then Return -1
        Return ListObj.ListData(ListSelect)
    End Function

    ''' <summary>
    ''' Converts the pixel y to a row with Int(y / ItemSize). The row is then handled as an item row
    ''' (select, or jump when the scrollbar column is hit), the top arrow row or the bottom arrow
    ''' row. Only an item selection returns ListData; every scroll path returns -1.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim realy As Integer
        realy = y
        y = Int(y / ItemSize)
        ' Scroller is set on every click, so HandleMouseUp reports the following release.
        Scroller = True
        Dim add As Integer = 0
        Dim scrollsize As Single
        Dim ybary As Integer
        Dim newy As Integer

        ' add and ofs bound the item rows: rows 1..ListSize + 1 with header rows, rows 0..ListSize
        ' without them.
        Dim ofs As Integer = 2
        Dim top_offset As Integer = 1
        If DoTopAndBottom = False Then
            ofs = 1
            add = -1
            top_offset = 0
        End If

        Dim scrollheight As Integer
        Dim scrollwidth As Integer = 20
        If ListSize >= ListObj.ListCount Then
            scrollwidth = 0
        End If

        If y > add And y < ListSize + ofs Then
            If x <= Width - scrollwidth Then
                ' Row to item index: with header rows, TopItem 5 and a click at y 40 (row 2)
                ' select item 5 + 2 - 1 = 6.
                y = y - top_offset
                y = y + TopItem
                clickscroll = 0
                If y > ListObj.ListCount Then Return -1
                ListSelect = y
                Return ListObj.ListData(ListSelect)
            Else
                ' A click in the scrollbar column jumps the view so the clicked point of the track
                ' sits roughly in the middle of the visible rows, and starts a drag. Example: y
                ' 104, ListSize 10, ListCount 40 gives (104 - 16) / 176 = 0.5, then 20 - 5 = 15.
                clickscroll = 1
                scrollheight = ((ListSize + 1) * ItemSize)
                If DoTopAndBottom = True Then
                    ybary = realy - ItemSize
                Else
                    ybary = realy
                End If
                ' Clamping to 1 keeps a click on the track's top edge from producing a negative
                ' fraction.
                If ybary < 1 Then ybary = 1
                scrollsize = ybary / scrollheight
                newy = CInt(scrollsize * ListObj.ListCount)
                newy = newy - (ListSize / 2)
                If 0 > newy Then newy = 0
                TopItem = newy
                ' The upper clamp keeps the last page full: ListCount 40 with ListSize 10 caps
                ' TopItem at 30.
                If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
                If TopItem < 0 Then TopItem = 0
                Return -1
            End If


        End If
        ' The header row acts as the up arrow and steps the view back one item, stopping at 0.
        If y = 0 And DoTopAndBottom = True Then
            TopItem = TopItem - 1
            clickscroll = 0
            If TopItem < 0 Then TopItem = 0
            Return -1
        End If
        ' The last row acts as the down arrow and steps the view forward one item, clamped to
        ' ListCount - ListSize.
        If y = ListSize + 2 And DoTopAndBottom = True Then
            TopItem = TopItem + 1
            clickscroll = 0
            If TopItem > ListObj.ListCount - ListSize Then
                TopItem = ListObj.ListCount - ListSize
            End If

            If TopItem < 0 Then TopItem = 0
            Return -1
        End If
        Return -1
    End Function


    ''' <summary>
    ''' Returns 1 when a scrollbar drag or a click is pending, clearing both flags so a second
    ''' release returns -1.
    ''' </summary>
    Public Overrides Function HandleMouseUp(ByVal x As Integer, ByVal y As Integer) As Integer
        If clickscroll = 1 Or Scroller = True Then
            clickscroll = 0
            Scroller = False
            Return 1
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Continues a drag started by Click using the same mapping from track position to TopItem.
    ''' Only the vertical band of the item rows is checked, not x. A True result means TopItem may
    ''' have moved and the part needs repainting.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim realy As Integer
        realy = y
        y = Int(y / ItemSize)
        Dim add As Integer = 0

        Dim scrollsize As Single
        Dim ybary As Integer
        Dim newy As Integer

        Dim ofs As Integer = 2
        Dim top_offset As Integer = 1
        If DoTopAndBottom = False Then
            ofs = 1
            add = -1
            top_offset = 0
        End If
        Dim scrollheight As Integer
        Dim scrollwidth As Integer = 20
        If ListSize >= ListObj.ListCount Then
            scrollwidth = 0
        End If

        ' Movement outside the item-row band, or with no drag active, leaves the view unchanged
        ' and returns False.
        If y > add And y < ListSize + ofs And clickscroll = 1 Then

            scrollheight = ((ListSize + 1) * ItemSize)
            If DoTopAndBottom = True Then
                ybary = realy - ItemSize
            Else
                ybary = realy
            End If
            If ybary < 1 Then ybary = 1
            scrollsize = ybary / scrollheight
            newy = CInt(scrollsize * ListObj.ListCount)
            ' Subtracting half of ListSize centres the pointed-at item, as in Click; the clamps
            ' below then bound TopItem to 0..ListCount - ListSize.
            newy = newy - (ListSize / 2)
            If 0 > newy Then newy = 0
            TopItem = newy
            If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
            If TopItem < 0 Then TopItem = 0

            Return True
        End If
        Return False
    End Function


End Class
