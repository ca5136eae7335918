''' <summary>A Boolean per hex side of a map: Value(x, y, side), side 0 to 5.</summary>
Public Class MapMatrix2Plus6
    Public Value(,,) As Boolean

    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        ReDim Value(width, height, 5)
    End Sub

    Public Function Clone() As MapMatrix2Plus6
        Dim c As MapMatrix2Plus6 = CType(MemberwiseClone(), MapMatrix2Plus6)
        c.Value = CType(Value.Clone(), Boolean(,,))
        Return c
    End Function
End Class
