''' <summary>
''' Button with centred text (and an optional second line) on a framed gradient face. Inactive
''' buttons are dimmed, marked ones are red; PaintOverlay draws the lit face shown under the mouse.
''' Which button was clicked is told by its subpart id, so Click is not overridden.
''' </summary>
Public Class TextButtonPartClass
    Inherits SubPartClass
    Dim OwnText As String
    Dim OwnText2 As String
    Dim OwnFont As Font
    Dim OwnFont2 As Font
    Dim Inactive As Boolean
    Dim Marked As Boolean
    Dim Bradatro As Boolean
    Dim Shade As Boolean
    Dim UseColor As Boolean
    Dim OwnColor As Color

    ''' <summary>
    ''' tFontSize sizes the default font used when tfont is Nothing. tUseColor with tr, tg, tb, ta
    ''' gives the face its own colour.
    ''' </summary>
    Public Sub New(ByVal ttext As String, ByVal twidth As Integer, Optional ByVal tDescript As String = "", Optional ByRef tbackbitmap As Bitmap = Nothing, Optional ByVal bbx As Integer = -1, Optional ByVal bby As Integer = -1, Optional ByVal tInactive As Boolean = False, Optional ByVal tMarked As Boolean = False, Optional ByVal theight As Integer = 35, Optional ByVal tFontSize As Integer = 13, Optional ByVal tfont As Font = Nothing, Optional ByVal tBradatro As Boolean = False, Optional ByVal tShade As Boolean = False, Optional ByVal ttext2 As String = "", Optional ByVal tfont2 As Font = Nothing, Optional ByVal tUseColor As Boolean = False, Optional ByVal tr As Integer = 0, Optional ByVal tg As Integer = 0, Optional ByVal tb As Integer = 0, Optional ByVal ta As Integer = 0)
        MyBase.New(twidth, theight)
        OwnText = ttext
        OwnText2 = ttext2
        Descript = tDescript
        If IsNothing(tfont) Then tfont = New Font("Times New Roman", tFontSize, FontStyle.Bold, GraphicsUnit.Pixel)
        OwnFont = tfont
        OwnFont2 = tfont2
        If IsNothing(OwnFont2) Then OwnFont2 = tfont
        Inactive = tInactive
        Marked = tMarked
        Bradatro = tBradatro
        Shade = tShade
        UseColor = tUseColor
        OwnColor = Color.FromArgb(ta, tr, tg, tb)
        SaveBack(tbackbitmap, bbx, bby)
    End Sub

    Public Overrides Function Paint() As Bitmap
        Return DrawButton(False)
    End Function

    Public Overrides Function PaintOverlay() As Bitmap
        Return DrawButton(Not Inactive)
    End Function

    Function DrawButton(ByVal lit As Boolean) As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim w As Integer = OwnBitmap.Width
        Dim h As Integer = OwnBitmap.Height
        RestoreBack(g)
        Dim c1 As Color = TGame.VicColor5
        Dim c2 As Color = TGame.VicColor4
        Dim frame As Color = TGame.VicColor3
        If Bradatro Then
            c1 = TGame.BradatroCol1
            c2 = TGame.BradatroCol2
            frame = TGame.BradatroCol3
        End If
        If UseColor Then
            c1 = OwnColor
            c2 = LightenColor(OwnColor, -60)
        End If
        If Marked Then
            c1 = Color.FromArgb(255, 160, 40, 30)
            c2 = Color.FromArgb(255, 80, 15, 10)
        End If
        If lit Then
            c1 = LightenColor(c1, 50)
            c2 = LightenColor(c2, 50)
        End If
        If Inactive Then
            c1 = LightenColor(c1, -60)
            c2 = LightenColor(c2, -60)
        End If
        DrawBlockGradient2(g, 0, 0, w, h, c1, c2)
        DrawRectangle(g, 0, 0, w - 1, h - 1, frame.R, frame.G, frame.B, frame.A, 1)

        Dim col As Color = Color.White
        If Inactive Then col = Color.Gray
        Dim s As SizeF = g.MeasureString(OwnText, OwnFont)
        If OwnText2 = "" Then
            DrawTextColouredBradatro(g, OwnText, OwnFont, CInt((w - s.Width) / 2), CInt((h - s.Height) / 2), col, Shade)
        Else
            ' Two lines share the height around the middle.
            Dim s2 As SizeF = g.MeasureString(OwnText2, OwnFont2)
            DrawTextColouredBradatro(g, OwnText, OwnFont, CInt((w - s.Width) / 2), CInt(h / 2 - s.Height), col, Shade)
            DrawTextColouredBradatro(g, OwnText2, OwnFont2, CInt((w - s2.Width) / 2), CInt(h / 2), col, Shade)
        End If
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
