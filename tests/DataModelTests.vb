' A new scenario with two regimes and a unit goes through the game's save (DataClass.serialize)
' and load (DataClass.deserialize) with its values intact.
Public Class DataModelTests
    <Fact>
    Public Sub NewGameSurvivesSaveAndLoad()
        Dim g As New GameClass
        DrawMod.TGame = g
        Dim d As New DataClass(25, 25, False)
        g.Data = d

        d.AddRegime()
        d.AddRegime()
        d.RegimeObj(0).Name = "North"
        d.RegimeObj(1).Name = "South"
        d.RegimeObj(1).Red = 200
        d.RegimeObj(0).RegimeRel(1) = 1
        Dim u As Integer = d.AddUnit(3, 4, 0)
        d.UnitObj(u).Name = "1st Corps"
        d.UnitObj(u).Regime = 1
        Dim sf As Integer = d.AddSF(u)
        d.SFObj(sf).Qty = 7
        d.MapObj(0).HexObj(3, 4).Regime = 1

        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "datamodeltest.dc4")
        d.serialize(file)
        Dim d2 As DataClass = DataClass.deserialize(file)
        IO.File.Delete(file)

        Assert.Equal(6, d2.Product)
        Assert.Equal(-1, d2.Turn)
        Assert.Equal(25, d2.MapObj(0).MapWidth)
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
        Assert.Equal(1, d2.MapObj(0).HexObj(3, 4).Regime)
        Assert.Equal(0, d2.MapObj(0).HexObj(3, 4).UnitList(0))
    End Sub
End Class
