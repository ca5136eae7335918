''' <summary>
''' One AI turn of each AI (Data.UseAI 1: NewAIClass, 2: DC2AIClass) on a 12 x 10 map split
''' between two regimes at war, regime 0 played by the AI: its units must move or attack.
''' </summary>
Public Class AITests
    Private Function NewGame(ByVal useAI As Integer) As GameClass
        Dim g As New GameClass()
        g.Data = New DataClass(12, 10, True)
        g.Data.UseAI = useAI
        g.Data.AddSFType()
        g.Data.AddRegime()
        g.Data.AddRegime()
        g.Data.RegimeObj(0).RegimeRel(1) = 0
        g.Data.RegimeObj(1).RegimeRel(0) = 0
        g.Data.RegimeObj(0).AI = True
        g.Data.AddPeople()
        g.Data.RegimeObj(0).People = 0
        g.Data.RegimeObj(1).People = 0
        g.Data.RegimeObj(0).AIConservative = 1
        g.Data.RegimeObj(1).AIConservative = 1
        With g.Data.SFTypeObj(0)
            .MoveType = 0
            .PowerPts = 10
            .AttackPower(0) = 40
            .AttackPowerDef(0) = 40
            .HitPoints(0) = 40
            .HitPointsDef(0) = 40
            .Attacks = 1
            .KillPercent = 50
            .RetreatPercent = 30
        End With
        For mt As Integer = 0 To g.Data.LandscapeTypeObj(0).MoveCost.GetUpperBound(0)
            g.Data.LandscapeTypeObj(0).MoveCost(mt) = 10
        Next
        g.Data.AddLocType()
        g.Data.LocTypeObj(0).isSupplySource = True
        For x As Integer = 0 To 12
            For y As Integer = 0 To 10
                g.Data.MapObj(0).HexObj(x, y).Regime = If(x < 6, 0, 1)
            Next
        Next
        AddSupplySource(g, 1, 5)
        AddSupplySource(g, 11, 5)
        g.Data.Round = 1
        g.Data.Turn = 0
        Return g
    End Function

    Private Sub AddSupplySource(ByVal g As GameClass, ByVal x As Integer, ByVal y As Integer)
        g.Data.AddLoc(x, y, 0)
        g.Data.LocObj(g.Data.LocCounter).Type = 0
        g.Data.MapObj(0).HexObj(x, y).Location = g.Data.LocCounter
        g.Data.MapObj(0).HexObj(x, y).VP = 10
    End Sub

    Private Function AddTroops(ByVal g As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal reg As Integer, ByVal qty As Integer) As Integer
        Dim u As Integer = g.Data.AddUnit(x, y, 0)
        g.Data.UnitObj(u).Regime = reg
        g.Data.UnitObj(u).Name = "Unit " & u
        g.Data.UnitObj(u).SupplyConsume = 100
        Dim sf As Integer = g.Data.AddSF(u)
        g.Data.SFObj(sf).Type = 0
        g.Data.SFObj(sf).People = 0
        g.Data.SFObj(sf).MoveType = -1
        g.Data.SFObj(sf).Qty = qty
        g.Data.SFObj(sf).Rdn = 100
        g.Data.SFObj(sf).Mor = 100
        g.Data.SFObj(sf).Ap = 100
        Return u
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

    <Fact>
    Public Sub NewAIPlaysATurn()
        Dim g As GameClass = NewGame(1)
        Assert.True(RunTurnAndCheck(g, Sub()
                                            g.NewAIObj.InitAI()
                                            g.NewAIObj.ExecuteAI()
                                        End Sub))
        Assert.False(g.AIRunning)
    End Sub

    <Fact>
    Public Sub DC2AIPlaysATurn()
        Dim g As GameClass = NewGame(2)
        g.DC2AIObj = New DC2AIClass(g)
        Assert.True(RunTurnAndCheck(g, Sub() g.DC2AIObj.ExecuteAI()))
        Assert.True(g.DC2AIObj.FrontList.Counter > -1)
    End Sub
End Class
