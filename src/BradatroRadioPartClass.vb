''' <summary>
''' A 35 by 35 on/off box on the standard button background; a filled circle shows "on". Click
''' toggles it and returns the new state (1 on, 0 off). tGray draws it disabled and ignores clicks.
''' </summary>
Public Class BradatroRadioPartClass
    Inherits SubPartClass
    Dim Checked As Boolean
    Dim colorized As Integer
    Dim gray As Boolean

    Public Sub New(ByVal tcolorized As Integer, ByVal tChecked As Boolean, ByVal tDescript As String, ByRef tBackbitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer, ByVal tGray As Boolean)
        MyBase.New(35, 35)
        colorized = tcolorized
        Checked = tChecked
        Descript = tDescript
        gray = tGray
        SaveBack(tBackbitmap, bbx, bby)
    End Sub

    Public Overrides Function Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal b As Integer = 1) As Integer
        If Not gray Then Checked = Not Checked
        Return If(Checked, 1, 0)
    End Function

    Public Overrides Function Paint() As Bitmap
        Return DrawBox(False)
    End Function

    Public Overrides Function PaintOverlay() As Bitmap
        Return DrawBox(Not gray)
    End Function

    Function DrawBox(ByVal lit As Boolean) As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        RestoreBack(g)
        DrawSimple(g, BitmapStore.GetBitmap(If(lit, TGame.BUTTONMARC1b, TGame.BUTTONMARC1)), 0, 0)
        If gray Or colorized = 1 Then DrawBlock(g, 0, 0, 35, 35, 0, 0, 0, 140)
        If Checked Then DrawFilledCircle(g, 10, 10, 15, 15, 255, 255, 255, 255)
        g.Dispose()
        Return OwnBitmap
    End Function
End Class
