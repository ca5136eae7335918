Imports System.Reflection

''' <summary>
''' The new-look play screen's popups and the clicks around them, driven through Form1's own
''' handlers on a small scenario (TestGame.NewGame) put into a started game.
''' </summary>
Public Class PopupTests
    ''' <summary>A started form showing the play screen over the scenario g; the map's corner at 0,0.</summary>
    Private Shared Function PlayShown(ByVal t As GameClass) As Form1
        ' Started leaves the form at the main menu; the scenario's Data is swapped into the form's
        ' own GameClass, so that object keeps its screen size and other state.
        Dim f As Form1 = ScreenTests.Started()
        Dim g As GameClass = DrawMod.TGame
        g.Data = t.Data
        ' RuleVar 839 = 1 is the same setting WriteScenario uses for the new-look screens, so the
        ' play screen below shows the side bar and strips these tests click.
        g.Data.RuleVar(839) = 1
        ' The screen is built only after the Data swap, so its windows are made from the scenario
        ' rather than from the menu's data.
        f.Screeny = New PlayScreenClass2(g, f)
        ' HexAt assumes the map's top-left hex is drawn at the screen's corner; any other corner
        ' would shift every hex click.
        g.CornerX = 0
        g.CornerY = 0
        Return f
    End Function

    ''' <summary>The screen position of hex x, y on the play screen's map (zoom 0, corner 0,0).</summary>
    Private Shared Function HexAt(ByVal x As Integer, ByVal y As Integer) As Point
        ' Columns are 53 px apart and rows 48 px, and odd columns sit half a row (24 px) lower;
        ' the +26 and +24 aim at the hex's middle. For example, hex 2,2 gives (132, 120) and hex
        ' 1,2 gives (79, 144).
        Return New Point(x * 53 + 26, y * 48 + (x Mod 2) * 24 + 24)
    End Function

    Private Shared Function Field(ByVal o As Object, ByVal name As String) As Integer
        ' Reads a private instance field by reflection, usually a window's sub-part handle id. A
        ' misspelt name makes GetField return Nothing, and the call then fails with a
        ' NullReferenceException rather than a clear assertion.
        Return CInt(o.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(o))
    End Function

    ''' <summary>The screen position of the middle of window win's sub-part with handle id.</summary>
    Private Shared Function PartAt(ByVal s As ScreenClass, ByVal win As WindowClass, ByVal id As Integer) As Point
        ' w is the window's slot in the screen, which holds its offset; p is the sub-part's slot
        ' in the window, which holds its own box relative to that window.
        Dim w As Integer = Array.IndexOf(s.WindowList, win), p As Integer = win.SubpartNr(id)
        ' Screen position is window origin plus sub-part origin plus half the sub-part's size,
        ' using integer division, so the click lands in the part's middle.
        Return New Point(s.WindowX(w) + win.SubPartX(p) + win.SubPartW(p) \ 2, s.WindowY(w) + win.SubPartY(p) + win.SubPartH(p) \ 2)
    End Function

    Private Shared Sub ClickAt(ByVal f As Form1, ByVal p As Point)
        ' ScreenTests.Click raises the form's own mouse-down and mouse-up handlers with the left
        ' button, as a real click would.
        ScreenTests.Click(f, p.X, p.Y)
    End Sub

    <Fact>
    Public Sub ClicksOnAHexWithTwoUnitsSelectEachInTurnAndASideBarClickKeepsTheSelection()
        ' The larger 40x30 map puts hexes under the side bar, so a side-bar click that leaked
        ' through to the map would change the selection.
        Dim t As GameClass = NewGame(40, 30) ' the side bar lies over hexes
        ' AddTroops takes x, y, regime and troop count; both units share hex 2,2, so repeated
        ' clicks there cycle between them.
        Dim a As Integer = AddTroops(t, 2, 2, 0, 10)
        Dim b As Integer = AddTroops(t, 2, 2, 0, 10)
        Dim f As Form1 = PlayShown(t)
        Dim g As GameClass = DrawMod.TGame
        ' The first click selects the first unit on the hex, the second moves to the next one, and
        ' the third wraps back to the first.
        ClickAt(f, HexAt(2, 2))
        Assert.Equal(a, g.EditObj.UnitSelected)
        ClickAt(f, HexAt(2, 2))
        Assert.Equal(b, g.EditObj.UnitSelected)
        ClickAt(f, HexAt(2, 2))
        Assert.Equal(a, g.EditObj.UnitSelected)
        ' A section of the side bar opens; the map underneath does not take the click.
        Dim side As RightSideBar = CType(f.Screeny.GetWindow(GetType(RightSideBar)), RightSideBar)
        ' The top tabs are 84 px wide and counted leftwards from 320 px before the right edge; +40
        ' hits inside a tab. Multiplier 3 is the Hex tab, 4 is Unit and 5 is Officer. On a
        ' 1024-wide screen this lands at x 492.
        ClickAt(f, New Point(g.ScreenWidth - 320 - 3 * 84 + 40, 15)) ' Hex
        ' The flag is read before the click so the test works whichever way the section starts.
        Dim was As Boolean = g.EditObj.Dc4_RightWindow_Expand1
        ClickAt(f, PartAt(f.Screeny, side, Field(side, "expand1id")))
        ' The flag flipping shows the side bar took the click; the unchanged selection below shows
        ' the map did not also take it.
        Assert.NotEqual(was, g.EditObj.Dc4_RightWindow_Expand1)
        Assert.Equal(a, g.EditObj.UnitSelected)
    End Sub

    <Fact>
    Public Sub SideBarKeepsTheHexSectionJustOpenedWhenOverTheLimit()
        Dim f As Form1 = PlayShown(NewGame())
        Dim g As GameClass = DrawMod.TGame
        ' Two sections are already open and the third is closed, so opening the Hex section's
        ' third part goes over the bar's limit.
        g.EditObj.Dc4_RightWindow_Expand1 = True : g.EditObj.Dc4_RightWindow_Expand2 = True
        g.EditObj.Dc4_RightWindow_Expand3 = False
        ' Hex 2,2 holds no unit here; the click only sets the selected hex that the Hex section
        ' shows.
        ClickAt(f, HexAt(2, 2))
        ClickAt(f, New Point(g.ScreenWidth - 320 - 3 * 84 + 40, 15)) ' Hex
        Dim side As RightSideBar = CType(f.Screeny.GetWindow(GetType(RightSideBar)), RightSideBar)
        ClickAt(f, PartAt(f.Screeny, side, Field(side, "expand3id")))
        ' The screen height goes into the failure message because whether the sections fit depends
        ' on it.
        Assert.True(g.EditObj.Dc4_RightWindow_Expand3, "screen height " & g.ScreenHeight)
    End Sub

    <Fact>
    Public Sub SideBarWeightSectionOfAUnitWithNothingToCarryItDraws()
        Dim t As GameClass = NewGame()
        ' Troops with weight but no carrier make the weight section divide or compare against zero
        ' capacity while it draws.
        t.Data.SFTypeObj(0).Weight = 10 ' and no carry capacity
        Dim u As Integer = AddTroops(t, 2, 2, 0, 10)
        Dim f As Form1 = PlayShown(t)
        Dim g As GameClass = DrawMod.TGame
        ' Only section 5, the weight section, is open, so the Unit tab click draws that section.
        g.EditObj.Dc4_RightWindow_Expand4 = False : g.EditObj.Dc4_RightWindow_Expand5 = True
        g.EditObj.Dc4_RightWindow_Expand6 = False : g.EditObj.Dc4_RightWindow_Expand7 = False
        ClickAt(f, HexAt(2, 2))
        ClickAt(f, New Point(g.ScreenWidth - 320 - 4 * 84 + 40, 15)) ' Unit, drawing the weight section
        ' Reaching these asserts shows the draw did not throw; the selection and the open section
        ' are kept.
        Assert.Equal(u, g.EditObj.UnitSelected)
        Assert.True(g.EditObj.Dc4_RightWindow_Expand5)
    End Sub

    <Fact>
    Public Sub BattlegroupTransferMakesANewGroupHoldingTheMovedTroops()
        ' The battlegroup window is driven on its own without a form, so click positions are
        ' relative to the window itself.
        Dim g As GameClass = NewGame()
        Dim a As Integer = AddTroops(g, 2, 2, 0, 10)
        ' One power point per troop against a group limit of 100 lets all 10 troops fit in one
        ' group.
        g.Data.SFTypeObj(0).PowerPts = 1
        g.Data.RuleVar(477) = 100 ' a group's most power
        ' Historical unit 0 is the battlegroup template the new group is made from; historical
        ' unit 1 is the formation the source unit belongs to.
        g.Data.AddHistoricalUnit() ' the battlegroup template
        g.Data.HistoricalUnitObj(0).Name = "Battlegroup"
        g.Data.HistoricalUnitObj(0).BattleGroup = 1
        g.Data.AddHistoricalUnit() ' the unit's own formation
        g.Data.HistoricalUnitObj(1).Name = "1st Division"
        g.Data.HistoricalUnitObj(1).TempRegime = 0
        g.Data.UnitObj(a).Historical = 1
        g.EditObj.UnitSelected = a
        g.SelectX = 2
        g.SelectY = 2
        Dim w As New BattlegroupWindowClass(g)
        ' The New Battlegroup button is the mouse area whose MouseData2 value is -2; clicking 5 px
        ' inside its rectangle presses it.
        Dim m As Integer = Array.IndexOf(w.MouseData2, -2)
        w.HandleMouseClick(w.MouseRect(m).X + 5, w.MouseRect(m).Y + 5, 1) ' New Battlegroup
        ' SlidersId is a private Integer array of slider handles; entry 0 is the source unit's
        ' troop line.
        Dim s As Integer = w.SubpartNr(CType(w.GetType().GetField("SlidersId", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(w), Integer())(0))
        ' Clicking 2 px short of the slider's right end, 30 px down, sets it to its maximum, which
        ' here is all 10 troops.
        w.HandleMouseClick(w.SubPartX(s) + w.SubPartW(s) - 2, w.SubPartY(s) + 30, 1) ' all of the troops
        Dim p As Integer = w.SubpartNr(Field(w, "transferid"))
        w.HandleMouseClick(w.SubPartX(p) + 10, w.SubPartY(p) + 10, 1)
        ' UnitCounter is the index of the last unit, which is the group the transfer just created.
        Dim u As UnitClass = g.Data.UnitObj(g.Data.UnitCounter)
        Assert.True(g.HandyFunctionsObj.CheckIsBattlegroup(g.Data.UnitCounter))
        ' The new group takes its name from the template, not from the source unit's formation.
        Assert.DoesNotContain("1st Division", u.Name)
        ' SFCount is a last index, so 0 means a single troop entry, which here holds all 10 moved
        ' troops.
        Assert.Equal(0, u.SFCount)
        Assert.Equal(10, g.Data.SFObj(u.SFList(0)).Qty)
    End Sub

    <Fact>
    Public Sub BattlegroupTransferWithRefitItemsMovesTheTroopsShareOfThem()
        Dim g As GameClass = NewGame()
        Dim a As Integer = AddTroops(g, 2, 2, 0, 10)
        g.Data.SFTypeObj(0).PowerPts = 1
        g.Data.RuleVar(477) = 100
        ' With rule 403 set, the refit items a troop type needs move in proportion to the troops
        ' moved.
        g.Data.RuleVar(403) = 1 ' refit items move with the troops
        ' SFTypeVar 45 names the item and 52 the amount per troop, so 10 troops need 20 of item 7
        ' while the unit holds only 10.
        g.Data.SFTypeObj(0).SFTypeVar(45) = 7 ' each troop needs 2 of item 7
        g.Data.SFTypeObj(0).SFTypeVar(52) = 2
        g.Data.UnitObj(a).items = New ItemList
        g.Data.UnitObj(a).items.list.Add(7, 10) ' half of the 20 the troops need
        ' The reference is kept because the emptied source unit is removed, after which index a
        ' may no longer point to it.
        Dim source As UnitClass = g.Data.UnitObj(a) ' removed once its troops are gone
        g.Data.AddHistoricalUnit()
        g.Data.HistoricalUnitObj(0).Name = "Battlegroup"
        g.Data.HistoricalUnitObj(0).BattleGroup = 1
        g.Data.AddHistoricalUnit()
        g.Data.HistoricalUnitObj(1).Name = "1st Division"
        g.Data.HistoricalUnitObj(1).TempRegime = 0
        g.Data.UnitObj(a).Historical = 1
        g.EditObj.UnitSelected = a
        g.SelectX = 2
        g.SelectY = 2
        Dim w As New BattlegroupWindowClass(g)
        Dim m As Integer = Array.IndexOf(w.MouseData2, -2)
        w.HandleMouseClick(w.MouseRect(m).X + 5, w.MouseRect(m).Y + 5, 1) ' New Battlegroup
        Dim s As Integer = w.SubpartNr(CType(w.GetType().GetField("SlidersId", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(w), Integer())(0))
        w.HandleMouseClick(w.SubPartX(s) + w.SubPartW(s) - 2, w.SubPartY(s) + 30, 1) ' all of the troops
        Dim p As Integer = w.SubpartNr(Field(w, "transferid"))
        w.HandleMouseClick(w.SubPartX(p) + 10, w.SubPartY(p) + 10, 1)
        ' All 10 of 10 troops moved, so their share is all 10 items held; the source keeps none.
        Assert.Equal(10, g.Data.UnitObj(g.Data.UnitCounter).items.list.FindWeight(7))
        Assert.Equal(0, source.items.list.FindWeight(7))
    End Sub

    ''' <summary>Selects the unit at x, y, shows the side bar's unit view and clicks its button in the field named button.</summary>
    Private Shared Sub SideBarButton(ByVal f As Form1, ByVal x As Integer, ByVal y As Integer, ByVal button As String)
        ' Clicking the hex selects its first unit; the Unit tab then shows the buttons that button
        ' names.
        Dim g As GameClass = DrawMod.TGame
        ClickAt(f, HexAt(x, y))
        ClickAt(f, New Point(g.ScreenWidth - 320 - 4 * 84 + 40, 15)) ' Unit
        Dim side As RightSideBar = CType(f.Screeny.GetWindow(GetType(RightSideBar)), RightSideBar)
        ClickAt(f, PartAt(f.Screeny, side, Field(side, button)))
    End Sub

    ''' <summary>The popup's window (the popup screen shown), checked to be a PopupOrderWindowClass.</summary>
    Private Shared Function Popup(ByVal f As Form1) As PopupOrderWindowClass
        ' Order popups replace the play screen with a MessagePopUpScreenClass2 whose first window
        ' is the order window; each helper that clicks a popup checks this first.
        Assert.IsType(Of MessagePopUpScreenClass2)(f.Screeny)
        Return Assert.IsType(Of PopupOrderWindowClass)(f.Screeny.WindowList(0))
    End Function

    ''' <summary>Clicks the k-th choice of the popup shown.</summary>
    Private Shared Sub ClickRow(ByVal f As Form1, ByVal k As Integer)
        Dim w As PopupOrderWindowClass = Popup(f)
        ' RowId is the window's private list of row handles in display order, so k picks the k-th
        ' choice shown.
        Dim rows As List(Of Integer) = CType(w.GetType().GetField("RowId", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(w), List(Of Integer))
        ClickAt(f, PartAt(f.Screeny, w, rows(k)))
    End Sub

    ''' <summary>Clicks the k-th choice of the popup shown and answers OK to the Form3 question it asks; returns whether it asked.</summary>
    Private Shared Function ClickRowConfirmed(ByVal f As Form1, ByVal k As Integer) As Boolean
        Dim answered As Boolean = False
        ' The click below opens Form3 modally and blocks until it closes; this timer runs on the
        ' UI thread, ticks inside that modal loop, and answers OK, which closes the dialog and
        ' lets the click return.
        Dim ok As New Timer With {.Interval = 50}
        AddHandler ok.Tick, Sub()
                                For Each frm As Form In Application.OpenForms
                                    If TypeOf frm Is Form3 Then answered = True : frm.DialogResult = DialogResult.OK : Exit For
                                Next
                            End Sub
        ok.Start()
        ClickRow(f, k)
        ' If the choice asked nothing, the click returns without a dialog, answered stays False
        ' and the timer is disposed unused.
        ok.Dispose()
        Return answered
    End Function

    Private Shared Sub CloseButton(ByVal f As Form1)
        Dim w As PopupOrderWindowClass = Popup(f)
        ClickAt(f, PartAt(f.Screeny, w, Field(w, "CloseId")))
    End Sub

    <Fact>
    Public Sub HoverWithTheMovesShownPutsTheMoveCostAndThenImpossibleInTheInfoStrip()
        Dim t As GameClass = NewGame()
        ' With rule 701 set, selecting the unit shows its moves, so hovering reports move costs.
        t.Data.RuleVar(701) = 1 ' a left click on the unit shows its moves
        Dim a As Integer = AddTroops(t, 1, 2, 0, 10)
        ' 10 action points pay for exactly one hex of cost 10, so 2,2 is reachable and 1,5, three
        ' rows away, is not.
        t.Data.SFObj(t.Data.UnitObj(a).SFList(0)).Ap = 10 ' one hex far
        t.Data.AddHistoricalUnit()
        t.Data.UnitObj(a).Historical = 0
        Dim f As Form1 = PlayShown(t)
        Dim g As GameClass = DrawMod.TGame
        ClickAt(f, HexAt(1, 2))
        ' The strip is taken before hovering so its bitmap can be compared with what a fresh strip
        ' draws.
        Dim strip As WindowClass = f.Screeny.GetWindow(GetType(InfoWindowClass))
        Dim hovers As New Dictionary(Of Point, String) From {{New Point(2, 2), "(2,2) Move Cost =  10"}, {New Point(1, 5), "(1,5) Impossible to move here."}}
        For Each hover As KeyValuePair(Of Point, String) In hovers
            Dim p As Point = HexAt(hover.Key.X, hover.Key.Y)
            f.Screeny.HandleMouseMove(p.X, p.Y)
            ' CurrentDescript must start with the expected text; anything after it is not checked.
            Assert.StartsWith(hover.Value, g.EditObj.CurrentDescript)
            ' A new InfoWindowClass draws the current CurrentDescript; zero differing pixels shows
            ' the shown strip was redrawn with the hover text, not only updated in memory.
            Dim shown As Bitmap = New InfoWindowClass(g).OwnBitmap ' the strip as it draws that text
            Assert.Equal(0, MessageScreensTests.DifferingPixels(shown, strip.OwnBitmap, New Rectangle(0, 0, shown.Width, shown.Height)))
        Next
    End Sub

    <Fact>
    Public Sub TransportPopupLoadsAUnitOnTheCarrier()
        Dim t As GameClass = NewGame()
        t.Data.RuleVar(474) = 1 ' transport on
        ' Type 0 is both the carrier and the cargo; CarryCap 100 lets the 1-troop carrier hold the
        ' 10-troop unit.
        t.Data.SFTypeObj(0).Theater = 2 ' air troops that carry
        t.Data.SFTypeObj(0).CarryCap = 100
        Dim carrier As Integer = AddTroops(t, 2, 2, 0, 1)
        Dim p As Integer = AddTroops(t, 2, 2, 0, 10)
        Dim f As Form1 = PlayShown(t)
        SideBarButton(f, 2, 2, "TransportButtonId")
        ClickRow(f, 0) ' Load Unit 1
        Assert.Equal(carrier, DrawMod.TGame.Data.UnitObj(p).OnBoard)
        ' A unit on board leaves the map, so its X becomes -1.
        Assert.Equal(-1, DrawMod.TGame.Data.UnitObj(p).X)
        ' Closing the popup must restore the play screen kept behind it.
        CloseButton(f)
        Assert.IsType(Of PlayScreenClass2)(f.Screeny)
    End Sub

    <Fact>
    Public Sub HqPopupPutsTheUnitUnderTheChosenHq()
        Dim t As GameClass = NewGame()
        Dim a As Integer = AddTroops(t, 2, 2, 0, 10)
        Dim hq As Integer = AddTroops(t, 1, 1, 0, 10)
        t.Data.UnitObj(hq).IsHQ = True
        Dim f As Form1 = PlayShown(t)
        SideBarButton(f, 2, 2, "HqUnitButtonId")
        ' The only HQ is the first row, so choosing it sets the unit's HQ.
        ClickRow(f, 0)
        Assert.Equal(hq, DrawMod.TGame.Data.UnitObj(a).HQ)
    End Sub

    <Fact>
    Public Sub AutoMovePopupSetsTheDestinationPickedOnItsMap()
        Dim t As GameClass = NewGame()
        t.Data.RuleVar(83) = 1 ' auto-move on
        Dim a As Integer = AddTroops(t, 2, 2, 0, 10)
        Dim f As Form1 = PlayShown(t)
        SideBarButton(f, 2, 2, "autoMoveButtonId")
        Dim w As PopupOrderWindowClass = Popup(f)
        ' The popup's small map sits in the MapId part; its middle minus 220 and 280 is taken as
        ' the map's top-left, and HexAt adds the hex offset with the same 53/48 geometry.
        Dim m As Point = PartAt(f.Screeny, w, Field(w, "MapId"))
        Dim hx As Point = HexAt(3, 1)
        ClickAt(f, New Point(m.X - 220 + hx.X, m.Y - 280 + hx.Y)) ' the map's hex 3,1
        ClickRow(f, 0) ' Move to 3,1
        Assert.Equal(3, DrawMod.TGame.Data.UnitObj(a).autoMoveX)
        Assert.Equal(1, DrawMod.TGame.Data.UnitObj(a).autoMoveY)
    End Sub

    <Fact>
    Public Sub AttackPopupFightsTheBattleWithTheChosenUnitAndItsLossesStand()
        Dim t As GameClass = NewGame()
        ' Attacker (regime 0) at 3,3 and defender (regime 1) at 4,3 are in adjacent columns, each
        ' with 40 troops.
        Dim a As Integer = AddTroops(t, 3, 3, 0, 40)
        Dim d As Integer = AddTroops(t, 4, 3, 1, 40)
        Dim f As Form1 = PlayShown(t)
        Dim g As GameClass = DrawMod.TGame
        ClickAt(f, HexAt(4, 3)) ' the enemy hex
        ClickAt(f, New Point(g.ScreenWidth - 320 - 3 * 84 + 40, 15)) ' Hex
        Dim side As RightSideBar = CType(f.Screeny.GetWindow(GetType(RightSideBar)), RightSideBar)
        ClickAt(f, PartAt(f.Screeny, side, Field(side, "attackButtonId")))
        ' PopupValue 22 is the value the attack button leaves; the combat select window then comes
        ' first on the screen.
        Assert.Equal(22, g.EditObj.PopupValue)
        Dim w As CombatSelectWindowClass = Assert.IsType(Of CombatSelectWindowClass)(f.Screeny.WindowList(0))
        ' The attacker's row carries MouseData 10000 plus its unit index; its rectangle is
        ' relative to the window, so WindowX and WindowY are added.
        Dim m As Integer = Array.IndexOf(w.MouseData, 10000 + a)
        ClickAt(f, New Point(f.Screeny.WindowX(0) + w.MouseRect(m).X + 5, f.Screeny.WindowY(0) + w.MouseRect(m).Y + 5)) ' the attacker
        ClickAt(f, PartAt(f.Screeny, w, Field(w, "okid"))) ' ATTACK
        ' The battle starts from a timer set about a second ahead; sleeping past it and ticking
        ' once makes Timer1_Tick start the fight.
        Threading.Thread.Sleep(1100) ' the battle starts a second later
        ScreenTests.Tick(f)
        Dim r As CombatResultWindowClass2 = Assert.IsType(Of CombatResultWindowClass2)(f.Screeny.WindowList(0))
        Dim c As CombatClass = g.TempCombat
        ' Each round click fights one round; 50 rounds bound the loop if the battle never ends.
        For i As Integer = 1 To 50
            If c.BattleEnded > 0 Then Exit For
            ClickAt(f, PartAt(f.Screeny, r, Field(r, "roundId")))
        Next
        Dim lost(1) As Integer
        ' Each killed or surrendered individual counts once for its side; IAttacker 0 is the
        ' defender's side, as the later asserts against d show.
        For i As Integer = 0 To c.ICounter
            If c.IList(i).IKilled > 0 Or c.IList(i).ICapitulate Then lost(c.IList(i).IAttacker) += 1
        Next
        ClickAt(f, PartAt(f.Screeny, r, Field(r, "okid")))
        Assert.IsType(Of PlayScreenClass2)(f.Screeny)
        ' Both sides losing makes the next two asserts check that losses are written back on both
        ' units.
        Assert.True(lost(0) > 0 And lost(1) > 0)
        ' For example, 6 defender losses must leave 34 troops on d once OK returns to the play
        ' screen.
        Assert.Equal(40 - lost(0), g.Data.SFObj(g.Data.UnitObj(d).SFList(0)).Qty)
        Assert.Equal(40 - lost(1), g.Data.SFObj(g.Data.UnitObj(a).SFList(0)).Qty)
    End Sub

    <Fact>
    Public Sub CombatDetailOpensOverTheEndedBattleAndGoesBackWithoutFightingAgain()
        Dim t As GameClass = NewGame()
        Dim a As Integer = AddTroops(t, 3, 3, 0, 10)
        AddTroops(t, 4, 3, 1, 2)
        Dim f As Form1 = PlayShown(t)
        Dim g As GameClass = DrawMod.TGame
        ' The attack as the attack popup leaves it, its start time passed.
        g.EditObj.TempUnitList = New UnitList
        g.EditObj.TempUnitList.add(a)
        g.EditObj.OrderType = 2
        g.EditObj.TargetX = 4
        g.EditObj.TargetY = 3
        g.EditObj.TargetMap = 0
        g.EditObj.BattleTimerActive = True
        ' A start time one second in the past makes the next tick begin the battle at once.
        g.EditObj.BattleTimer = Date.Now.AddSeconds(-1)
        ScreenTests.Tick(f)
        Dim w As CombatResultWindowClass2 = Assert.IsType(Of CombatResultWindowClass2)(f.Screeny.WindowList(0))
        For i As Integer = 1 To 50
            If g.TempCombat.BattleEnded > 0 Then Exit For
            ClickAt(f, PartAt(f.Screeny, w, Field(w, "roundId")))
        Next
        ' The ended battle shows its losses sentence.
        Assert.StartsWith("Attacker lost ", g.EditObj.CombatOneSentence)
        ' TAid above zero means the result window shows its losses text part for the ended battle.
        Assert.True(Field(w, "TAid") > 0)
        Dim battle As CombatClass = g.TempCombat
        ClickAt(f, PartAt(f.Screeny, w, Field(w, "detailid")))
        ' The defender's line counts its own 2 troops only.
        Assert.StartsWith("    2x ", CType(GetType(PopupOrderWindowClass).GetField("Lines", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Popup(f)), List(Of String)).Last())
        ' A tick while the detail popup shows must not start the battle again: the timer stays
        ' off.
        ScreenTests.Tick(f)
        Popup(f)
        Assert.False(g.EditObj.BattleTimerActive)
        CloseButton(f) ' Back
        Assert.IsType(Of CombatResultWindowClass2)(f.Screeny.WindowList(0))
        ' Back returns to the same result window and the same combat object.
        Assert.Same(battle, g.TempCombat)
    End Sub

    <Fact>
    Public Sub BlowBridgePopupAsksForConfirmationThenTheBridgeIsGoneAndTheResultShows()
        Dim t As GameClass = NewGame()
        Dim a As Integer = AddTroops(t, 2, 2, 0, 10)
        t.Data.SFTypeObj(0).BlowBridgePts = 10
        ' Rule 7 at 0 gives the bridge no defence, so blowing it needs no fight.
        t.Data.RuleVar(7) = 0 ' a bridge with no defence
        ' The bridge spans the edge between 2,2 and neighbour n, and it is recorded on both hexes:
        ' side 0 of one and side 3 of the other.
        Dim n As Coordinate = t.HandyFunctionsObj.HexNeighbour(2, 2, 0, 1)
        t.Data.MapObj(0).HexObj(2, 2).RiverType(0) = 0
        t.Data.MapObj(0).HexObj(2, 2).Bridge(0) = True
        t.Data.MapObj(0).HexObj(n.x, n.y).RiverType(3) = 0
        t.Data.MapObj(0).HexObj(n.x, n.y).Bridge(3) = True
        Dim f As Form1 = PlayShown(t)
        SideBarButton(f, 2, 2, "BlowBridgeButtonId")
        ' The blow order asks a Form3 question, and only the answer OK carries it out.
        Assert.True(ClickRowConfirmed(f, 0)) ' the bridge to n
        ' Both hexes lose the bridge, so it is gone from either side.
        Assert.False(DrawMod.TGame.Data.MapObj(0).HexObj(2, 2).Bridge(0))
        Assert.False(DrawMod.TGame.Data.MapObj(0).HexObj(n.x, n.y).Bridge(3))
        ' The outcome popup shows only after the next tick hands it to the side bar; PopupValue 5
        ' marks it.
        ScreenTests.Tick(f) ' the side bar takes up the outcome
        Assert.Equal(5, DrawMod.TGame.EditObj.PopupValue)
        Popup(f)
    End Sub

    <Fact>
    Public Sub BuildPopupAnswersWithWhatWasBuiltAndItsCost()
        Dim t As GameClass = NewGame()
        Dim a As Integer = AddTroops(t, 2, 2, 0, 10)
        ' 20 engineer points exceed the 10 the bridge costs, so building succeeds.
        t.Data.SFObj(t.Data.UnitObj(a).SFList(0)).EP = 20
        t.Data.MapObj(0).HexObj(2, 2).RiverType(0) = 0
        t.Data.RuleVar(503) = 0 ' engineers may build
        ' RoadCostModifier 1 on landscape 0 makes a bridge cost 10 EP, the amount the result line
        ' names.
        t.Data.LandscapeTypeObj(0).RoadCostModifier = 1 ' a bridge costs 10 EP
        Dim f As Form1 = PlayShown(t)
        SideBarButton(f, 2, 2, "infraButtonId")
        ClickRowConfirmed(f, 0) ' toward the river's side
        ' As with the bridge blowing, the result popup appears only after a tick.
        ScreenTests.Tick(f) ' the side bar takes up the outcome: the result popup
        Dim lines As List(Of String) = CType(GetType(PopupOrderWindowClass).GetField("Lines", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Popup(f)), List(Of String))
        Assert.Equal("Bridge constructed! Cost was 10 engineer points.", lines(0))
    End Sub

    ''' <summary>An officer (the HQ at 2,2) holding card 0 in hand, which costs 5 of the regime's 20 PP.</summary>
    Private Shared Function OfficerWithACard() As GameClass
        ' The HQ's historical unit 0 is the officer; HandCardCounter 0 means one card in hand,
        ' card 0.
        Dim t As GameClass = NewGame()
        Dim hq As Integer = AddTroops(t, 2, 2, 0, 10)
        t.Data.UnitObj(hq).IsHQ = True
        t.Data.AddHistoricalUnit()
        t.Data.UnitObj(hq).Historical = 0
        t.Data.HistoricalUnitObj(0).CommanderName = "Officer"
        t.Data.AddActionCard()
        t.Data.ActionCardObj(0).PPCost = 5
        t.Data.HistoricalUnitObj(0).HandCardCounter = 0
        t.Data.HistoricalUnitObj(0).HandCard(0) = 0
        ' 20 PP against a cost of 5 lets the card be played, leaving 15.
        t.Data.RegimeObj(0).ResPts = 20
        Return t
    End Function

    <Fact>
    Public Sub OfficerPopupPlaysAUnitCardFromTheHandOnTheMarkedUnitPicked()
        Dim t As GameClass = OfficerWithACard()
        ' Only other is named by the card's pre-event, so it is the single unit offered.
        Dim other As Integer = AddTroops(t, 1, 1, 0, 10)
        AddTroops(t, 1, 2, 0, 10) ' not marked
        ' A unit card whose pre-event marks the unit it may be played on (ExecUnitSelectable, code 102).
        t.Data.ActionCardObj(0).UnitSelect = True
        ' Exec command 102 with other's index marks that unit as one the card may be played on.
        t.Data.ActionCardObj(0).PreExecuteEvent = MessageScreensTests.AddExecEvent(t, 102, other.ToString)
        Dim f As Form1 = PlayShown(t)
        Dim g As GameClass = DrawMod.TGame
        ClickAt(f, HexAt(2, 2))
        ClickAt(f, New Point(g.ScreenWidth - 320 - 5 * 84 + 40, 15)) ' Officer
        Dim side As RightSideBar = CType(f.Screeny.GetWindow(GetType(RightSideBar)), RightSideBar)
        ' The portrait is the side-bar mouse area with MouseData 50; adding the window's offset
        ' gives the screen point.
        Dim m As Integer = Array.IndexOf(side.MouseData, 50) ' the portrait
        Dim w As Integer = Array.IndexOf(f.Screeny.WindowList, side)
        ClickAt(f, New Point(f.Screeny.WindowX(w) + side.MouseRect(m).X + 5, f.Screeny.WindowY(w) + side.MouseRect(m).Y + 5))
        ' PopupValue goes 4 for the hand, 2 for the card view and 3 for the unit choice as each
        ' row is clicked.
        Assert.Equal(4, g.EditObj.PopupValue)
        ClickRow(f, 0) ' the card
        Assert.Equal(2, g.EditObj.PopupValue)
        ClickRow(f, 0) ' Play the card
        Assert.Equal(3, g.EditObj.PopupValue)
        Dim p As PopupOrderWindowClass = Popup(f)
        ' RowText must hold exactly one row, so the unmarked unit at 1,2 is not offered.
        Assert.Equal({"Unit " & other & " at 1,1"}, CType(p.GetType().GetField("RowText", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(p), List(Of String)))
        ClickRow(f, 0) ' the marked unit
        Assert.IsType(Of PlayScreenClass2)(f.Screeny)
        ' Playing takes the 5 PP, 20 - 5 = 15, and empties the hand (counter -1).
        Assert.Equal(15, g.Data.RegimeObj(0).ResPts)
        Assert.Equal(-1, g.Data.HistoricalUnitObj(0).HandCardCounter)
    End Sub
    <Fact>
    Public Sub ArtilleryPopupTogglesTheFirstUnitOfTheScenarioLikeAnyOther()
        Dim g As GameClass = NewGame()
        ' The window is built without a form, so the game is put in DrawMod.TGame first in case
        ' its code reads it from there.
        DrawMod.TGame = g
        ' As the first unit added, a has index 0; the test shows an index of 0 is toggled like any
        ' other.
        Dim a As Integer = AddTroops(g, 2, 2, 0, 10) ' unit 0
        AddTroops(g, 4, 2, 1, 10)
        ' Range 2 reaches the target at 4,2, two columns from 2,2.
        g.Data.SFTypeObj(0).ArtRange = 2
        g.EditObj.TargetX = 4
        g.EditObj.TargetY = 2
        g.EditObj.TargetMap = 0
        g.EditObj.TempUnitList = New UnitList
        Dim w As New ArtSelectWindowClass(g)
        ' Each unit row's MouseData holds the unit index; clicking it once adds the unit and a
        ' second time removes it.
        Dim m As Integer = Array.IndexOf(w.MouseData, a)
        w.HandleMouseClick(w.MouseRect(m).X + 5, w.MouseRect(m).Y + 5, 1)
        Assert.True(g.EditObj.TempUnitList.CheckIfPresent(a))
        w.HandleMouseClick(w.MouseRect(m).X + 5, w.MouseRect(m).Y + 5, 1)
        Assert.False(g.EditObj.TempUnitList.CheckIfPresent(a))
    End Sub

    <Fact>
    Public Sub ReportBundleDecidesTheReportShownAtItsOwnCostAndOnlyOnce()
        Dim g As GameClass = NewGame()
        DrawMod.TGame = g
        ' The template builds one option element from a title {0} and a PP cost {1}.
        Dim opt As String = "[element][type]option[/type][optiontitle]{0}[/optiontitle][optionpp]{1}[/optionpp][/element]"
        ' Report A offers A1 at 1 PP and A2 at 2 PP; report B offers B1 at 5 PP. Both go to regime
        ' 0.
        g.HandyFunctionsObj.AddMessageForOne("[element][text]Report A[/text][/element]" & String.Format(opt, "A1", 1) & String.Format(opt, "A2", 2), 0, -1, -1, "")
        g.HandyFunctionsObj.AddMessageForOne("[element][text]Report B[/text][/element]" & String.Format(opt, "B1", 5), 0, -1, -1, "")
        Dim r As RegimeClass = g.Data.RegimeObj(0)
        ' Both messages are set to group 1, so the window opened on message 0 shows them as one
        ' bundle.
        r.MesGroup(0) = 1
        r.MesGroup(1) = 1
        r.ResPts = 10
        g.EditObj.FromMessage = 0
        Dim w As New BigMessageWindowClass(g)
        Dim p As Integer = w.SubpartNr(Field(w, "OptionsList5id"))
        ' Picks A2 on report A, then switches to report B, so DECIDE must act on B alone.
        w.HandleMouseClick(w.SubPartX(p) + 50, w.SubPartY(p) + 32 + 16, 1) ' option A2
        p = w.SubpartNr(Field(w, "OptionsList6id"))
        w.HandleMouseClick(w.SubPartX(p) + 50, w.SubPartY(p) + 16 + 8, 1) ' report B
        p = w.SubpartNr(Field(w, "orderid"))
        w.HandleMouseClick(w.SubPartX(p) + 50, w.SubPartY(p) + 30, 1) ' DECIDE
        ' 10 PP minus B1's 5 leaves 5; A2's 2 PP is not charged.
        Assert.Equal(5, r.ResPts)
        Assert.Equal(1, r.MesChosen(1))
        ' Opened again on report A, report B shows as decided.
        w = New BigMessageWindowClass(g)
        p = w.SubpartNr(Field(w, "OptionsList6id"))
        w.HandleMouseClick(w.SubPartX(p) + 50, w.SubPartY(p) + 16 + 8, 1)
        ' A decided report gets no DECIDE button, so its handle field stays 0 and it cannot be
        ' decided twice.
        Assert.Equal(0, Field(w, "orderid"))
    End Sub
End Class
