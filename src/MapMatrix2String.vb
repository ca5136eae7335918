''' <summary>A String per hex of a map: Value(x, y), x 0 to width, y 0 to height.</summary>
Public Class MapMatrix2String
    Public Value(,) As String

    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        ReDim Value(width, height)
    End Sub
End Class
