''' <summary>
''' A growable list of coordinates (with their data1/data2); counter is the last used slot
''' (-1 = empty). active marks a highlight list that is being shown.
''' </summary>
<Serializable()> Public Class CoordList
    Public counter As Integer = -1
    Public coord(0) As Coordinate
    Public active As Boolean

    Public Sub New(Optional ByVal tactive As Boolean = False)
        active = tactive
    End Sub

    Public Sub AddCoord(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, Optional ByVal data1 As Integer = 0, Optional ByVal data2 As Integer = 0)
        counter += 1
        ' When counter passes the last index, the array grows to upper bound counter * 2 + 8. For
        ' example, the second add (counter 1, bound 0) grows it to 11 slots, and the twelfth add
        ' grows it to 31.
        If counter > coord.GetUpperBound(0) Then ReDim Preserve coord(counter * 2 + 8)
        With coord(counter)
            .x = x
            .y = y
            .map = map
            .onmap = True
            .data1 = data1
            .data2 = data2
        End With
    End Sub

    Public Sub AddList(ByVal list As CoordList)
        ' Copies x, y, map, data1 and data2 of each entry; onmap is set True again and penalty is
        ' not copied.
        For i As Integer = 0 To list.counter
            AddCoord(list.coord(i).x, list.coord(i).y, list.coord(i).map, list.coord(i).data1, list.coord(i).data2)
        Next
    End Sub

    Public Sub RemoveCoord(ByVal nr As Integer)
        If nr > counter Then Exit Sub
        ' Later entries shift down one slot to keep their order, and the old last slot keeps a
        ' stale copy beyond counter.
        For i As Integer = nr To counter - 1
            coord(i) = coord(i + 1)
        Next
        counter -= 1
    End Sub

    ''' <summary>The slot holding (x, y, map), or -1.</summary>
    Public Function FindSlot(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        For i As Integer = 0 To counter
            If coord(i).x = x And coord(i).y = y And coord(i).map = map Then Return i
        Next
        Return -1
    End Function

    Public Sub DeActivate()
        active = False
    End Sub

    Public Function Clone() As CoordList
        Dim c As CoordList = CType(MemberwiseClone(), CoordList)
        ' MemberwiseClone shares the array, so it is cloned here; Coordinate is a structure, so
        ' the elements are copied by value.
        c.coord = CType(coord.Clone(), Coordinate())
        Return c
    End Function
End Class
