''' <summary>
''' Scrollable list of a ListClass: ListSize + 1 item rows of ItemSize pixels, with a header (and
''' up arrow) row above and a down-arrow row below when tdotopandbottom is set. A 20-pixel scroll
''' strip appears when the items do not all fit. A click on an item selects it and returns its
''' ListData; clicks on arrows and strip scroll and return -1.
''' </summary>
Public Class ListSubPartClass
    Inherits SubPartClass
    ''' <summary>The item in the first visible row.</summary>
    Public TopItem As Integer
    Protected ListObj As ListClass
    Protected OwnFont As Font
    Protected game As GameClass
    Protected TextColor As Color
    Dim ListSize As Integer
    Dim ListSelect As Integer
    Dim ItemSize As Integer
    Dim ValueWidth As Integer
    Dim Header As String
    Dim HeaderCenter As Boolean
    Dim Highlight As Boolean
    Dim ShowPair As Boolean
    Dim DoTopAndBottom As Boolean
    Dim Bradatro As Boolean

    ''' <summary>
    ''' tShowPair shows the ListValue columns in the tValueWidth pixels at the right. tBradatro
    ''' draws in the Bradatro colours; tfont and titemsize replace the default font and row height.
    ''' </summary>
    Public Sub New(ByVal tListobj As ListClass, ByVal tlistsize As Integer, ByVal twidth As Integer, ByVal tlistselect As Integer, ByVal tgame As GameClass, Optional ByVal systemfont As Boolean = False, Optional ByVal tHeader As String = "", Optional ByVal tHeaderCenter As Boolean = True, Optional ByVal tHighlight As Boolean = True, Optional ByVal tTop As Integer = 0, Optional ByVal tShowPair As Boolean = False, Optional ByVal tValueWidth As Integer = 50, Optional ByVal tdotopandbottom As Boolean = True, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tBradatro As Boolean = False, Optional ByVal tfont As Font = Nothing, Optional ByVal titemsize As Integer = 16)
        MyBase.New(twidth, (tlistsize + If(tdotopandbottom, 3, 1)) * titemsize)
        ListObj = tListobj
        ListSize = tlistsize
        ListSelect = tlistselect
        game = tgame
        Header = UCase(tHeader)
        HeaderCenter = tHeaderCenter
        Highlight = tHighlight
        ShowPair = tShowPair
        ValueWidth = tValueWidth
        DoTopAndBottom = tdotopandbottom
        Bradatro = tBradatro
        ItemSize = titemsize
        OwnFont = tfont
        If IsNothing(OwnFont) Then OwnFont = If(systemfont, game.VicFont3, game.VicFont2)
        TextColor = If(Bradatro, Color.White, game.VicColor2)
        MouseOver = True
        SaveBack(tbackbitmap, bbx, bby)
        ' Without a given top item the selection is centred.
        TopItem = tTop
        If tTop = 0 Then TopItem = ListSelect - ListSize \ 2
        ClampTop()
    End Sub

    Sub ClampTop()
        If TopItem > ListObj.ListCount - ListSize Then TopItem = ListObj.ListCount - ListSize
        If TopItem < 0 Then TopItem = 0
    End Sub

    Public Overrides Sub Refresh(ByVal tListObj As ListClass, ByVal tlistselect As Integer, Optional ByVal theader As String = "")
        ListObj = tListObj
        ListSelect = tlistselect
        If Len(theader) > 0 Then Header = theader
        ClampTop()
    End Sub

    Public Overrides Function GetSelect() As Integer
        If ListSelect < 0 Or ListSelect > ListObj.ListCount Then Return -1
        Return ListObj.ListData(ListSelect)
    End Function

    Public Overrides Sub ShiftUp()
        TopItem = TopItem - 1
        ClampTop()
    End Sub

    Public Overrides Sub ShiftDown()
        TopItem = TopItem + 1
        ClampTop()
    End Sub

    Function TopY() As Integer
        Return If(DoTopAndBottom, ItemSize, 0)
    End Function

    Function ScrollWidth() As Integer
        Return If(ListObj.ListCount > ListSize, 20, 0)
    End Function

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim rowsh As Integer = (ListSize + 1) * ItemSize
        If y < TopY() Then
            ShiftUp()
            Return -1
        End If
        If y >= TopY() + rowsh Then
            ShiftDown()
            Return -1
        End If
        If ScrollWidth() > 0 And x > OwnBitmap.Width - 20 Then
            ' The strip maps to the whole list; the page is centred on the point clicked.
            TopItem = CInt((y - TopY()) / rowsh * ListObj.ListCount) - ListSize \ 2
            ClampTop()
            Return -1
        End If
        Dim n As Integer = TopItem + (y - TopY()) \ ItemSize
        If n > ListObj.ListCount Then Return -1
        ListSelect = n
        Return ListObj.ListData(n)
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim w As Integer = OwnBitmap.Width
        Dim rowsh As Integer = (ListSize + 1) * ItemSize
        Dim sw As Integer = ScrollWidth()
        ClampTop()
        RestoreBack(g)
        DrawBlock(g, 0, TopY(), w, rowsh, game.VicColor4.R, game.VicColor4.G, game.VicColor4.B, game.VicColor4.A)
        If DoTopAndBottom And Header <> "" Then
            Dim hs As SizeF = g.MeasureString(Header, OwnFont)
            DrawTextColouredBradatro(g, Header, OwnFont, If(HeaderCenter, CInt((w - hs.Width) / 2), 4), CInt((ItemSize - hs.Height) / 2), TextColor, False)
        End If
        For i As Integer = 0 To ListSize
            Dim n As Integer = TopItem + i
            If n > ListObj.ListCount Then Exit For
            Dim y As Integer = TopY() + i * ItemSize
            If n = ListSelect And Highlight Then
                If Bradatro Then
                    DrawBlockGradient2(g, 0, y, w - sw, ItemSize, game.BradatroCol1, game.BradatroCol2)
                Else
                    DrawBlockGradient2(g, 0, y, w - sw, ItemSize, Color.FromArgb(64, game.viccolor7.R, game.viccolor7.G, game.viccolor7.B), game.viccolor7)
                End If
            End If
            DrawItem(g, n, y, w - sw)
        Next
        DrawRectangle(g, 0, TopY(), w - sw - 1, rowsh - 1, game.VicColor3.R, game.VicColor3.G, game.VicColor3.B, game.VicColor3.A, 1)
        If sw > 0 Then
            DrawSimplePart2(g, BitmapStore.GetBitmap(game.LISTBACK), New Rectangle(0, 2, 20, 6), New Rectangle(w - 20, TopY(), 20, rowsh))
            DrawSimple(g, BitmapStore.GetBitmap(game.LISTBLOCK), w - 20, TopY() + CInt((rowsh - 10) * TopItem / Math.Max(1, ListObj.ListCount - ListSize)))
            If DoTopAndBottom Then
                DrawSimple(g, BitmapStore.GetBitmap(game.LISTUP), w - 20, 3)
                DrawSimple(g, BitmapStore.GetBitmap(game.LISTDOWN), w - 20, TopY() + rowsh + 3)
            End If
        End If
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>
    ''' One row: the icon scaled to the row height, the name (green when ListColor is set) and, with
    ''' ShowPair, the non-empty values spread over the ValueWidth pixels at the right.
    ''' </summary>
    Protected Overridable Sub DrawItem(ByVal g As Graphics, ByVal n As Integer, ByVal y As Integer, ByVal w As Integer)
        Dim x As Integer = 4
        Dim ty As Integer = y + CInt((ItemSize - g.MeasureString("A", OwnFont).Height) / 2)
        Dim bmp As Bitmap = ListObj.ListBmp(n)
        If Not IsNothing(bmp) Then
            Dim iw As Integer = CInt(bmp.Width * (ItemSize - 2) / bmp.Height)
            DrawSimplePart2(g, bmp, New Rectangle(0, 0, bmp.Width, bmp.Height), New Rectangle(x, y + 1, iw, ItemSize - 2))
            x = x + iw + 4
        End If
        Dim col As Color = TextColor
        If ListObj.ListColor(n) > -1 Then col = Color.FromArgb(255, 0, 150, 0)
        DrawTextColouredBradatro(g, ListObj.ListName(n), OwnFont, x, ty, col, False)
        If ShowPair Then
            Dim vals() As String = {ListObj.ListValue(n), ListObj.ListValue2(n), ListObj.ListValue3(n), ListObj.ListValue4(n)}
            Dim k As Integer = 4
            Do While k > 1 AndAlso vals(k - 1) = ""
                k = k - 1
            Loop
            For j As Integer = 0 To k - 1
                DrawTextColouredBradatro(g, vals(j), OwnFont, w - ValueWidth + CInt(j * ValueWidth / k), ty, TextColor, False)
            Next
        End If
    End Sub
End Class
