''' <summary>
''' Text alone as a button: centred in trect's size in tcolor, and in tOverColor under the mouse.
''' </summary>
Public Class PlainTextButtonPartClass
    Inherits SubPartClass
    Dim OwnText As String
    Dim OwnColor As Color
    Dim OverColor As Color

    ''' <summary>
    ''' The part takes trect's size only; its position comes from bbx and bby.
    ''' </summary>
    Public Sub New(ByVal trect As Rectangle, ByVal ttext As String, ByVal tcolor As Color, ByVal tOverColor As Color, ByVal tDescript As String, ByRef tbackbitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer)
        MyBase.New(trect.Width, trect.Height)
        OwnText = ttext
        OwnColor = tcolor
        OverColor = tOverColor
        Descript = tDescript
        ' The saved background is restored at the start of each DrawText, so switching between the
        ' normal and mouse-over colours leaves no trace of the other.
        SaveBack(tbackbitmap, bbx, bby)
    End Sub

    Public Overrides Function Paint() As Bitmap
        Return DrawText(OwnColor)
    End Function

    Public Overrides Function PaintOverlay() As Bitmap
        Return DrawText(OverColor)
    End Function

    Function DrawText(ByVal col As Color) As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        RestoreBack(g)
        ' Centring example: a 200-wide part with 80-wide text gives x = 60. CInt rounds halves to
        ' even.
        Dim s As SizeF = g.MeasureString(OwnText, TGame.BradatroFont4)
        DrawTextColouredBradatro(g, OwnText, TGame.BradatroFont4, CInt((OwnBitmap.Width - s.Width) / 2), CInt((OwnBitmap.Height - s.Height) / 2), col, False)
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
