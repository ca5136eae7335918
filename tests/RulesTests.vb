''' <summary>
''' Combat and the end of a round on the small two-regime test scenario.
''' </summary>
Public Class RulesTests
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
    Public Sub ATroopTypeAddedInTheEditorGetsItsStatisticsRowWhenTheRoundTurns()
        Dim g As GameClass = NewGame()
        g.Data.Round = 0 ' the editor, after the regimes were made
        g.Data.AddSFType()
        g.Data.Round = 1
        g.ProcessingObj.EndTurn()
        g.ProcessingObj.EndTurn()
        Assert.Equal(g.Data.SFTypeCounter, g.Data.RegimeObj(1).SKills.GetUpperBound(0))
    End Sub
End Class
