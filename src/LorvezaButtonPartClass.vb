''' <summary>
''' The 35 by 35 icon button of the history screen: a BradatroButtonPartClass on the standard
''' button background.
''' </summary>
Public Class LorvezaButtonPartClass
    Inherits BradatroButtonPartClass

    Public Sub New(ByVal tbmpnr As Integer, ByVal tcolorized As Integer, ByVal tDescript As String, ByRef tBackbitmap As Bitmap, ByVal bbx As Integer, ByVal bby As Integer)
        MyBase.New(tbmpnr, tcolorized, tDescript, tBackbitmap, bbx, bby)
    End Sub
End Class
