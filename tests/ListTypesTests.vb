' Behaviour of the game's list types that their callers rely on.
Public Class SimpleListTests
    <Fact>
    Public Sub AddFindRemoveAndClone()
        Dim sl As New SimpleList
        For i As Integer = 0 To 19
            sl.Add(i Mod 5, 1, i, 0, 0, 0, 0, True, False)
        Next
        Assert.Equal(19, sl.Counter)
        Assert.Equal(7, sl.FindNr(2, 7, -1, -1, -1, -1))
        Assert.Equal(3, sl.FindNr(-1, 3, -1, -1, -1, -1))
        Assert.Equal(-1, sl.FindNr(9))
        Dim c As SimpleList = sl.Clone()
        sl.Remove(2)
        Assert.Equal(18, sl.Counter)
        Assert.Equal(3, sl.Id(2))
        sl.RemoveNr(0)
        Assert.Equal(1, sl.Id(0))
        Assert.Equal(19, c.Counter)
        Assert.Equal(2, c.Id(2))
    End Sub

    <Fact>
    Public Sub WeightsMergeSubtractAndPick()
        Dim sl As New SimpleList
        sl.AddWeight(4, 10, 1, 0, 0, 0, 0, True, False, False)
        sl.AddWeight(4, 5, 1, 0, 0, 0, 0, True, False, False)
        sl.AddWeight(4, 3, 2, 0, 0, 0, 0, True, False, False)
        Assert.Equal(1, sl.Counter)
        Assert.Equal(15, sl.FindWeight(4, 1, -1, -1, -1, -1))
        Dim minus As New SimpleList
        minus.AddWeight(4, 3, 2)
        Assert.True(sl.CanRemoveWeight(minus))
        minus.AddWeight(5, 1)
        Assert.False(sl.CanRemoveWeight(minus))
        minus.RemoveNr(1)
        sl.RemoveWeight(minus)
        sl.removeWeight0orLower()
        Assert.Equal(0, sl.Counter)
        Assert.Equal(0, sl.FindWeight(4, 2, -1, -1, -1, -1))
        ' A weighted random pick never lands on a slot of weight 0.
        Dim pick As New SimpleList
        pick.Add(1, 0)
        pick.Add(2, 4)
        pick.Add(3, 0)
        Assert.Equal(1, pick.GetRandomSlotbasedOnWeightWithSeed(77))
        Assert.Equal(2, pick.GetRandomIdbasedOnWeight())
    End Sub

    <Fact>
    Public Sub SortIsAscendingOnWeightAndStableReverseSortDescending()
        Dim sl As New SimpleList
        sl.Add(1, 5, 100)
        sl.Add(2, 1, 200)
        sl.Add(3, 5, 300)
        sl.Add(4, 3, 400)
        sl.Sort()
        Assert.Equal(New Integer() {2, 4, 1, 3}, {sl.Id(0), sl.Id(1), sl.Id(2), sl.Id(3)})
        Assert.Equal(200, sl.Data1(0))
        sl.ReverseSort()
        Assert.Equal(New Integer() {1, 3, 4, 2}, {sl.Id(0), sl.Id(1), sl.Id(2), sl.Id(3)})
    End Sub
End Class

Public Class OtherListTests
    <Fact>
    Public Sub SimpleStringListAddListAndReverseSort()
        Dim a As New SimpleStringList
        a.Add("low", 1, 0, 0, 0, 0, 0, False, False)
        Dim b As New SimpleStringList
        b.Add("high", 9, 7)
        a.AddList(b, False)
        a.ReverseSortHighSpeed(False)
        Assert.Equal(1, a.Counter)
        Assert.Equal("high", a.Id(0))
        Assert.Equal(7, a.Data1(0))
        Assert.Equal("low", a.Clone().Id(1))
    End Sub

    <Fact>
    Public Sub CoordListsFindAndRemove()
        Dim cl As New CoordList
        cl.AddCoord(3, 4, 0, 12, 50)
        cl.AddCoord(5, 6, 0)
        Assert.Equal(1, cl.FindSlot(5, 6, 0))
        Assert.Equal(-1, cl.FindSlot(5, 6, 1))
        Assert.Equal(50, cl.coord(0).data2)
        Dim keep As CoordList = cl.Clone()
        cl.RemoveCoord(0)
        Assert.Equal(0, cl.FindSlot(5, 6, 0))
        Assert.Equal(1, keep.counter)
        Dim p As New PassHexList
        p.AddCoord(7, 8, 2)
        Assert.True(p.Exists(7, 8, 2))
        Assert.False(p.Exists(7, 8, 1))
    End Sub

    <Fact>
    Public Sub UnitListRemoveAndCheckIfPresent()
        Dim ul As New UnitList
        ul.add(5)
        ul.add(6, 40, -1, -1)
        ul.remove(5)
        Assert.False(ul.CheckIfPresent(5))
        Assert.True(ul.CheckIfPresent(6))
        Assert.Equal(40, ul.data(0))
    End Sub
End Class
