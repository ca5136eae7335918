''' <summary>
''' Tab or button of the bottom panel: tstyle 1 is a tab (marked = the open tab), 2 a plain button.
''' Both are drawn as a TextButtonPartClass of twidth by theight in the Bradatro colours.
''' </summary>
Public Class TextButtonPartClass2
    Inherits TextButtonPartClass

    Public Sub New(ByVal tstyle As Integer, ByVal ttext As String, ByVal twidth As Integer, ByVal tDescript As String, ByRef tbackbitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer, ByVal tInactive As Boolean, ByVal tMarked As Boolean, ByVal theight As Integer, ByVal tFontSize As Integer, ByVal tfont As Font)
        MyBase.New(ttext, twidth, tDescript, tbackbitmap, bbx, bby, tInactive, tMarked And tstyle = 2, theight, tFontSize, tfont, True, True, "", Nothing, tMarked And tstyle = 1, 200, 160, 60, 255)
    End Sub
End Class
