''' <summary>
''' The editor and SF screen windows' main actions, driven through their own HandleMouseClick
''' (window coordinates of their buttons and list rows) on a small scenario.
''' </summary>
Public Class EditorWindowsTests
    ''' <summary>Two regimes with one people and one troop type on an 8 x 8 map, not started.</summary>
    Private Function NewGame() As GameClass
        Dim g As New GameClass()
        g.Data = New DataClass(8, 8, True)
        g.Data.AddPeople()
        g.Data.AddRegime()
        g.Data.AddRegime()
        g.Data.AddSFType()
        Return g
    End Function

    <Fact>
    Public Sub RegimePanelAddsARegimeAndSwitchesItsAI()
        Dim g As GameClass = NewGame()
        Dim w As New SimpleEditRegimeWindowClass(g)
        w.HandleMouseClick(500, 50, 1) ' Add
        Assert.Equal(2, g.Data.RegimeCounter)
        Dim was As Boolean = g.Data.RegimeObj(2).AI
        w.HandleMouseClick(500, 158, 1) ' AI / human of the added, selected regime
        Assert.Equal(Not was, g.Data.RegimeObj(2).AI)
    End Sub

    <Fact>
    Public Sub UnitPanelRaisesAUnitOnTheSelectedHexAndGivesItToTheNextRegime()
        Dim g As GameClass = NewGame()
        g.Data.Round = 1 ' a started scenario, as the editor opens it from the setup screen
        g.Data.MapObj(0).HexObj(2, 2).Regime = 0
        g.SelectX = 2
        g.SelectY = 2
        Dim w As New SimpleEditUnitWindowClass(g)
        w.HandleMouseClick(900, 40, 1) ' New unit
        Assert.Equal(0, g.Data.UnitCounter)
        Assert.Equal(0, g.EditObj.UnitSelected)
        Assert.Equal(0, g.Data.UnitObj(0).Regime)
        Assert.Equal(0, g.Data.MapObj(0).HexObj(2, 2).UnitList(0))
        w.HandleMouseClick(900, 176, 1) ' Next regime
        Assert.Equal(1, g.Data.UnitObj(0).Regime)
    End Sub

    <Fact>
    Public Sub TableRecordViewFollowsTheDownArrowAndRemovesTheShownRow()
        Dim g As GameClass = NewGame()
        g.Data.AddStringList()
        With g.Data.StringListObj(0)
            .Editable = True
            .AddCol(0, "Name")
            .AddCol(1, "Size")
            .AddRowWithData("First", "1")
            .AddRowWithData("Second", "2")
        End With
        Dim w As New SimpleEditTableWindowClass(g)
        Dim x0 As Integer = (g.ScreenWidth - 1024) \ 2, y As Integer = 460 + CInt((g.ScreenHeight - 768) * 0.66) + 17
        Dim table As New Rectangle(10, 72, 600, 64)
        w.HandleMouseClick(x0 + 400, y, 1) ' => Records
        w.HandleKeyPress(40) ' down to the second record
        Dim byKey As New Bitmap(w.Paint())
        w.HandleMouseClick(x0 + 70, y, 1) ' <
        w.HandleMouseClick(x0 + 250, y, 1) ' >, the second record again
        Assert.Equal(0, MessageScreensTests.DifferingPixels(byKey, w.Paint(), table))
        w.HandleMouseClick(x0 + 740, y, 1) ' Remove row, the record shown
        Assert.Equal(0, g.Data.StringListObj(0).Length)
        Assert.Equal("First", g.Data.StringListObj(0).Data(0, 0))
    End Sub

    <Fact>
    Public Sub ResearchWindowBuysTheClickedField()
        Dim g As GameClass = NewGame()
        g.Data.RegimeObj(0).People = 0
        g.Data.Round = 1
        g.Data.Turn = 0
        g.Data.AddResearch()
        g.Data.ResearchObj(0).PointCost(0) = 30
        g.Data.RegimeObj(0).ResPts = 50
        Dim w As New PlayResearchWindowClass(g, True)
        w.HandleMouseClick(30, 74, 1) ' first field that can be researched
        w.HandleMouseClick(40, 690, 1) ' Research
        Assert.True(g.Data.RegimeObj(0).ResField(0))
        Assert.Equal(20, g.Data.RegimeObj(0).ResPts)
        Dim r As WindowReturnClass = w.HandleMouseClick(900, 730, 1) ' Close
        Assert.Equal(3, r.CommandType(0))
    End Sub
End Class
