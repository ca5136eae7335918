''' <summary>
''' A growable list of entries, each an Id, a Weight and five data values. Counter is the last
''' used slot (-1 = empty); the arrays can be longer than Counter + 1. In the Find functions -1
''' matches any value (the Id included).
''' </summary>
<Serializable()> Public Class SimpleList
    Public Counter As Integer = -1
    Public Id(0) As Integer
    Public Weight(0) As Integer
    Public Data1(0) As Integer
    Public Data2(0) As Integer
    Public Data3(0) As Integer
    Public Data4(0) As Integer
    Public Data5(0) As Integer

    ''' <summary>Appends an entry; copies of the same entry are kept (callers add copies on purpose).</summary>
    Public Sub Add(ByVal tid As Integer, Optional ByVal tweight As Integer = 0, Optional ByVal tdata1 As Integer = 0, Optional ByVal tdata2 As Integer = 0, Optional ByVal tdata3 As Integer = 0, Optional ByVal tdata4 As Integer = 0, Optional ByVal tdata5 As Integer = 0, Optional ByVal CheckExistence As Boolean = True, Optional ByVal tflag As Boolean = False)
        Counter += 1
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

    ''' <summary>With CheckExistence the weight goes to the entry with the same id and data, else a new entry is added.</summary>
    Public Sub AddWeight(ByVal tid As Integer, ByVal tweight As Integer, Optional ByVal tdata1 As Integer = 0, Optional ByVal tdata2 As Integer = 0, Optional ByVal tdata3 As Integer = 0, Optional ByVal tdata4 As Integer = 0, Optional ByVal tdata5 As Integer = 0, Optional ByVal CheckExistence As Boolean = True, Optional ByVal tflag As Boolean = False, Optional ByVal tflag2 As Boolean = False)
        Dim nr As Integer = -1
        If CheckExistence Then nr = FindNr(tid, tdata1, tdata2, tdata3, tdata4, tdata5)
        If nr > -1 Then
            Weight(nr) += tweight
        Else
            Add(tid, tweight, tdata1, tdata2, tdata3, tdata4, tdata5)
        End If
    End Sub

    Public Sub AddWeight(ByVal list As SimpleList)
        For i As Integer = 0 To list.Counter
            AddWeight(list.Id(i), list.Weight(i), list.Data1(i), list.Data2(i), list.Data3(i), list.Data4(i), list.Data5(i))
        Next
    End Sub

    ''' <summary>Lowers the weight of the matching entry (an absent one is added with negative weight).</summary>
    Public Sub RemoveWeight(ByVal tid As Integer, ByVal tweight As Integer, Optional ByVal tdata1 As Integer = 0, Optional ByVal tdata2 As Integer = 0, Optional ByVal tdata3 As Integer = 0, Optional ByVal tdata4 As Integer = 0, Optional ByVal tdata5 As Integer = 0, Optional ByVal CheckExistence As Boolean = True, Optional ByVal tflag As Boolean = False)
        AddWeight(tid, -tweight, tdata1, tdata2, tdata3, tdata4, tdata5, CheckExistence)
    End Sub

    Public Sub RemoveWeight(ByVal list As SimpleList)
        For i As Integer = 0 To list.Counter
            RemoveWeight(list.Id(i), list.Weight(i), list.Data1(i), list.Data2(i), list.Data3(i), list.Data4(i), list.Data5(i))
        Next
    End Sub

    ''' <summary>True when every weight of list can be taken from this list without going below 0.</summary>
    Public Function CanRemoveWeight(ByVal list As SimpleList) As Boolean
        Dim rest As SimpleList = Clone()
        rest.RemoveWeight(list)
        For i As Integer = 0 To rest.Counter
            If rest.Weight(i) < 0 Then Return False
        Next
        Return True
    End Function

    Public Sub removeWeight0orLower()
        For i As Integer = Counter To 0 Step -1
            If Weight(i) <= 0 Then RemoveNr(i)
        Next
    End Sub

    ''' <summary>Removes the first entry with this id.</summary>
    Public Sub Remove(ByVal tid As Integer)
        Dim nr As Integer = FindNr(tid)
        If nr > -1 Then RemoveNr(nr)
    End Sub

    Public Sub RemoveNr(ByVal nr As Integer)
        For i As Integer = nr To Counter - 1
            Id(i) = Id(i + 1)
            Weight(i) = Weight(i + 1)
            Data1(i) = Data1(i + 1)
            Data2(i) = Data2(i + 1)
            Data3(i) = Data3(i + 1)
            Data4(i) = Data4(i + 1)
            Data5(i) = Data5(i + 1)
        Next
        Counter -= 1
    End Sub

    ''' <summary>The first slot matching id and data (-1 = any), or -1.</summary>
    Public Function FindNr(ByVal tid As Integer, Optional ByVal tdata1 As Integer = -1, Optional ByVal tdata2 As Integer = -1, Optional ByVal tdata3 As Integer = -1, Optional ByVal tdata4 As Integer = -1, Optional ByVal tdata5 As Integer = -1) As Integer
        For i As Integer = 0 To Counter
            If (tid = -1 Or Id(i) = tid) AndAlso (tdata1 = -1 Or Data1(i) = tdata1) AndAlso (tdata2 = -1 Or Data2(i) = tdata2) _
               AndAlso (tdata3 = -1 Or Data3(i) = tdata3) AndAlso (tdata4 = -1 Or Data4(i) = tdata4) AndAlso (tdata5 = -1 Or Data5(i) = tdata5) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>The weight of the first matching entry, 0 when absent.</summary>
    Public Function FindWeight(ByVal tid As Integer, Optional ByVal tdata1 As Integer = -1, Optional ByVal tdata2 As Integer = -1, Optional ByVal tdata3 As Integer = -1, Optional ByVal tdata4 As Integer = -1, Optional ByVal tdata5 As Integer = -1) As Integer
        Dim nr As Integer = FindNr(tid, tdata1, tdata2, tdata3, tdata4, tdata5)
        If nr = -1 Then Return 0
        Return Weight(nr)
    End Function

    ''' <summary>The first slot whose Data(datanr) (1 to 5) equals value, or -1.</summary>
    Public Function FindData(ByVal value As Integer, ByVal datanr As Integer) As Integer
        Dim d As Integer() = {Data1, Data2, Data3, Data4, Data5}(datanr - 1)
        For i As Integer = 0 To Counter
            If d(i) = value Then Return i
        Next
        Return -1
    End Function

    ''' <summary>Ascending on Weight; entries of equal weight keep their order.</summary>
    Public Sub Sort()
        SortOn(Weight, False)
    End Sub

    Public Sub ReverseSort()
        SortOn(Weight, True)
    End Sub

    Public Sub SortHighSpeed()
        SortOn(Weight, False)
    End Sub

    Public Sub ReverseSortHighSpeed(Optional ByVal tflag As Boolean = False)
        SortOn(Weight, True)
    End Sub

    Public Sub SortOnData5()
        SortOn(Data5, False)
    End Sub

    Private Sub SortOn(ByVal key() As Integer, ByVal descending As Boolean)
        Dim order() As Integer = SortOrder(key, Counter, descending)
        Id = Permute(Id, order)
        Weight = Permute(Weight, order)
        Data1 = Permute(Data1, order)
        Data2 = Permute(Data2, order)
        Data3 = Permute(Data3, order)
        Data4 = Permute(Data4, order)
        Data5 = Permute(Data5, order)
    End Sub

    ''' <summary>The slots 0 to count in stable order of key.</summary>
    Friend Shared Function SortOrder(ByVal key() As Integer, ByVal count As Integer, ByVal descending As Boolean) As Integer()
        Dim slots As IEnumerable(Of Integer) = Enumerable.Range(0, count + 1)
        If descending Then Return slots.OrderByDescending(Function(i) key(i)).ToArray()
        Return slots.OrderBy(Function(i) key(i)).ToArray()
    End Function

    Friend Shared Function Permute(Of T)(ByVal a() As T, ByVal order() As Integer) As T()
        Dim r() As T = CType(a.Clone(), T())
        For i As Integer = 0 To order.GetUpperBound(0)
            r(i) = a(order(i))
        Next
        Return r
    End Function

    ''' <summary>An id drawn with chance proportional to its weight.</summary>
    Public Function GetRandomIdbasedOnWeight() As Integer
        Dim nr As Integer = RandomSlot(Rnd())
        If nr = -1 Then Return -1
        Return Id(nr)
    End Function

    ''' <summary>A slot drawn with chance proportional to its weight; the same seed gives the same slot.</summary>
    Public Function GetRandomSlotbasedOnWeightWithSeed(ByVal seed As Integer) As Integer
        Return RandomSlot(New Random(seed).NextDouble())
    End Function

    Private Function RandomSlot(ByVal r As Double) As Integer
        Dim total As Long = 0
        For i As Integer = 0 To Counter
            If Weight(i) > 0 Then total += Weight(i)
        Next
        If total = 0 Then Return -1
        Dim pick As Double = r * total
        For i As Integer = 0 To Counter
            If Weight(i) > 0 Then
                pick -= Weight(i)
                If pick < 0 Then Return i
            End If
        Next
        Return -1
    End Function

    Public Function Clone() As SimpleList
        Dim c As SimpleList = CType(MemberwiseClone(), SimpleList)
        c.Id = CType(Id.Clone(), Integer())
        c.Weight = CType(Weight.Clone(), Integer())
        c.Data1 = CType(Data1.Clone(), Integer())
        c.Data2 = CType(Data2.Clone(), Integer())
        c.Data3 = CType(Data3.Clone(), Integer())
        c.Data4 = CType(Data4.Clone(), Integer())
        c.Data5 = CType(Data5.Clone(), Integer())
        Return c
    End Function
End Class
