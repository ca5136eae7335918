''' <summary>
''' One AI turn of NewAIClass (Data.UseAI 1) on a 12 x 10 map split between two regimes at war,
''' regime 0 played by the AI: its units must move or attack. DC2AITests plays DC2AIClass's turn.
''' </summary>
Public Class AITests
    ''' <summary>The 12 x 10 test map halved between the regimes, regime 0 played by the given AI, each with a supply source.</summary>
    Private Function NewAIGame(ByVal useAI As Integer) As GameClass
        Dim g As GameClass = NewGame(12, 10, 6)
        g.Data.UseAI = useAI
        g.Data.RegimeObj(0).AI = True
        g.Data.RegimeObj(0).AIConservative = 1
        g.Data.RegimeObj(1).AIConservative = 1
        g.Data.SFTypeObj(0).PowerPts = 10
        g.Data.AddLocType()
        g.Data.LocTypeObj(0).isSupplySource = True
        For Each x As Integer In {1, 11}
            g.Data.AddLoc(x, 5, 0)
            g.Data.LocObj(g.Data.LocCounter).Type = 0
            g.Data.MapObj(0).HexObj(x, 5).Location = g.Data.LocCounter
            g.Data.MapObj(0).HexObj(x, 5).VP = 10
        Next
        Return g
    End Function

    ''' <summary>Strong AI units at the border, one in the rear, a weak enemy across; true when any AI unit moved, attacked or spent AP.</summary>
    Private Function RunTurnAndCheck(ByVal g As GameClass, ByVal run As Action) As Boolean
        Dim mine As New List(Of Integer) From {AddTroops(g, 5, 4, 0, 60), AddTroops(g, 5, 5, 0, 60), AddTroops(g, 2, 5, 0, 40)}
        AddTroops(g, 6, 4, 1, 10)
        AddTroops(g, 8, 6, 1, 10)
        Dim before As New Dictionary(Of Integer, String)
        For Each u As Integer In mine
            before(u) = g.Data.UnitObj(u).X & "," & g.Data.UnitObj(u).Y & "," & g.HandyFunctionsObj.GetLowestAp(u)
        Next
        run()
        For Each u As Integer In mine
            With g.Data.UnitObj(u)
                If .DidMove Or .DidAttack Or before(u) <> .X & "," & .Y & "," & g.HandyFunctionsObj.GetLowestAp(u) Then Return True
            End With
        Next
        Return False
    End Function

    ''' <summary>The game loop plays the AI regime's turn on the AI thread, watched on the history screen, which replays it and hands back to the loop.</summary>
    <Fact>
    Public Sub GameLoopPlaysTheAITurnOnTheHistoryScreenAndHandsBack()
        Dim g As GameClass = NewAIGame(1)
        g.FormRef = New Form1()
        Dim res As ScreenReturnClass = Nothing
        Assert.True(RunTurnAndCheck(g, Sub()
                                            res = New GameLoopScreenClass(g, g.FormRef).HandleTimer()
                                            Assert.Equal(6, res.NewScreen)
                                            Dim his As New HistoryScreenClass(g)
                                            For i As Integer = 0 To 600
                                                res = his.HandleTimer()
                                                If res.NewScreen > 0 Then Exit For
                                                Threading.Thread.Sleep(50)
                                            Next
                                        End Sub))
        Assert.Equal(4, res.NewScreen)
        Assert.True(g.HandyFunctionsObj.GetRegimeHistoryTotSteps(1) > 0)
    End Sub

    ''' <summary>An HQ unit of the regime at x, y for a new historical unit of the given type (2 corps, 6 army); returns its number.</summary>
    Private Function AddHQ(ByVal g As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal type As Integer) As Integer
        g.Data.AddHistoricalUnit()
        g.Data.HistoricalUnitObj(g.Data.HistoricalUnitCounter).Type = type
        Dim u As Integer = AddTroops(g, x, y, 0, 20)
        g.Data.UnitObj(u).IsHQ = True
        g.Data.UnitObj(u).Historical = g.Data.HistoricalUnitCounter
        Return u
    End Function

    ''' <summary>
    ''' The AI's second turn keeps the groups of its first; a corps HQ that arrived since founds a group
    ''' of its own, and a group whose own HQ has gone aboard is planned without it.
    ''' </summary>
    <Fact>
    Public Sub SecondAITurnTakesANewHQAndOneAboard()
        Dim g As GameClass = NewAIGame(1)
        Dim mine As New List(Of Integer) From {AddTroops(g, 5, 4, 0, 60), AddTroops(g, 5, 5, 0, 60), AddTroops(g, 2, 5, 0, 40)}
        AddTroops(g, 6, 4, 1, 10)
        AddTroops(g, 8, 6, 1, 10)
        Dim army As Integer = AddHQ(g, 3, 5, 6)
        Dim corps As Integer = AddTroops(g, 2, 5, 0, 10)
        g.Data.UnitObj(corps).IsHQ = True
        g.NewAIObj.InitAI()
        Assert.True(g.Data.RegimeObj(0).AIGroupCounter > 0)

        ' Round 2, supply distances measured (RuleVar 887 at 0): the corps HQ boards a unit of its
        ' group, one unit of that group answers to the army HQ again, and a new corps HQ arrives.
        g.Data.Round = 2
        g.Data.RuleVar(887) = 0
        g.ProcessingObj.LoadUnit(corps, mine(2))
        g.Data.UnitObj(mine(0)).HQ = army
        Dim newHQ As Integer = AddHQ(g, 1, 4, 2)
        g.NewAIObj.InitAI()
        Assert.NotEqual(-1, g.Data.UnitObj(newHQ).AIGroup)
    End Sub

    ''' <summary>
    ''' An AI turn with units in the map's corners: the AI reads a matrix at a neighbour off the map
    ''' before it tests onmap (If c.onmap And m(c.x, c.y) ...), so that neighbour must index the map.
    ''' </summary>
    <Fact>
    Public Sub AITurnRunsWithUnitsInTheMapsCorners()
        Dim g As GameClass = NewAIGame(1)
        AddTroops(g, 0, 0, 0, 60)
        AddTroops(g, 0, 9, 0, 60)
        AddTroops(g, 5, 4, 0, 60)
        AddTroops(g, 11, 0, 1, 10)
        AddTroops(g, 11, 9, 1, 10)
        AddTroops(g, 6, 4, 1, 10)
        g.NewAIObj.InitAI()
    End Sub
End Class
