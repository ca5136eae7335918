''' <summary>
''' The shipped scenario loads the way the main menu loads it (scenarios/ + LoadGameNow) with its
''' regimes, units and event; after a round Blue's town has produced infantry for Blue's HQ. A
''' login event's command 7 (ExecLoad) loads it from scenarios/ in the middle of another game.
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

    <Fact>
    Public Sub LoginEventWithCommand7LoadsTheNamedScenarioWhichThenStarts()
        Dim d As GameClass = NewGame()
        d.Data.RuleVar(839) = 1
        d.Data.Round = 0
        ' EXEC ExecLoad("Small Front.dc4"), run when a regime logs in (check mode 4).
        Dim e As Integer = MessageScreensTests.AddExecEvent(d, 7)
        With d.Data.EventObj(e)
            .CheckMode = 4
            .CommandList(0).DataString = "Small Front.dc4"
        End With
        d.Data.serialize(d.AppPath & "scenarios/execload32.dc4")
        d.HandyFunctionsObj.ZipFile(d.AppPath & "scenarios/execload32.dc4")
        Dim f As Form1 = EventsAndScreensTests.SetupOf("execload32.dc4")
        Dim g As GameClass = DrawMod.TGame
        IO.File.Delete(g.AppPath & "scenarios/execload32.dc4")
        Dim x0 As Integer = (g.ScreenWidth - 1024) \ 2, y0 As Integer = (g.ScreenHeight - 768) \ 2
        ScreenTests.Click(f, x0 + 860, y0 + 735) ' START
        ScreenTests.Click(f, x0 + 450, y0 + 727) ' LOGIN
        ScreenTests.Click(f, x0 + 505, y0 + 727) ' START TURN: the event's scenario is loaded
        Assert.Equal("Small Front", g.Data.Name)
        ScreenTests.Click(f, x0 + 450, y0 + 727) ' LOGIN
        ScreenTests.Click(f, x0 + 505, y0 + 727) ' START TURN
        Assert.IsType(Of PlayScreenClass2)(f.Screeny)
    End Sub
End Class
