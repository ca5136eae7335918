''' <summary>
''' Combat, end of turn, event commands and the PDF writer on a small two-regime scenario.
''' </summary>
Public Class RulesTests
    Private Function NewGame() As GameClass
        Dim g As New GameClass()
        g.Data = New DataClass(8, 8, True)
        g.Data.AddPeople()
        g.Data.AddSFType()
        g.Data.AddRegime()
        g.Data.AddRegime()
        g.Data.RegimeObj(0).RegimeRel(1) = 0
        g.Data.RegimeObj(1).RegimeRel(0) = 0
        g.Data.RegimeObj(0).People = 0
        g.Data.RegimeObj(1).People = 0
        With g.Data.SFTypeObj(0)
            .AttackPower(0) = 40
            .AttackPowerDef(0) = 40
            .HitPoints(0) = 40
            .HitPointsDef(0) = 40
            .Attacks = 1
            .KillPercent = 50
            .RetreatPercent = 30
        End With
        For x As Integer = 0 To 8
            For y As Integer = 0 To 8
                g.Data.MapObj(0).HexObj(x, y).Regime = If(x < 4, 0, 1)
            Next
        Next
        g.Data.Round = 1
        g.Data.Turn = 0
        Return g
    End Function

    Private Function AddTroops(ByVal g As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal reg As Integer, ByVal qty As Integer) As Integer
        Dim u As Integer = g.Data.AddUnit(x, y, 0)
        g.Data.UnitObj(u).Regime = reg
        Dim sf As Integer = g.Data.AddSF(u)
        g.Data.SFObj(sf).Type = 0
        g.Data.SFObj(sf).Qty = qty
        g.Data.SFObj(sf).Rdn = 100
        g.Data.SFObj(sf).Mor = 100
        g.Data.SFObj(sf).Ap = 100
        Return u
    End Function

    <Fact>
    Public Sub AttackResolvesWithLossesOnBothSides()
        Dim g As GameClass = NewGame()
        Dim att As Integer = AddTroops(g, 3, 3, 0, 40)
        Dim def As Integer = AddTroops(g, 4, 3, 1, 40)
        g.EditObj.TempUnitList = New UnitList
        g.EditObj.TempUnitList.add(att)
        g.TempCombat = New CombatClass(g, False)
        Dim target As New Coordinate(4, 3)
        Dim res As OrderResult = g.TempCombat.Init(target, 1, g.EditObj.TempUnitList, 2, False, False)
        Assert.True(res.OK)
        g.TempCombat.DoBattle()
        Assert.True(g.TempCombat.BattleEnded > 0)
        Dim lost(1) As Integer
        For i As Integer = 0 To g.TempCombat.ICounter
            If g.TempCombat.IList(i).IKilled > 0 Or g.TempCombat.IList(i).ICapitulate Then lost(g.TempCombat.IList(i).IAttacker) += 1
        Next
        Assert.True(lost(0) > 0 And lost(1) > 0)
        g.TempCombat.EndBattle()
        Dim qty(1) As Integer
        For u As Integer = 0 To g.Data.UnitCounter
            For s As Integer = 0 To g.Data.UnitObj(u).SFCount
                qty(g.Data.UnitObj(u).Regime) += g.Data.SFObj(g.Data.UnitObj(u).SFList(s)).Qty
            Next
        Next
        Assert.Equal(40 - lost(0), qty(1))
        Assert.Equal(40 - lost(1), qty(0))
    End Sub

    <Fact>
    Public Sub EndTurnPassesToNextRegimeAndThenNextRound()
        Dim g As GameClass = NewGame()
        g.ProcessingObj.EndTurn()
        Assert.Equal(1, g.Data.Turn)
        Assert.Equal(1, g.Data.Round)
        g.ProcessingObj.EndTurn()
        Assert.Equal(0, g.Data.Turn)
        Assert.Equal(2, g.Data.Round)
    End Sub

    <Fact>
    Public Sub ExecCommandsChangeTheGame()
        Dim g As GameClass = NewGame()
        g.EventRelatedObj.ExecAreaSet(2, 7, -1, 0, "")
        Assert.Equal(7, g.Data.MapObj(0).HexObj(5, 5).AreaCode(2))
        g.EventRelatedObj.ExecSetRecon(2, 2, 1, 77, "")
        Assert.Equal(77, g.Data.MapObj(0).HexObj(2, 2).ReconPts(1))
        g.EventRelatedObj.ExecChangeDate(16, 12, 1944, 0, "")
        Assert.Equal(New Date(1944, 12, 16), g.Data.StartData)
    End Sub

    <Fact>
    Public Sub ExecWritePdfWritesAFile()
        Dim g As GameClass = NewGame()
        IO.Directory.CreateDirectory(g.AppPath & "documentation")
        Dim fn As String = g.AppPath & "documentation/rulestest.pdf"
        If IO.File.Exists(fn) Then IO.File.Delete(fn)
        g.EventRelatedObj.ExecWritePDF("", "rulestest", "Report", 0, "")
        Assert.True(IO.File.Exists(fn))
        Assert.Equal("%PDF", IO.File.ReadAllText(fn).Substring(0, 4))
    End Sub
End Class
