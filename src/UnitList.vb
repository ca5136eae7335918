''' <summary>A growable list of unit numbers with up to three data values each; counter = last slot (-1 = empty).</summary>
<Serializable()> Public Class UnitList
    Public counter As Integer = -1
    ''' <summary>
    ''' The four arrays are parallel: slot i of each belongs to one entry, and slots past counter
    ''' keep stale values.
    ''' </summary>
    Public unr(0) As Integer
    Public data(0) As Integer
    Public data2(0) As Integer
    Public data3(0) As Integer

    Public Sub add(ByVal tunr As Integer, Optional ByVal tdata As Integer = -1, Optional ByVal tdata2 As Integer = -1, Optional ByVal tdata3 As Integer = -1)
        counter += 1
        ' All four arrays grow together to upper bound counter*2+8, so the second add (counter 1)
        ' goes past bound 0 and grows them to 11 slots.
        If counter > unr.GetUpperBound(0) Then
            ReDim Preserve unr(counter * 2 + 8)
            ReDim Preserve data(counter * 2 + 8)
            ReDim Preserve data2(counter * 2 + 8)
            ReDim Preserve data3(counter * 2 + 8)
        End If
        unr(counter) = tunr
        data(counter) = tdata
        data2(counter) = tdata2
        data3(counter) = tdata3
    End Sub

    ''' <summary>Removes the entry of unit tunr.</summary>
    Public Sub remove(ByVal tunr As Integer)
        ' Only the first match is removed, and later entries shift down one slot; an absent unit
        ' leaves the list unchanged.
        For i As Integer = 0 To counter
            If unr(i) = tunr Then
                For j As Integer = i To counter - 1
                    unr(j) = unr(j + 1)
                    data(j) = data(j + 1)
                    data2(j) = data2(j + 1)
                    data3(j) = data3(j + 1)
                Next
                counter -= 1
                Exit Sub
            End If
        Next
    End Sub

    Public Function CheckIfPresent(ByVal tunr As Integer) As Boolean
        ' The search stops at counter, so stale slots never match; an empty list searches zero
        ' items and gives False.
        Return Array.IndexOf(unr, tunr, 0, counter + 1) > -1
    End Function
End Class
