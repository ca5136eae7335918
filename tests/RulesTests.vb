''' <summary>
''' The end of a round on the small two-regime test scenario.
''' </summary>
Public Class RulesTests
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
