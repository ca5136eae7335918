' A scenario goes through the game's save (DataClass.serialize, then ZipFile) and its load
' (Data.LoadGame and LoadGameNow) with its regimes, units, troops and hexes intact.
Public Class DataModelTests
    <Fact>
    Public Sub GameSurvivesSaveAndLoad()
        Dim g As GameClass = NewGame()
        Dim d As DataClass = g.Data
        d.RegimeObj(0).Name = "North"
        d.RegimeObj(1).Name = "South"
        d.RegimeObj(1).Red = 200
        d.RegimeObj(0).RegimeRel(1) = 1
        Dim u As Integer = AddTroops(g, 3, 4, 1, 7)
        d.UnitObj(u).Name = "1st Corps"
        d.Round = 3

        Dim file As String = g.AppPath & "datamodeltest.dc4"
        d.serialize(file)
        g.HandyFunctionsObj.ZipFile(file)
        g.Data = New DataClass(25, 25, True)
        g.Data.LoadGame = "datamodeltest.dc4"
        g.HandyFunctionsObj.LoadGameNow()
        IO.File.Delete(file)

        Dim d2 As DataClass = g.Data
        Assert.Equal("", d2.LoadGame)
        Assert.Equal(3, d2.Round)
        Assert.Equal(8, d2.MapObj(0).MapWidth)
        Assert.Equal(1, d2.RegimeCounter)
        Assert.Equal("North", d2.RegimeObj(0).Name)
        Assert.Equal("South", d2.RegimeObj(1).Name)
        Assert.Equal(200, d2.RegimeObj(1).Red)
        Assert.Equal(1, d2.RegimeObj(0).RegimeRel(1))
        Assert.Equal(0, d2.UnitCounter)
        Assert.Equal("1st Corps", d2.UnitObj(0).Name)
        Assert.Equal(1, d2.UnitObj(0).Regime)
        Assert.Equal(3, d2.UnitObj(0).X)
        Assert.Equal(4, d2.UnitObj(0).Y)
        Assert.Equal(0, d2.UnitObj(0).SFCount)
        Assert.Equal(7, d2.SFObj(d2.UnitObj(0).SFList(0)).Qty)
        Assert.Equal(1, d2.MapObj(0).HexObj(5, 4).Regime)
        Assert.Equal(0, d2.MapObj(0).HexObj(3, 4).UnitList(0))
    End Sub
End Class
