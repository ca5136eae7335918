''' <summary>A Boolean per hex of a map: Value(x, y).</summary>
Public Class MapMatrix2Boolean
    Public Value(,) As Boolean

    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        ReDim Value(width, height)
    End Sub
End Class
