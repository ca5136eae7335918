''' <summary>
''' Bitmap sheet with a directory name, parallel two-slot Name and Rect arrays, and a counter
''' starting at zero.
''' </summary>
Public Class GfxSheetClass
    Public Counter As Integer
    Public DirName As String
    Public Bmp As System.Drawing.Bitmap

    Public Name(1) As String
    Public Rect(1) As System.Drawing.Rectangle

    Sub New()
        Counter = 0
        Bmp = Nothing
    End Sub
End Class
