''' <summary>
''' The shipped scenario loads the way the main menu loads it (scenarios/ + LoadGameNow) with its
''' regimes, units and event; after a round Blue's town has produced infantry for Blue's HQ.
''' </summary>
Public Class ScenarioTests
    <Fact>
    Public Sub SmallFrontLoadsWithRegimesUnitsProductionAndEvent()
        Dim g As New GameClass()
        ' The test host's base directory lacks the trailing separator the game's own start has.
        g.AppPath = g.AppPath.TrimEnd("/"c, "\"c) & "/"
        g.Data.LoadGame = "scenarios/Small Front.dc4"
        g.HandyFunctionsObj.LoadGameNow()
        Dim d As DataClass = g.Data
        Assert.Equal("Small Front", d.Name)
        Assert.Equal(19, d.MapObj(0).MapWidth)
        Assert.Equal(1, d.RegimeCounter)
        Assert.False(d.RegimeObj(0).AI)
        Assert.True(d.RegimeObj(1).AI)
        Assert.Equal(0, d.RegimeObj(0).RegimeRel(1))
        Assert.Equal(7, d.UnitCounter)
        Assert.Equal("Tanks", d.SFTypeObj(d.SFObj(d.UnitObj(2).SFList(0)).Type).Name)
        Assert.Equal(1, d.UnitObj(5).Regime)
        Assert.Equal(0, d.Round)
        Assert.Equal(0, d.Turn)
        Assert.Equal(0, d.EventCounter)
        g.ProcessingObj.EndTurn()
        g.ProcessingObj.EndTurn()
        Assert.Equal(7, d.SFObj(d.UnitObj(6).SFList(0)).Qty)
    End Sub
End Class
