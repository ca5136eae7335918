Public Class SmokeTests
    <Fact>
    Public Sub NeighboursStartEmpty()
        Dim n As New Neighbours()
        Assert.Equal(-1, n.data(5))
    End Sub
End Class
