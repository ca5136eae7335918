Imports System.Reflection

''' <summary>
''' Action cards played from the cards tab and the rules of a battle (report, retreats, the hex's
''' battle counters, conquest, rivers, direct fire) on the small two-regime test scenario.
''' </summary>
Public Class CombatRulesTests
    ''' <summary>Clicks the sub-part of win whose id is kept in its private field idField.</summary>
    Private Shared Function ClickPart(ByVal win As WindowClass, ByVal idField As String) As WindowReturnClass
        ' Sub-part ids are kept only in private fields, so reflection reads the id by field name.
        Dim id As Integer = CInt(win.GetType().GetField(idField, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(win))
        ' SubpartNr turns the id into the index used by the SubPartX and SubPartY arrays.
        Dim n As Integer = win.SubpartNr(id)
        ' Clicking 2 pixels inside the part's top-left corner hits it whatever its size.
        Return win.HandleMouseClick(win.SubPartX(n) + 2, win.SubPartY(n) + 2, 1)
    End Function

    ''' <summary>A battle of att on the hex at x, y, initialised but not fought.</summary>
    Private Shared Function NewBattle(ByVal g As GameClass, ByVal att As Integer, ByVal x As Integer, ByVal y As Integer) As CombatClass
        ' A fresh list holds only the attacker, so no earlier selection joins the battle.
        g.EditObj.TempUnitList = New UnitList
        g.EditObj.TempUnitList.add(att)
        g.TempCombat = New CombatClass(g, False)
        ' Init must report OK, otherwise the tests would fight a battle that was never set up.
        Assert.True(g.TempCombat.Init(New Coordinate(x, y), 1, g.EditObj.TempUnitList, 2, False, False).OK)
        Return g.TempCombat
    End Function

    <Fact>
    Public Sub HexCardFromTheHandIsPlayedOnTheChosenHexPaidAndLeavesTheHand()
        Dim g As GameClass = NewGame()
        DrawMod.TGame = g
        g.FormRef = New Form1()
        g.Data.AddActionCard() ' 0 Rally
        g.Data.AddActionCard() ' 1 Strike, on a marked hex
        g.Data.ActionCardObj(1).AreaSlot = 0
        g.Data.ActionCardObj(1).AreaValue = 1
        g.Data.ActionCardObj(1).PPCost = 5
        g.Data.MapObj(0).HexObj(5, 2).AreaCode(0) = 1
        g.Data.RegimeObj(0).AddActionCard(1)
        g.Data.RegimeObj(0).AddActionCard(0)
        g.Data.RegimeObj(0).ResPts = 20
        Dim tab As New TabCardsWindowClass2(g, Nothing, New Rectangle(0, 0, 1024, 600), New Rectangle(0, 0, 1024, 600))
        ' Mouse data 100 marks the first card in the hand; a second card shows as 101, as the
        ' two-card test checks.
        Dim r As Integer = Array.IndexOf(tab.MouseData, 100)
        tab.HandleMouseClick(tab.MouseRect(r).X + 2, tab.MouseRect(r).Y + 2, 1)
        Dim ret As WindowReturnClass = ClickPart(tab, "Info1Id")
        ' Playing a hex card gives command type 5, with PopupValue holding card 1, for the map
        ' selection that follows.
        Assert.Equal(5, ret.CommandType(0))
        Assert.Equal(1, g.EditObj.PopupValue)
        g.SelectX = 5 : g.SelectY = 2
        ' OK on the map selection plays the card on 5, 2. That hex's AreaCode(0) of 1 matches the
        ' card's AreaSlot 0 and AreaValue 1.
        ClickPart(New MapSelectWindowClass(g), "okid")
        ' 20 resource points less the PPCost of 5 leave 15.
        Assert.Equal(15, g.Data.RegimeObj(0).ResPts)
        Assert.Equal(0, g.Data.RegimeObj(0).ActionCardCounter)
        ' Strike has left the hand. ActionCardCounter 0 means a single card remains, and its first
        ' slot holds card 0 (Rally).
        Assert.Equal(0, g.Data.RegimeObj(0).ActionCard(0))
    End Sub

    <Fact>
    Public Sub CardsTabShowsACardOfCategorySix()
        Dim g As GameClass = NewGame()
        DrawMod.TGame = g
        g.Data.AddActionCard()
        g.Data.ActionCardObj(0).Category = 6
        g.Data.RegimeObj(0).AddActionCard(0)
        Dim tab As New TabCardsWindowClass2(g, Nothing, New Rectangle(0, 0, 1024, 600), New Rectangle(0, 0, 1024, 600))
        ' A category 6 card still gets a mouse area in the hand.
        Assert.Contains(100, tab.MouseData)
    End Sub

    <Fact>
    Public Sub CardPlayedFromTheTabThatDealsTwoCardsLeavesTheTabShowingBoth()
        Dim g As GameClass = NewGame()
        DrawMod.TGame = g
        g.FormRef = New Form1()
        g.Data.AddActionCard() ' 0, dealing two of card 1
        g.Data.AddActionCard() ' 1
        g.Data.AddEvent()
        Dim ev As EventClass = g.Data.EventObj(g.Data.EventCounter)
        ev.CommandCounter = 1
        ' CommandCounter 1 is the last index, so the list is sized for two command lines.
        ReDim ev.CommandList(1)
        EventsAndScreensTests.ExecLine(ev, 0, 34, "1", "0") ' ExecGiveActionCard: card 1 to regime 0
        EventsAndScreensTests.ExecLine(ev, 1, 34, "1", "0")
        g.Data.ActionCardObj(0).ExecuteEvent = g.Data.EventCounter
        g.Data.RegimeObj(0).AddActionCard(0)
        Dim tab As New TabCardsWindowClass2(g, Nothing, New Rectangle(0, 0, 1024, 600), New Rectangle(0, 0, 1024, 600))
        Dim r As Integer = Array.IndexOf(tab.MouseData, 100)
        tab.HandleMouseClick(tab.MouseRect(r).X + 2, tab.MouseRect(r).Y + 2, 1)
        ClickPart(tab, "Info1Id") ' PLAY CARD
        ' The played card 0 leaves the hand and the event's two lines each give card 1, so the
        ' counter's last index is 1.
        Assert.Equal(1, g.Data.RegimeObj(0).ActionCardCounter)
        Assert.Contains(101, tab.MouseData)
    End Sub

    <Fact>
    Public Sub CardTargetsAreTheMarkedUnitsAndTheHexesOfTheArea()
        Dim g As GameClass = NewGame()
        Dim u As Integer = AddTroops(g, 1, 1, 0, 10)
        g.Data.AddActionCard()
        g.Data.ActionCardObj(0).UnitSelect = True
        g.Data.RegimeObj(0).AddActionCard(0)
        g.ProcessingObj.PlayCardPreEvent(0, 0)
        ' Until a unit is marked TempUnitSelectable, no unit target is possible.
        Assert.False(g.HandyFunctionsObj.CardSelectUnitTestPossible(0))
        g.Data.UnitObj(u).TempUnitSelectable = True
        Assert.True(g.HandyFunctionsObj.CardSelectUnitTestPossible(0))
        Assert.False(g.HandyFunctionsObj.CardSelectHexTestPossible(0, 0, 1))
        g.Data.MapObj(0).HexObj(6, 6).AreaCode(0) = 1 ' a hex of the other regime
        Assert.True(g.HandyFunctionsObj.CardSelectHexTestPossible(0, 0, 1))
    End Sub

    <Fact>
    Public Sub CombatReportShowsTheStartingValuesOnceOverRedraws()
        Dim g As GameClass = NewGame()
        DrawMod.TGame = g
        AddTroops(g, 4, 3, 1, 40)
        NewBattle(g, AddTroops(g, 3, 3, 0, 40), 4, 3)
        Dim win As New CombatResultWindowClass2(g, 700)
        win.PopUpRefresh()
        ' After the refresh, the report holds starting readiness and morale of 100 for the troops
        ' of both sides.
        Assert.Equal(100, g.EditObj.StartRdn(1))
        Assert.Equal(100, g.EditObj.StartMor(0))
    End Sub

    <Fact>
    Public Sub AnAttackerThatWithdrawsHasRetreatedWhenTheBattleEnds()
        Dim g As GameClass = NewGame()
        DrawMod.TGame = g
        With g.Data.SFTypeObj(0) ' defenders that can't be hurt and make every hit a retreat
            .AttackPowerDef(0) = 100000
            .HitPointsDef(0) = 100000
            .KillPercent = 0
            .RetreatPercent = 100
        End With
        Dim att As Integer = AddTroops(g, 3, 3, 0, 40)
        AddTroops(g, 4, 3, 1, 40)
        Dim c As CombatClass = NewBattle(g, att, 4, 3)
        c.DoBattle()
        ' BattleEnded 2 is the attacker's withdrawal; the won attack below ends with 1.
        Assert.Equal(2, c.BattleEnded)
        Assert.Equal(1, c.UList(0).URetreatMode)
        Assert.Equal(1, c.UList(0).URetreated)
        Dim ana As New CombatAnalysis(g)
        ana.analyse(True, True)
        Assert.True(ana.stats(1, 40, 1) > 0)
    End Sub

    <Fact>
    Public Sub TheHexRemembersTheAttackForTheRestOfTheTurn()
        Dim g As GameClass = NewGame()
        ' With PowerPts 2, each lost troop counts 2 power points, as the loop below adds.
        g.Data.SFTypeObj(0).Frontage = 1
        g.Data.SFTypeObj(0).PowerPts = 2
        ' RuleVar 325 scales the hex's battle penalty. With 3 combat rounds it comes to Min(100,
        ' 10 * 3 * 40 / 100) = 12.
        g.Data.RuleVar(325) = 10
        AddTroops(g, 4, 3, 1, 40)
        Dim c As CombatClass = NewBattle(g, AddTroops(g, 3, 3, 0, 40), 4, 3)
        c.DoBattle()
        Dim lost(1) As Integer
        For i As Integer = 0 To c.ICounter
            ' IAttacker 1 marks the attacker's troops and 0 the defender's, so lost(1) is the
            ' attacker's loss and lost(0) the defender's.
            If c.IList(i).IKilled > 0 Or c.IList(i).ICapitulate Then lost(c.IList(i).IAttacker) += 2
        Next
        c.EndBattle()
        Dim h As HexClass = g.Data.MapObj(0).HexObj(4, 3)
        Assert.Equal(40, h.BattleStack(0))
        Assert.Equal(CInt(Math.Min(100, 10 * c.CombatRound * 40 / 100)), h.BattlePenalty(0))
        ' Hex counters are indexed by regime. The attacking regime 0 records its own losses,
        ' lost(1), and the defender losses it caused, lost(0); regime 1 records lost(0) as its
        ' own.
        Assert.Equal(lost(1), h.PowerPointsLost(0))
        Assert.Equal(lost(0), h.PowerPointsKilled(0))
        Assert.Equal(lost(0), h.PowerPointsLost(1))
        ' InitialAPPenalty clears the hex's battle stack, as it does at the start of a turn.
        g.ProcessingObj.InitialAPPenalty(0, True)
        Assert.Equal(0, h.BattleStack(0))
    End Sub

    <Fact>
    Public Sub AWonAttackTakesTheHexAsAMoveDoes()
        Dim g As GameClass = NewGame()
        g.Data.AddRegime()
        ' UberRegime 2 makes the conquered hex go to the added regime 2 instead of regime 0.
        g.Data.RegimeObj(0).UberRegime = 2
        g.Data.AddLocType()
        g.Data.AddLoc(4, 3, 0)
        g.Data.MapObj(0).HexObj(4, 3).Location = 0
        g.Data.LocObj(0).Type = 0
        g.Data.LocObj(0).HQ = 0
        g.Data.LocObj(0).Production(0) = 0
        ' A single defending troop against 40 makes the attacker's win (BattleEnded 1) certain.
        AddTroops(g, 4, 3, 1, 1)
        Dim att As Integer = AddTroops(g, 3, 3, 0, 40)
        Dim c As CombatClass = NewBattle(g, att, 4, 3)
        c.DoBattle()
        Assert.Equal(1, c.BattleEnded)
        c.EndBattle()
        Assert.Equal(2, g.Data.MapObj(0).HexObj(4, 3).Regime)
        Assert.Equal(-1, g.Data.LocObj(0).HQ)
        ' On conquest, the location loses its HQ and its production, both reset to -1, as on a
        ' move into the hex.
        Assert.Equal(-1, g.Data.LocObj(0).Production(0))
    End Sub

    ''' <summary>The defender's troops killed or retreated when 40 attack 40 at 4, 3 from 3, 3, across a river of full attack penalty or on open ground.</summary>
    Private Shared Function DefendersHit(ByVal river As Boolean) As Integer
        Dim g As GameClass = NewGame()
        Dim att As Integer = AddTroops(g, 3, 3, 0, 40)
        AddTroops(g, 4, 3, 1, 40)
        ' HexFacing is 1-based, so one is subtracted to index RiverType on the side facing the
        ' attacker's hex 3, 3.
        If river Then g.Data.MapObj(0).HexObj(4, 3).RiverType(g.HandyFunctionsObj.HexFacing(4, 3, 0, 3, 3, 0) - 1) = 0
        ' An AttackPenalty of 1 is the full penalty; without the river the same setting leaves the
        ' attack whole.
        g.Data.RiverTypeObj(0).AttackPenalty(0) = 1
        Dim c As CombatClass = NewBattle(g, att, 4, 3)
        c.DoBattle()
        Dim hit As Integer = 0
        For i As Integer = 0 To c.ICounter
            ' Only the defender's troop entries (IAttacker 0) that were killed or made to retreat
            ' are counted.
            If c.IList(i).IAttacker = 0 And (c.IList(i).IKilled > 0 Or c.IList(i).IRetreat > 0) Then hit += 1
        Next
        Return hit
    End Function

    <Fact>
    Public Sub ARiverTakesItsAttackPenaltyOffTheAttack()
        Assert.True(DefendersHit(False) > 0)
        Assert.Equal(0, DefendersHit(True))
    End Sub

    <Fact>
    Public Sub DirectFireNeedsLineOfSightOnlyUnderRuleVar419()
        Dim g As GameClass = NewGame()
        ' A range of 2 lets the unit at 2, 3 reach 4, 3 over hex 3, 3, which is raised to height 5
        ' and blocks the view.
        g.Data.SFTypeObj(0).directRange = 2
        Dim u As Integer = AddTroops(g, 2, 3, 0, 10)
        g.Data.MapObj(0).HexObj(3, 3).HeightLevel = 5
        ' With RuleVar 419 at 0, line of sight is ignored, so the high hex between does not
        ' matter.
        g.Data.RuleVar(419) = 0
        Assert.True(g.HandyFunctionsObj.CanDoDirectAttack(u, New Coordinate(4, 3), True))
        g.Data.RuleVar(419) = 1
        Assert.False(g.HandyFunctionsObj.CanDoDirectAttack(u, New Coordinate(4, 3), True))
    End Sub
End Class
