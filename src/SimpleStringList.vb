''' <summary>
''' A growable list of entries with a String Id, a Weight and five data values. Counter is the
''' last used slot (-1 = empty).
''' </summary>
<Serializable()> Public Class SimpleStringList
    ''' <summary>
    ''' Counter -1 means empty. Every array starts with one slot, so the first Add fits without
    ''' growing.
    ''' </summary>
    Public Counter As Integer = -1
    Public Id(0) As String
    Public Weight(0) As Integer
    Public Data1(0) As Integer
    Public Data2(0) As Integer
    Public Data3(0) As Integer
    Public Data4(0) As Integer
    Public Data5(0) As Integer

    Public Sub Add(ByVal tid As String, Optional ByVal tweight As Integer = 0, Optional ByVal tdata1 As Integer = 0, Optional ByVal tdata2 As Integer = 0, Optional ByVal tdata3 As Integer = 0, Optional ByVal tdata4 As Integer = 0, Optional ByVal tdata5 As Integer = 0, Optional ByVal CheckExistence As Boolean = True, Optional ByVal tflag As Boolean = False)
        Counter += 1
        ' All seven arrays are grown together to Counter*2+8, so they always share one upper
        ' bound. For example, the second Add makes Counter 1, which is above bound 0, so the
        ' arrays get slots 0..10.
        If Counter > Id.GetUpperBound(0) Then
            Dim size As Integer = Counter * 2 + 8
            ReDim Preserve Id(size)
            ReDim Preserve Weight(size)
            ReDim Preserve Data1(size)
            ReDim Preserve Data2(size)
            ReDim Preserve Data3(size)
            ReDim Preserve Data4(size)
            ReDim Preserve Data5(size)
        End If
        Id(Counter) = tid
        Weight(Counter) = tweight
        Data1(Counter) = tdata1
        Data2(Counter) = tdata2
        Data3(Counter) = tdata3
        Data4(Counter) = tdata4
        Data5(Counter) = tdata5
    End Sub

    ''' <summary>Appends every entry of list.</summary>
    Public Sub AddList(ByVal list As SimpleStringList, Optional ByVal CheckExistence As Boolean = True)
        For i As Integer = 0 To list.Counter
            Add(list.Id(i), list.Weight(i), list.Data1(i), list.Data2(i), list.Data3(i), list.Data4(i), list.Data5(i))
        Next
    End Sub

    ''' <summary>Descending on Weight; entries of equal weight keep their order.</summary>
    Public Sub ReverseSortHighSpeed(Optional ByVal tflag As Boolean = False)
        ' One index order over slots 0..Counter is applied to every array, so each entry's Id,
        ' Weight and data stay in the same row. For example, weights 3, 7, 5 become 7, 5, 3.
        Dim order() As Integer = SimpleList.SortOrder(Weight, Counter, True)
        Id = SimpleList.Permute(Id, order)
        Weight = SimpleList.Permute(Weight, order)
        Data1 = SimpleList.Permute(Data1, order)
        Data2 = SimpleList.Permute(Data2, order)
        Data3 = SimpleList.Permute(Data3, order)
        Data4 = SimpleList.Permute(Data4, order)
        Data5 = SimpleList.Permute(Data5, order)
    End Sub

    Public Function Clone() As SimpleStringList
        Dim c As New SimpleStringList
        ' The copy gets its own arrays, filled through Add. Their size follows Add's growth rule,
        ' not the source's capacity.
        c.AddList(Me)
        Return c
    End Function
End Class
