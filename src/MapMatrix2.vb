''' <summary>An Integer value per hex of a map: Value(x, y), x 0 to width, y 0 to height.</summary>
<Serializable()> Public Class MapMatrix2
    Public Value(,) As Integer

    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        ReDim Value(width, height)
    End Sub

    Public Function Clone() As MapMatrix2
        Dim c As MapMatrix2 = CType(MemberwiseClone(), MapMatrix2)
        c.Value = CType(Value.Clone(), Integer(,))
        Return c
    End Function
End Class
