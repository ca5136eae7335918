''' <summary>
''' Grid view of a StringListClass: a header row of column names over trows + 1 data rows of
''' trowheight pixels, scrolled so the selected cell stays visible. A click on a cell selects it
''' and returns its row (GetSelect then gives its column); a click on the strip at the right pages
''' up (upper half) or down (lower half).
''' </summary>
Public Class MatrixSubPartClass
    Inherits SubPartClass
    Dim SelRow As Integer
    Dim SelCol As Integer
    Dim ListObj As StringListClass
    Dim game As GameClass
    Dim OwnFont As Font
    Dim Rows As Integer
    Dim RowHeight As Integer
    Dim Pad As Integer
    Dim FirstColWidth As Integer
    Dim TopRow As Integer
    Dim LeftCol As Integer
    Dim Highlight As Boolean

    ''' <summary>
    ''' tFontSize sizes the cell font and tPad insets the cell text; tFirstColWidth above 0 fixes
    ''' the first column's width. b7, b8, b16, i18 and tLibSlot are taken as the table editor
    ''' passes them and change nothing in the drawing.
    ''' </summary>
    Public Sub New(ByVal tListObj As StringListClass, ByVal trows As Integer, ByVal twidth As Integer, ByVal tSelRow As Integer, ByVal tSelCol As Integer, ByVal tgame As GameClass, ByVal b7 As Boolean, ByVal b8 As Boolean, ByVal tTopRow As Integer, ByRef tbackbitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer, ByVal trowheight As Integer, ByVal tFontSize As Integer, ByVal tPad As Integer, ByVal b16 As Boolean, ByVal tHighlight As Boolean, ByVal i18 As Integer, ByVal tFirstColWidth As Integer, ByVal tLibSlot As Integer)
        ' The height makes room for a header row plus trows + 1 data rows: trows 10 and trowheight
        ' 20 give 12 rows, which is 240 pixels.
        MyBase.New(twidth, (trows + 2) * trowheight)
        game = tgame
        Rows = trows
        RowHeight = trowheight
        Pad = tPad
        FirstColWidth = tFirstColWidth
        TopRow = tTopRow
        Highlight = tHighlight
        ' The size is in pixels, so tFontSize sets the text height directly, whatever the display
        ' DPI.
        OwnFont = New Font(game.BradatroFont4.FontFamily, tFontSize, FontStyle.Regular, GraphicsUnit.Pixel)
        ' The background under the part is kept so that Paint can restore it with RestoreBack
        ' before drawing the grid.
        SaveBack(tbackbitmap, bbx, bby)
        Refresh(tListObj, tSelRow, tSelCol)
    End Sub

    Function ColWidth(ByVal col As Integer) As Integer
        ' The rightmost 20 pixels are the paging strip. ListObj.Width is the last column index, so
        ' the list has Width + 1 columns. With no fixed first column, width 520 leaves 500 for 4
        ' columns (Width 3), which gives 125 each; 100 is the floor.
        Dim avail As Integer = OwnBitmap.Width - 20
        If FirstColWidth > 0 Then
            If col = 0 Then Return FirstColWidth
            ' The divisor here is Width, the number of columns after the first: with 500
            ' available, a fixed 200 and Width 3, each other column gets 100.
            Return Math.Max(100, CInt((avail - FirstColWidth) / Math.Max(1, ListObj.Width)))
        End If
        Return Math.Max(100, CInt(avail / (ListObj.Width + 1)))
    End Function

    ''' <summary>Shows list with the given cell selected, scrolling it into view.</summary>
    Public Overrides Sub Refresh(ByVal tListObj As StringListClass, ByVal tSelRow As Integer, ByVal tSelCol As Integer)
        ListObj = tListObj
        SelRow = tSelRow
        SelCol = tSelCol
        If SelRow > -1 Then
            ' This keeps SelRow within the Rows + 1 visible data rows from TopRow to TopRow +
            ' Rows: with Rows 10, TopRow 0 and SelRow 15, TopRow becomes 5.
            If SelRow < TopRow Then TopRow = SelRow
            If SelRow > TopRow + Rows Then TopRow = SelRow - Rows
        End If
        If SelCol > -1 Then
            If SelCol < LeftCol Then LeftCol = SelCol
            ' LeftCol moves right one column at a time until the selected column's right edge
            ' clears the strip, but it stops at SelCol, so a column wider than the view ends up as
            ' the leftmost one.
            Do While LeftCol < SelCol AndAlso ColX(SelCol) + ColWidth(SelCol) > OwnBitmap.Width - 20
                LeftCol = LeftCol + 1
            Loop
        End If
    End Sub

    Public Overrides Function GetSelect() As Integer
        Return SelCol
    End Function

    Function ColX(ByVal col As Integer) As Integer
        Dim x As Integer = 0
        ' The offset is counted from LeftCol, so any col at or left of LeftCol gives 0 because the
        ' loop does not run.
        For j As Integer = LeftCol To col - 1
            x = x + ColWidth(j)
        Next
        Return x
    End Function

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        If x > OwnBitmap.Width - 20 Then
            ' The strip pages by Rows: with Length 30, Rows 10 and TopRow 15, paging down gives
            ' min(20, 25), that is 20. The outer Max keeps TopRow at 0 when the list is shorter
            ' than a page.
            If y < OwnBitmap.Height / 2 Then TopRow = Math.Max(0, TopRow - Rows) Else TopRow = Math.Max(0, Math.Min(ListObj.Length - Rows, TopRow + Rows))
            Return -1
        End If
        ' The header takes the first RowHeight pixels, hence the -1: with y 45, RowHeight 20 and
        ' TopRow 3, the row is 3 + 2 - 1 = 4.
        Dim row As Integer = TopRow + y \ RowHeight - 1
        ' The header row and any row past ListObj.Length, the last row index, select nothing.
        If y < RowHeight Or row > ListObj.Length Then Return -1
        For j As Integer = LeftCol To ListObj.Width
            If x >= ColX(j) And x < ColX(j) + ColWidth(j) Then
                SelRow = row
                SelCol = j
                ' Only the row is returned; the caller reads the column through GetSelect. The new
                ' selection is shown on the next Paint.
                Return row
            End If
        Next
        Return -1
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim w As Integer = OwnBitmap.Width - 20
        Dim h As Integer = OwnBitmap.Height
        Dim line As Color = game.VicColor3
        RestoreBack(g)
        DrawBlock(g, 0, 0, w, h, game.VicColor4.R, game.VicColor4.G, game.VicColor4.B, game.VicColor4.A)
        DrawBlockGradient2(g, 0, 0, w, RowHeight, game.BradatroCol1, game.BradatroCol2)
        ' i -1 is the header row and 0 to Rows are the data rows, matching the Rows + 2 rows of
        ' the part's height.
        For i As Integer = -1 To Rows
            Dim r As Integer = TopRow + i
            Dim y As Integer = (i + 1) * RowHeight
            If r > ListObj.Length Then Exit For
            If i > -1 And r = SelRow And Highlight Then DrawBlock(g, 0, y, w, RowHeight, game.viccolor7.R, game.viccolor7.G, game.viccolor7.B, 90)
            For j As Integer = LeftCol To ListObj.Width
                Dim x As Integer = ColX(j)
                ' Columns that start at or beyond the strip are skipped, and the last visible
                ' column is narrowed to w - x.
                If x >= w Then Exit For
                Dim cw As Integer = Math.Min(ColWidth(j), w - x)
                Dim s As String = If(i = -1, "" & ListObj.ColumnName(j), "" & ListObj.Data(r, j))
                ' The clip keeps long text inside its cell, so it cannot overlap the next column.
                g.SetClip(New Rectangle(x, y, cw, RowHeight))
                ' The text is centred vertically using the measured height of "A" in the cell
                ' font.
                DrawTextColouredBradatro(g, s, OwnFont, x + Pad, y + CInt((RowHeight - g.MeasureString("A", OwnFont).Height) / 2), Color.White, False)
                g.ResetClip()
                If i > -1 And r = SelRow And j = SelCol Then DrawRectangle(g, x, y, cw - 1, RowHeight - 1, 255, 255, 255, 255, 2)
                drawLine(g, x, y, x, y + RowHeight, line.R, line.G, line.B, line.A, 1)
            Next
            drawLine(g, 0, y + RowHeight, w, y + RowHeight, line.R, line.G, line.B, line.A, 1)
        Next
        DrawRectangle(g, 0, 0, w - 1, h - 1, line.R, line.G, line.B, line.A, 1)
        ' The 20-pixel strip right of the grid is stretched from a slice of the list background,
        ' with the up and down arrows at its two ends.
        DrawSimplePart2(g, BitmapStore.GetBitmap(game.LISTBACK), New Rectangle(0, 2, 20, 6), New Rectangle(w, 0, 20, h))
        DrawSimple(g, BitmapStore.GetBitmap(game.LISTUP), w, 0)
        DrawSimple(g, BitmapStore.GetBitmap(game.LISTDOWN), w, h - 8)
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
