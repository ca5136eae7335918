''' <summary>The AI's hexes passed over in a move round, each with a pass type (1 attack, 2 defend, 3 fallback) kept in map.</summary>
Public Class PassHexList
    Inherits CoordList

    Public Function Exists(ByVal x As Integer, ByVal y As Integer, ByVal passType As Integer) As Boolean
        Return FindSlot(x, y, passType) > -1
    End Function
End Class
