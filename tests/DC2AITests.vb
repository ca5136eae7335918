''' <summary>
''' The DC2 AI's theater kinds: on a 12 x 10 map split between two regimes at war, regime 0
''' (played by DC2AIClass) has land units at the border, an HQ, an engineer, an air unit and an
''' air transport; one AI turn moves each of the last four by its own theater routine, and
''' attacks where that scores better than making no move; an engineer with EP bridges the broken
''' bridge it is sent to, and a bridge over an upgradable road upgrades the road; an HQ is not sent onto a hex held by an enemy unit. A turn also runs on
''' a looping map whose front window wraps over the edge, and with an attacker of no readiness.
''' </summary>
Public Class DC2AITests
    ''' <summary>A unit of regime 0 at x, y of a new troop type of theater theater (0 land, 2 air); returns its number.</summary>
    Private Function AddKind(ByVal g As GameClass, ByVal x As Integer, ByVal y As Integer, ByVal theater As Integer) As Integer
        g.Data.AddSFType(True)
        g.Data.SFTypeObj(g.Data.SFTypeCounter).Theater = theater
        g.Data.SFTypeObj(g.Data.SFTypeCounter).PowerPts = 10
        Dim u As Integer = AddTroops(g, x, y, 0, 5)
        g.Data.SFObj(g.Data.UnitObj(u).SFList(0)).Type = g.Data.SFTypeCounter
        Return u
    End Function

    ''' <summary>A width x 10 map split at column border, DC2AIClass playing regime 0, whose supply source (VP 10) is at sourceX, 5.</summary>
    Private Function DC2AIGame(ByVal width As Integer, ByVal border As Integer, ByVal sourceX As Integer) As GameClass
        Dim g As GameClass = NewGame(width, 10, border)
        g.Data.UseAI = 2
        g.Data.RegimeObj(0).AI = True
        g.Data.AddLocType()
        g.Data.LocTypeObj(0).isSupplySource = True
        g.Data.AddLoc(sourceX, 5, 0)
        g.Data.LocObj(0).Type = 0
        g.Data.MapObj(0).HexObj(sourceX, 5).Location = 0
        g.Data.MapObj(0).HexObj(sourceX, 5).VP = 10
        Return g
    End Function

    <Fact>
    Public Sub AITurnMovesAirEngineerAndHQByTheirOwnTheaters()
        Dim g As GameClass = NewGame(12, 10, 6)
        g.Data.UseAI = 2
        g.Data.RegimeObj(0).AI = True
        g.Data.SFTypeObj(0).PowerPts = 10
        g.Data.AddLocType()
        g.Data.LocTypeObj(0).isSupplySource = True
        g.Data.AddLocType()
        g.Data.LocTypeObj(1).IsAirfield = True
        For Each l As Integer() In {New Integer() {1, 5, 0}, New Integer() {11, 5, 0}, New Integer() {3, 3, 1}}
            g.Data.AddLoc(l(0), l(1), 0)
            g.Data.LocObj(g.Data.LocCounter).Type = l(2)
            g.Data.MapObj(0).HexObj(l(0), l(1)).Location = g.Data.LocCounter
            g.Data.MapObj(0).HexObj(l(0), l(1)).VP = If(l(2) = 0, 10, 0)
        Next
        ' A road over a river without a bridge on the front line.
        g.Data.MapObj(0).HexObj(5, 7).RoadType(1) = 0
        g.Data.MapObj(0).HexObj(5, 7).RiverType(1) = 0
        Dim attacker As Integer = AddTroops(g, 5, 4, 0, 60)
        AddTroops(g, 5, 5, 0, 60)
        Dim hq As Integer = AddTroops(g, 2, 2, 0, 5)
        g.Data.UnitObj(hq).IsHQ = True
        ' An enemy-held hex with VP next to the HQ, where no enemy is near: SetOrgMove's best score.
        g.Data.MapObj(0).HexObj(1, 2).Regime = 1
        g.Data.MapObj(0).HexObj(1, 2).VP = 5
        g.Data.SFObj(g.Data.UnitObj(hq).SFList(0)).Ap = 40
        Dim engineer As Integer = AddKind(g, 2, 8, 0)
        g.Data.SFTypeObj(g.Data.SFTypeCounter).AIRoleScore(5) = 100
        Dim air As Integer = AddKind(g, 1, 1, 2)
        Dim transport As Integer = AddKind(g, 0, 7, 2)
        g.Data.SFTypeObj(g.Data.SFTypeCounter).CarryCap = 100
        ' Added last, so the unit numbers above stay when the attack destroys it.
        AddTroops(g, 6, 4, 1, 10)

        g.DC2AIObj.ExecuteAI()

        Assert.Equal("5,7", g.Data.UnitObj(engineer).X & "," & g.Data.UnitObj(engineer).Y)
        Assert.Equal("3,3", g.Data.UnitObj(air).X & "," & g.Data.UnitObj(air).Y)
        Assert.Equal("3,3", g.Data.UnitObj(transport).X & "," & g.Data.UnitObj(transport).Y)
        ' The HQ neither ends on nor passes through the enemy hex.
        Assert.Equal("1,5", g.Data.UnitObj(hq).X & "," & g.Data.UnitObj(hq).Y)
        Assert.Equal(1, g.Data.MapObj(0).HexObj(1, 2).Regime)
        ' The attack on 6,4 scores below 0 but above the same front making no move.
        Assert.True(g.Data.UnitObj(attacker).DidAttack)
    End Sub

    <Fact>
    Public Sub DC2AIEngineerBuildsTheBrokenBridgeItWasSentTo()
        Dim g As GameClass = DC2AIGame(12, 6, 1)
        g.Data.MapObj(0).HexObj(5, 7).RoadType(1) = 0
        g.Data.MapObj(0).HexObj(5, 7).RiverType(1) = 0
        g.Data.RuleVar(503) = 0 ' engineers may build
        AddTroops(g, 5, 4, 0, 60)
        AddTroops(g, 6, 4, 1, 10)
        Dim engineer As Integer = AddKind(g, 2, 8, 0)
        g.Data.SFTypeObj(g.Data.SFTypeCounter).AIRoleScore(5) = 100
        g.Data.SFObj(g.Data.UnitObj(engineer).SFList(0)).EP = 20

        g.DC2AIObj.ExecuteAI()

        Assert.True(g.Data.MapObj(0).HexObj(5, 7).Bridge(1))
    End Sub

    ''' <summary>
    ''' Bridging a river edge that carries a road of the upgradable type (RuleVar 821) also upgrades
    ''' the road (to RuleVar 820); the bridge cost covers it.
    ''' </summary>
    <Fact>
    Public Sub ABridgeOverAnUpgradableRoadUpgradesTheRoad()
        Dim g As GameClass = NewGame()
        g.Data.AddRoadType()
        g.Data.RuleVar(820) = 1
        g.Data.RuleVar(821) = 0
        g.Data.RegimeObj(0).RegimeSlot(0) = 100
        g.Data.RuleVar(825) = 10
        g.Data.RuleVar(823) = 5
        ' A road over a river between 2,3 and 2,4 (facing 3 is south, 0 north).
        g.Data.MapObj(0).HexObj(2, 3).RoadType(3) = 0
        g.Data.MapObj(0).HexObj(2, 3).RiverType(3) = 0
        g.Data.MapObj(0).HexObj(2, 4).RoadType(0) = 0
        g.Data.MapObj(0).HexObj(2, 4).RiverType(0) = 0
        Dim engineer As Integer = AddTroops(g, 2, 3, 0, 10)
        g.Data.SFObj(g.Data.UnitObj(engineer).SFList(0)).EP = 20
        g.ProcessingObj.BuildInfra(engineer, 2, 3, 0, 3)
        Assert.True(g.Data.MapObj(0).HexObj(2, 3).Bridge(3))
        Assert.Equal(1, g.Data.MapObj(0).HexObj(2, 3).RoadType(3))
        Assert.Equal(1, g.Data.MapObj(0).HexObj(2, 4).RoadType(0))
        Assert.Equal(90, g.Data.RegimeObj(0).RegimeSlot(0)) ' the bridge only
    End Sub

    <Fact>
    Public Sub DC2AIDoesNotSendItsHQOntoAnEnemyUnit()
        Dim g As GameClass = NewGame(12, 10, 6)
        g.Data.UseAI = 2
        g.Data.RegimeObj(0).AI = True
        Dim hq As Integer = AddTroops(g, 3, 4, 0, 5)
        g.Data.UnitObj(hq).IsHQ = True
        ' A weak enemy unit in the HQ's reach, on the hex SetOrgMove would score best (no distance penalty).
        AddTroops(g, 6, 4, 1, 1)

        g.DC2AIObj.ExecuteAI()

        ' Sent onto 6,4 it would stop next to it.
        Assert.True(g.HandyFunctionsObj.Distance(g.Data.UnitObj(hq).X, g.Data.UnitObj(hq).Y, 0, 6, 4, 0) > 1)
    End Sub

    <Fact>
    Public Sub DC2AITurnRunsOnALoopingMapWhereTheFrontWindowWraps()
        ' 60 columns: a front at columns 1 to 4 gets a window from column 42 over the right edge
        ' to column 22.
        Dim g As GameClass = DC2AIGame(59, 3, 0)
        g.Data.MapObj(0).MapLoop = True
        g.Data.MapObj(0).HexObj(2, 4).RoadType(1) = 0
        Dim unit As Integer = AddTroops(g, 2, 4, 0, 60)
        AddTroops(g, 2, 5, 0, 60)
        AddTroops(g, 4, 4, 1, 10)

        g.DC2AIObj.ExecuteAI()

        Assert.True(g.Data.UnitObj(unit).X > -1)
    End Sub

    <Fact>
    Public Sub DC2AIRanksAnAttackerWithNoReadiness()
        Dim g As GameClass = DC2AIGame(12, 6, 1)
        Dim tired As Integer = AddTroops(g, 5, 4, 0, 60)
        g.Data.SFObj(g.Data.UnitObj(tired).SFList(0)).Rdn = 0
        AddTroops(g, 5, 5, 0, 60)
        AddTroops(g, 6, 4, 1, 10)

        g.DC2AIObj.ExecuteAI()

        Assert.Equal(0, g.Data.UnitObj(tired).Regime)
    End Sub
End Class
