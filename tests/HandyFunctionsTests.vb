''' <summary>
''' HandyFunctionsclass: the hex grid (odd columns half a hex lower, directions 1..6 clockwise
''' from north) and a movement prediction over landscape and road costs.
''' </summary>
Public Class HandyFunctionsTests
    <Fact>
    Public Sub NeighboursFollowTheColumnLayout()
        Dim h As HandyFunctionsclass = NewGame().HandyFunctionsObj
        ' Even column 2: north-east and north-west lie one row up.
        Dim even() As Integer = {2, 2, 3, 2, 3, 3, 2, 4, 1, 3, 1, 2}
        ' Odd column 3: south-east and south-west lie one row down.
        Dim odd() As Integer = {3, 2, 4, 3, 4, 4, 3, 4, 2, 4, 2, 3}
        For d As Integer = 1 To 6
            Dim c As Coordinate = h.HexNeighbour(2, 3, 0, d)
            Assert.True(c.onmap)
            Assert.Equal(even((d - 1) * 2), c.x)
            Assert.Equal(even((d - 1) * 2 + 1), c.y)
            c = h.HexNeighbour(3, 3, 0, d)
            Assert.Equal(odd((d - 1) * 2), c.x)
            Assert.Equal(odd((d - 1) * 2 + 1), c.y)
            ' Facing back from the neighbour gives the opposite side.
            Assert.Equal((d + 2) Mod 6 + 1, h.HexFacing(c.x, c.y, 0, 3, 3, 0))
        Next
        Assert.False(h.HexNeighbour(0, 0, 0, 1).onmap)
        Assert.False(h.HexNeighbour(0, 0, 0, 6).onmap)
        Assert.Equal(-1, h.HexFacing(2, 3, 0, 5, 5, 0))
    End Sub

    <Fact>
    Public Sub DistanceIsTheStepCountOverNeighbours()
        Dim g As GameClass = NewGame()
        Dim h As HandyFunctionsclass = g.HandyFunctionsObj
        Dim steps(8, 8) As Integer
        For x As Integer = 0 To 8
            For y As Integer = 0 To 8
                steps(x, y) = -1
            Next
        Next
        Dim q As New Queue(Of Coordinate)
        Dim s As New Coordinate(2, 3)
        steps(2, 3) = 0
        q.Enqueue(s)
        Do While q.Count > 0
            Dim c As Coordinate = q.Dequeue()
            For d As Integer = 1 To 6
                Dim n As Coordinate = h.HexNeighbour(c.x, c.y, 0, d)
                If n.onmap AndAlso steps(n.x, n.y) = -1 Then
                    steps(n.x, n.y) = steps(c.x, c.y) + 1
                    q.Enqueue(n)
                End If
            Next
        Loop
        For x As Integer = 0 To 8
            For y As Integer = 0 To 8
                Assert.Equal(steps(x, y), h.Distance(2, 3, 0, x, y, 0, 9999))
            Next
        Next
    End Sub

    <Fact>
    Public Sub MovePredictionPaysLandscapeAndRoadCosts()
        ' All land regime 0's: the route east stays in friendly hexes.
        Dim g As GameClass = NewGame(8, 8, 99)
        Dim h As HandyFunctionsclass = g.HandyFunctionsObj
        g.Data.AddLandscapeType()
        g.Data.LandscapeTypeObj(1).MoveCost(0) = 30
        g.Data.MapObj(0).HexObj(3, 3).LandscapeType = 1
        ' A road leaves (2,3) northwards and costs 5 there.
        g.Data.MapObj(0).HexObj(2, 3).RoadType(0) = 0
        g.Data.RoadTypeObj(0).MoveCostOverrule(0) = 5
        Dim u As Integer = AddTroops(g, 2, 3, 0, 10)
        g.Data.SFObj(g.Data.UnitObj(u).SFList(0)).Ap = 25

        h.MakeMovePrediction(u, 2, 3, 0, False)
        Dim tv As MapMatrix2 = g.EditObj.TempValue(0)
        Assert.Equal(0, tv.Value(2, 3))
        Assert.Equal(5, tv.Value(2, 2))
        Assert.Equal(10, tv.Value(3, 2))
        Assert.Equal(20, tv.Value(4, 3))
        ' The rough hex costs 30, more than the 25 AP the unit has.
        Assert.Equal(9999, tv.Value(3, 3))
        Assert.Equal(9999, tv.Value(6, 3))
        Dim back As Coordinate = g.EditObj.TempCameFrom(0).Value(4, 3)
        Assert.True(back.onmap)
        Assert.Equal(3, back.x)
        Assert.Equal(2, back.y)
        Assert.False(g.EditObj.TempCameFrom(0).Value(2, 3).onmap)

        ' With 10 AP more the rough hex is in reach, straight from the start.
        h.MakeMovePrediction(u, 2, 3, 0, False, , , , , 10)
        Assert.Equal(30, g.EditObj.TempValue(0).Value(3, 3))
        Assert.Equal(2, g.EditObj.TempCameFrom(0).Value(3, 3).x)

        ' The move itself follows the path and pays its 20 AP.
        h.MakeMovePrediction(u, 2, 3, 0, False)
        g.ProcessingObj.ExecuteMovement(u, 2, 3, 0, 4, 3, 0)
        Assert.Equal(4, g.Data.UnitObj(u).X)
        Assert.Equal(3, g.Data.UnitObj(u).Y)
        Assert.Equal(5, g.Data.SFObj(g.Data.UnitObj(u).SFList(0)).Ap)
    End Sub

    <Fact>
    Public Sub MovePredictionMarksAdjacentHostileHexForAttack()
        Dim g As GameClass = NewGame()
        Dim u As Integer = AddTroops(g, 2, 3, 0, 10)
        g.Data.SFObj(g.Data.UnitObj(u).SFList(0)).Ap = 25
        AddTroops(g, 2, 4, 1, 10)
        AddTroops(g, 7, 7, 1, 10)

        g.HandyFunctionsObj.MakeMovePrediction(u, 2, 3, 0, True)
        ' Side 0 of the hostile hex (2,4) faces its northern neighbour (2,3), where the unit stands.
        Assert.True(g.EditObj.TempAttack(0).Value(2, 4, 0))
        ' Attacking from there costs the 10 of the step plus RuleVar(323)'s 1 for entering hostile ZOC.
        Assert.Equal(11, g.EditObj.TempValue(0).Value(2, 4))
        Assert.Equal(3, g.EditObj.TempCameFrom(0).Value(2, 4).y)
        For s As Integer = 0 To 5
            Assert.False(g.EditObj.TempAttack(0).Value(7, 7, s))
        Next
    End Sub
End Class
