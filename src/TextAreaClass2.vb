''' <summary>
''' A block of text, tlines + 1 lines of tlineheight pixels, that scrolls line by line. The text is
''' split at line breaks and, with tWrap, wrapped at the width. With tTags "[tab]Title,text[/tab]"
''' shows Title as an underlined heading above text. ListObj(0) holds the lines as laid out
''' (ListName the line, ListData 1 for a heading), so callers can also print them elsewhere.
''' </summary>
Public Class TextAreaClass2
    Inherits SubPartClass
    Public ListObj() As ATListClass
    Dim OwnFont As Font
    Dim LineHeight As Integer
    Dim Lines As Integer
    Dim TopLine As Integer
    Dim NoBack As Boolean
    Dim NoScroll As Boolean
    Dim Center As Boolean
    Dim Shade As Boolean
    Dim Wrap As Boolean
    Dim OwnColor As Color

    ''' <summary>
    ''' tNoBack leaves out the dark backing, tNoScroll the scroll bar; tTopLine is the first line
    ''' shown; tr, tg, tb, ta the text colour (all 0 gives white). b20 and b22 are passed False by
    ''' every caller.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass, ByVal twidth As Integer, ByVal tlines As Integer, ByVal tfont As Font, ByVal ttext As String, ByVal tlineheight As Integer, Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tNoBack As Boolean = False, Optional ByVal tNoScroll As Boolean = False, Optional ByVal tTopLine As Integer = 0, Optional ByVal tCenter As Boolean = False, Optional ByVal tr As Integer = 0, Optional ByVal tg As Integer = 0, Optional ByVal tb As Integer = 0, Optional ByVal ta As Integer = 0, Optional ByVal tShade As Boolean = False, Optional ByVal tTags As Boolean = False, Optional ByVal b20 As Boolean = False, Optional ByVal tWrap As Boolean = True, Optional ByVal b22 As Boolean = False)
        MyBase.New(Math.Max(1, twidth), Math.Max(1, (tlines + 1) * tlineheight))
        OwnFont = tfont
        LineHeight = Math.Max(1, tlineheight)
        Lines = tlines
        TopLine = tTopLine
        NoBack = tNoBack
        NoScroll = tNoScroll
        Center = tCenter
        Shade = tShade
        Wrap = tWrap
        OwnColor = Color.FromArgb(ta, tr, tg, tb)
        If ta = 0 And tr = 0 And tg = 0 And tb = 0 Then OwnColor = Color.White
        SaveBack(tbackbitmap, bbx, bby)
        MouseOver = True

        ReDim ListObj(0)
        ListObj(0) = New ATListClass
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim s As String = ttext
        If IsNothing(s) Then s = ""
        Do While tTags And InStr(s, "[tab]") > 0
            Dim i As Integer = InStr(s, "[tab]")
            AddText(g, Left(s, i - 1), 0)
            s = Mid(s, i + 5)
            Dim e As Integer = InStr(s, "[/tab]")
            If e = 0 Then e = Len(s) + 1
            Dim part As String = Left(s, e - 1)
            Dim c As Integer = InStr(part, ",")
            If c > 0 Then
                AddText(g, Left(part, c - 1), 1)
                part = Mid(part, c + 1)
            End If
            AddText(g, part, 0)
            s = Mid(s, e + 6)
        Loop
        AddText(g, s, 0)
        g.Dispose()
    End Sub

    ''' <summary>Adds text as lines of the given kind, wrapped at the text width.</summary>
    Sub AddText(ByVal g As Graphics, ByVal text As String, ByVal kind As Integer)
        If text = "" Then Exit Sub
        Dim maxw As Integer = TextWidth() - 8
        For Each para As String In Split(Replace(text, vbCr, ""), vbLf)
            Dim line As String = ""
            For Each word As String In Split(para, " ")
                If Wrap And line <> "" AndAlso g.MeasureString(line & " " & word, OwnFont).Width > maxw Then
                    ListObj(0).add(line, kind)
                    line = word
                ElseIf line = "" Then
                    line = word
                Else
                    line = line & " " & word
                End If
            Next
            ListObj(0).add(line, kind)
        Next
    End Sub

    Function TextWidth() As Integer
        If NoScroll Then Return OwnBitmap.Width
        Return OwnBitmap.Width - 20
    End Function

    Public Overrides Function HeightUsed() As Integer
        Return (ListObj(0).ListCount + 1) * LineHeight
    End Function

    Function MaxTop() As Integer
        Return Math.Max(0, ListObj(0).ListCount - Lines)
    End Function

    Public Overrides Sub ShiftUp()
        TopLine = Math.Max(0, TopLine - 1)
    End Sub

    Public Overrides Sub ShiftDown()
        TopLine = Math.Min(MaxTop(), TopLine + 1)
    End Sub

    ''' <summary>A page up.</summary>
    Public Overrides Sub ShiftLeft()
        TopLine = Math.Max(0, TopLine - Lines)
    End Sub

    ''' <summary>A page down.</summary>
    Public Overrides Sub ShiftRight()
        TopLine = Math.Min(MaxTop(), TopLine + Lines)
    End Sub

    Function HasScrollbar() As Boolean
        Return Not NoScroll And ListObj(0).ListCount > Lines
    End Function

    ''' <summary>
    ''' On the scroll bar the top 8 pixels scroll up, the bottom 8 down, and the track between
    ''' jumps there. Returns -1: nothing is selected.
    ''' </summary>
    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        Dim h As Integer = OwnBitmap.Height
        If HasScrollbar() And x > OwnBitmap.Width - 20 Then
            If y <= 8 Then
                ShiftUp()
            ElseIf y > h - 8 Then
                ShiftDown()
            Else
                TopLine = Math.Max(0, Math.Min(MaxTop(), CInt(MaxTop() * (y - 8) / Math.Max(1, h - 16))))
            End If
        End If
        Return -1
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim w As Integer = OwnBitmap.Width
        Dim h As Integer = OwnBitmap.Height
        RestoreBack(g)
        If Not NoBack Then
            DrawBlock(g, 0, 0, w, h, 0, 0, 0, 110)
            DrawRectangle(g, 0, 0, w - 1, h - 1, TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)
        End If
        For i As Integer = 0 To Lines
            Dim n As Integer = TopLine + i
            If n > ListObj(0).ListCount Then Exit For
            Dim s As String = ListObj(0).ListName(n)
            Dim x As Integer = 4
            Dim sw As Single = g.MeasureString(s, OwnFont).Width
            If Center Then x = CInt((TextWidth() - sw) / 2)
            DrawTextColouredBradatro(g, s, OwnFont, x, i * LineHeight, OwnColor, Shade)
            If ListObj(0).ListData(n) = 1 Then
                drawLine(g, x, (i + 1) * LineHeight - 2, x + CInt(sw), (i + 1) * LineHeight - 2, OwnColor.R, OwnColor.G, OwnColor.B, OwnColor.A, 1)
            End If
        Next
        If HasScrollbar() Then
            Dim x As Integer = w - 20
            Dim y As Integer = CInt((h - 16) * (TopLine / MaxTop())) + 8
            If y > h - 16 Then y = h - 16
            DrawSimplePart2(g, BitmapStore.GetBitmap(TGame.LISTBACK), New Rectangle(0, 3, 20, 4), New Rectangle(x, 0, 20, h))
            DrawSimple(g, BitmapStore.GetBitmap(TGame.LISTUP), x, 0)
            DrawSimple(g, BitmapStore.GetBitmap(TGame.LISTDOWN), x, h - 8)
            DrawSimple(g, BitmapStore.GetBitmap(TGame.LISTBLOCK), x, y)
        End If
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
