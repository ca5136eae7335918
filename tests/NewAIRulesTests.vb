''' <summary>
''' NewAIClass's area rules on small hand-made area sets: folding area groups together and drawing
''' a random neighbour area. AITests plays a whole NewAIClass turn.
''' </summary>
Public Class NewAIRulesTests
    ''' <summary>A NewAIClass of a new 8 x 8 game with areas 1 to n centred on the given hexes, no borders, each area in a group of its own.</summary>
    Private Function NewAreas(ByVal g As GameClass, ByVal ParamArray centres As Integer()) As NewAIClass
        Dim ai As New NewAIClass(g)
        Dim n As Integer = centres.Length \ 2
        ai.AreaCount = n
        ReDim ai.AreaCenter(n), ai.AreaGroup(n), ai.AreaBorder(n, n), ai.AreaNarrowBorder(n, n), ai.AreaBroadBorder(n, n)
        For a As Integer = 1 To n
            ai.AreaCenter(a).x = centres(2 * a - 2)
            ai.AreaCenter(a).y = centres(2 * a - 1)
            ai.AreaCenter(a).onmap = True
            ai.AreaGroup(a) = a
        Next
        ai.AreaGroupCount = n
        ai.LogCounter = -1
        Return ai
    End Function

    ''' <summary>
    ''' Four areas in four groups, area 1 bordering only area 3 and area 2 only area 4: the merge
    ''' folds group 3 into 1 and group 4 into 2, leaving two groups that do not border.
    ''' </summary>
    <Fact>
    Public Sub MergeAreaGroupsFoldsOnlyBorderingGroups()
        Dim ai As NewAIClass = NewAreas(NewGame(), 1, 1, 1, 6, 3, 1, 3, 6)
        ai.AreaNarrowBorder(1, 3) = 1 : ai.AreaNarrowBorder(3, 1) = 1
        ai.AreaNarrowBorder(2, 4) = 1 : ai.AreaNarrowBorder(4, 2) = 1
        ai.MergeAreaGroups()
        Assert.Equal(2, ai.AreaGroupCount)
        Assert.Equal({1, 2, 1, 2}, {ai.AreaGroup(1), ai.AreaGroup(2), ai.AreaGroup(3), ai.AreaGroup(4)})
    End Sub

    ''' <summary>
    ''' Area 1 borders area 2, held by a sleeping ally, and area 3, held by the enemy: the sleeping
    ''' ally's area is never drawn, so the enemy's is the only pick.
    ''' </summary>
    <Fact>
    Public Sub RandomAreaNeighbourSkipsSleepingAlly()
        Dim g As GameClass = NewGame()
        g.Data.AddRegime()
        g.Data.RegimeObj(2).People = 0
        g.Data.RegimeObj(2).Sleep = True
        g.Data.RegimeObj(0).RegimeRel(2) = 2
        g.Data.RegimeObj(2).RegimeRel(0) = 2
        g.Data.MapObj(0).HexObj(2, 2).Regime = 2
        Dim ai As NewAIClass = NewAreas(g, 1, 1, 2, 2, 6, 6)
        ai.AreaBorder(1, 2) = 1
        ai.AreaBorder(1, 3) = 1
        For i As Integer = 1 To 20
            Assert.Equal(3, ai.GetRandomAreaNeighbour(1))
        Next
    End Sub
End Class
