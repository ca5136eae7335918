''' <summary>
''' Icon button of free width: the MARCBACK background (totherback 1 to 4, else BUTTONMARC1)
''' stretched to tw by th, the icon scaled to th by th at the left and, when the button is wider,
''' the text beside it. tcolorized 1 is the disabled look.
''' </summary>
Public Class BradatroButtonFlexPartClass
    Inherits SubPartClass
    Dim OwnBitmapNr As Integer
    Dim OwnText As String
    Dim colorized As Integer
    Dim otherback As Integer

    Public Sub New(ByVal tbmpnr As Integer, ByVal ttext As String, ByVal tcolorized As Integer, ByVal tDescript As String, ByRef tBackbitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer, ByVal totherback As Integer, ByVal tw As Integer, ByVal th As Integer)
        MyBase.New(tw, th)
        OwnBitmapNr = tbmpnr
        OwnText = ttext
        colorized = tcolorized
        Descript = tDescript
        otherback = totherback
        SaveBack(tBackbitmap, bbx, bby)
    End Sub

    Public Overrides Function Paint() As Bitmap
        Return DrawButton(False)
    End Function

    Public Overrides Function PaintOverlay() As Bitmap
        Return DrawButton(colorized = 0)
    End Function

    Function DrawButton(ByVal lit As Boolean) As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim w As Integer = OwnBitmap.Width
        Dim h As Integer = OwnBitmap.Height
        RestoreBack(g)
        Dim nr As Integer
        Select Case otherback
            Case 1 : nr = If(lit, TGame.MARCBACK1B, TGame.MARCBACK1)
            Case 2 : nr = If(lit, TGame.MARCBACK2B, TGame.MARCBACK2)
            Case 3 : nr = If(lit, TGame.MARCBACK3B, TGame.MARCBACK3)
            Case 4 : nr = If(lit, TGame.MARCBACK4B, TGame.MARCBACK4)
            Case Else : nr = If(lit, TGame.BUTTONMARC1b, TGame.BUTTONMARC1)
        End Select
        DrawSimplePart2(g, BitmapStore.GetBitmap(nr), New Rectangle(0, 0, BitmapStore.GetWidth(nr), BitmapStore.Getheight(nr)), New Rectangle(0, 0, w, h))
        DrawSimplePart2(g, BitmapStore.GetBitmap(OwnBitmapNr), New Rectangle(0, 0, BitmapStore.GetWidth(OwnBitmapNr), BitmapStore.Getheight(OwnBitmapNr)), New Rectangle(2, 2, h - 4, h - 4))
        Dim col As Color = Color.White
        If colorized = 1 Then
            ' Disabled: the face is darkened and the text greyed.
            DrawBlock(g, 0, 0, w, h, 0, 0, 0, 140)
            col = Color.Gray
        End If
        If w > h + 8 Then
            Dim s As SizeF = g.MeasureString(OwnText, TGame.BradatroFont4)
            DrawTextColouredBradatro(g, OwnText, TGame.BradatroFont4, h, CInt((h - s.Height) / 2), col, False)
        End If
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
