''' <summary>A Coordinate per hex of a map (the hex a path came from): Value(x, y).</summary>
Public Class MapMatrix2Coordinate
    Public Value(,) As Coordinate

    Public Sub New(ByVal width As Integer, ByVal height As Integer)
        ReDim Value(width, height)
    End Sub

    Public Function Clone() As MapMatrix2Coordinate
        Dim c As MapMatrix2Coordinate = CType(MemberwiseClone(), MapMatrix2Coordinate)
        c.Value = CType(Value.Clone(), Coordinate(,))
        Return c
    End Function
End Class
