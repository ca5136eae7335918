''' <summary>A CoordList whose every coordinate also carries a path (coordList, same slot).</summary>
Public Class ComplexCoordList
    Inherits CoordList
    Public coordList(0) As CoordList

    Public Overloads Sub AddCoord(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal data1 As Integer, ByVal data2 As Integer, ByVal path As CoordList)
        AddCoord(x, y, map, data1, data2)
        If counter > coordList.GetUpperBound(0) Then ReDim Preserve coordList(coord.GetUpperBound(0))
        coordList(counter) = path
    End Sub
End Class
