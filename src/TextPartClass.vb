''' <summary>
''' A line of text in a part, drawn as ATTextPartClass draws it (centred or not, with the optional
''' black backing, progress bar and Bradatro frame).
''' </summary>
Public Class TextPartClass
    Inherits ATTextPartClass

    Public Sub New(ByVal txt As String, ByVal f As Font, ByVal w As Integer, ByVal h As Integer, ByVal tcenterit As Boolean, Optional ByVal tcolor As Integer = -1, Optional ByVal tDescript As String = "", Optional ByVal tBlackBack As Boolean = False, Optional ByVal toutline As Boolean = False, Optional ByVal tProgress As Integer = -1, Optional ByVal tBradatro As Boolean = False)
        MyBase.New(txt, f, w, h, tcenterit, tcolor, tDescript, tBlackBack, toutline, tProgress, tBradatro)
    End Sub
End Class
