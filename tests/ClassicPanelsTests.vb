''' <summary>
''' The classic play screen's panels: their results, driven through each panel's own
''' HandleMouseClick on a small scenario, and the panels the screen's bars open.
''' </summary>
Public Class ClassicPanelsTests
    <Fact>
    Public Sub UpgradeChargesTheHQItsCostOnce()
        Dim g As GameClass = NewGame()
        ' The editor round (0) only lets AddSFType run; setting Round back to 1 makes the window
        ' act as in play, where upgrading is charged.
        g.Data.Round = 0 ' the guards are made in the editor
        g.Data.AddSFType()
        g.Data.Round = 1
        g.Data.SFTypeObj(0).UpgradeToo = 1
        g.Data.SFTypeObj(0).UpgradeCost = 2
        ' The HQ holds 1 troop and answers for the 20-strong unit; its Supply is the pool the
        ' upgrade draws from.
        Dim hq As Integer = AddTroops(g, 2, 2, 0, 1)
        g.Data.UnitObj(hq).IsHQ = True
        g.Data.UnitObj(hq).Supply = 30
        Dim u As Integer = AddTroops(g, 3, 3, 0, 20)
        g.Data.UnitObj(u).HQ = hq
        g.EditObj.UnitSelected = u
        Dim w As New ChangeModelWindowClass2(g, Nothing, 0, 0)
        w.HandleMouseClick(20, 54, 1) ' the troops
        w.HandleMouseClick(650, 40, 1) ' Upgrade: the HQ lacks the 40 supply
        ' The refused upgrade leaves the troops at type 0, the type they had before UpgradeToo
        ' pointed them at 1.
        Assert.Equal(0, g.Data.SFObj(g.Data.UnitObj(u).SFList(0)).Type)
        g.Data.UnitObj(hq).Supply = 300
        ' The same two clicks are repeated: the troops are chosen again, then Upgrade, now with
        ' enough supply.
        w.HandleMouseClick(20, 54, 1)
        w.HandleMouseClick(650, 40, 1)
        Assert.Equal(1, g.Data.SFObj(g.Data.UnitObj(u).SFList(0)).Type)
        Assert.Equal(20, g.Data.SFObj(g.Data.UnitObj(u).SFList(0)).Qty)
        ' 300 less the 40 named for the 20 troops leaves 260; a second charge would leave 220.
        Assert.Equal(260, g.Data.UnitObj(hq).Supply)
    End Sub

    <Fact>
    Public Sub NewFormationIsRaisedWithItsTemplatesTroops()
        Dim g As GameClass = NewGame()
        g.Data.AddLocType()
        g.Data.AddLoc(2, 2, 0)
        g.Data.MapObj(0).HexObj(2, 2).Location = 0
        ' The model unit is placed off the map at -1, -1; PreDef 5 is the number the template's
        ' SubParts(0) refers to.
        Dim model As Integer = AddTroops(g, -1, -1, 0, 10)
        g.Data.UnitObj(model).PreDef = 5
        g.Data.AddHistoricalUnit()
        With g.Data.HistoricalUnitObj(0)
            .Name = "Rifles"
            .ModelMaster = -1
            .TempRegime = 0
            .SubParts(0) = 5
            .PP = 10
        End With
        ' The template's PP of 10 comes off these 30, so 20 is left after raising.
        g.Data.RegimeObj(0).ResPts = 30
        g.SelectX = 2
        g.SelectY = 2
        Dim w As New NewUnit2WindowClass(g, Nothing, 0, 0)
        w.HandleMouseClick(20, 54, 1) ' the template
        w.HandleMouseClick(550, 40, 1) ' Raise
        Dim u As Integer = g.EditObj.UnitSelected
        Assert.Equal(2, g.Data.UnitObj(u).X)
        ' SFCount holds the last index, so 0 means exactly one troop entry, copied with the
        ' model's Qty of 10.
        Assert.Equal(0, g.Data.UnitObj(u).SFCount)
        Assert.Equal(10, g.Data.SFObj(g.Data.UnitObj(u).SFList(0)).Qty)
        Assert.Equal(20, g.Data.RegimeObj(0).ResPts)
    End Sub

    <Fact>
    Public Sub OrderBarChangesHQLoadsUnloadsAndDisbands()
        Dim g As GameClass = NewGame()
        Dim u As Integer = AddTroops(g, 3, 3, 0, 5)
        Dim hq As Integer = AddTroops(g, 3, 3, 0, 1)
        g.Data.UnitObj(hq).IsHQ = True
        Dim carrier As Integer = AddTroops(g, 3, 3, 0, 1)
        g.Data.SFTypeObj(0).Theater = 2 : g.Data.SFTypeObj(0).CarryCap = 10 ' air troops: the carrier has room for the 5-strong unit
        Dim w As New OrderWindowClass(g)
        ' The order bar's buttons are measured from the bitmap's right edge, so the clicks work
        ' for any bar width.
        Dim right As Integer = w.OwnBitmap.Width
        ' Unit opens the unit orders; HQ, Load and Unload wait for OK on what the map selects.
        Dim order As Action(Of Integer, Integer) = Sub(button As Integer, target As Integer)
                                                       g.EditObj.UnitSelected = u
                                                       w.HandleMouseClick(right - 210, 20, 1) ' Unit
                                                       ' Button 0 (HQ) is clicked at right - 890, 1 (Load)
                                                       ' at right - 790 and 2 (Unload) at right - 690: one
                                                       ' step of 100 pixels each.
                                                       w.HandleMouseClick(right - 900 + button * 100 + 10, 20, 1)
                                                       g.EditObj.UnitSelected = target
                                                       w.HandleMouseClick(right - 210, 20, 1) ' OK
                                                   End Sub
        order(0, hq)
        Assert.Equal(hq, g.Data.UnitObj(u).HQ)
        order(1, carrier)
        Assert.Equal(carrier, g.Data.UnitObj(u).OnBoard)
        ' A unit on board has no map position, so its X reads -1 until it is unloaded.
        Assert.Equal(-1, g.Data.UnitObj(u).X)
        ' The unload hex is taken from the map selection, so 2, 3 must be set before the Unload
        ' order.
        g.SelectX = 2
        g.SelectY = 3
        ' Unload names no target unit; the hex chosen above is the destination.
        order(2, -1)
        Assert.Equal(-1, g.Data.UnitObj(u).OnBoard)
        Assert.Equal(2, g.Data.UnitObj(u).X)
        g.EditObj.UnitSelected = u
        w.HandleMouseClick(right - 210, 20, 1) ' Unit
        w.HandleMouseClick(right - 190, 20, 1) ' Disband
        ' Three units were made; a counter of 1 shows that disbanding removed one of them.
        Assert.Equal(1, g.Data.UnitCounter)
    End Sub

    <Fact>
    Public Sub SidePanelListsACarriedUnitUnderItsCarrier()
        Dim g As GameClass = NewGame()
        Dim u As Integer = AddTroops(g, 3, 3, 0, 5)
        Dim carrier As Integer = AddTroops(g, 3, 3, 0, 1)
        ' LoadUnit's first argument boards the second, so u becomes the carried unit listed under
        ' the carrier.
        g.ProcessingObj.LoadUnit(u, carrier)
        g.SelectX = 3
        g.SelectY = 3
        Dim w As New PlayMainWindowClass(g, 0)
        w.HandleMouseClick(20, 86 + 16 + 16 + 8, 1) ' the list's second row: the carried unit, to unload
        Assert.Equal(u, g.EditObj.UnitSelected)
    End Sub

    ''' <summary>A started form showing the classic play screen of the small scenario, round 1.</summary>
    Private Shared Function ClassicPlay() As Form1
        ' Started gives a shown form whose game is DrawMod.TGame; the scenario load below replaces
        ' that game's data.
        Dim f As Form1 = ScreenTests.Started()
        Dim g As GameClass = DrawMod.TGame
        g.Data.LoadGame = "scenarios/Small Front.dc4"
        g.HandyFunctionsObj.LoadGameNow()
        ' RuleVar 839 at 0 keeps the classic PlayScreenClass; the new-look test sets it to 1 and
        ' uses PlayScreenClass2.
        g.Data.RuleVar(839) = 0
        g.Data.Round = 1
        f.Screeny = New PlayScreenClass(g, f)
        Return f
    End Function

    ''' <summary>Clicks button nr of the classic bottom bar (PlayExtraWindowClass: five a row).</summary>
    Private Shared Sub ClickBar(ByVal f As Form1, ByVal nr As Integer)
        Dim g As GameClass = DrawMod.TGame
        ' The bar is 950 wide and centred; nr 13 gives column 3 and row 2, so x = (ScreenWidth -
        ' 950) \ 2 + 570 + 20 and y = ScreenHeight - 180 + 80.
        ScreenTests.Click(f, (g.ScreenWidth - 950) \ 2 + (nr Mod 5) * 190 + 20, g.ScreenHeight - 180 + (nr \ 5) * 40)
    End Sub

    <Fact>
    Public Sub ClassicBottomBarOpensResearchDesignerTroopTypesAndBigMap()
        Dim f As Form1 = ClassicPlay()
        ClickBar(f, 13) ' Big map
        Assert.NotNull(f.Screeny.GetWindow(GetType(BigMiniMapWindowClass)))
        Assert.Null(f.Screeny.GetWindow(GetType(MapWindowClass)))
        ' A second click on Big map removes the big map and brings back the normal map window.
        ClickBar(f, 13)
        Assert.Null(f.Screeny.GetWindow(GetType(BigMiniMapWindowClass)))
        Assert.NotNull(f.Screeny.GetWindow(GetType(MapWindowClass)))
        ClickBar(f, 1) ' Research: the play screen's own panel, in place of the map
        Assert.NotNull(f.Screeny.GetWindow(GetType(OldResearchWindowClass)))
        Assert.Null(f.Screeny.GetWindow(GetType(MapWindowClass)))
        ' Each later case starts from a fresh ClassicPlay, since the research panel has taken the
        ' map's place.
        f = ClassicPlay()
        ' The R key opens the same research panel as bar button 1.
        ScreenTests.Key(f, Keys.R)
        Assert.NotNull(f.Screeny.GetWindow(GetType(OldResearchWindowClass)))
        f = ClassicPlay()
        ClickBar(f, 10) ' Research screen
        Assert.IsType(Of SFScreenClass2)(f.Screeny)
        f = ClassicPlay()
        ClickBar(f, 11) ' Model designer
        Assert.NotNull(f.Screeny.GetWindow(GetType(ModelDesignerWindowClass)))
        f = ClassicPlay()
        ClickBar(f, 12) ' Troop types
        Assert.NotNull(f.Screeny.GetWindow(GetType(SFWindowClass)))
    End Sub

    <Fact>
    Public Sub NewLookBigMapButtonLaysTheBigMapOverTheMap()
        Dim f As Form1 = ClassicPlay()
        Dim g As GameClass = DrawMod.TGame
        g.Data.RuleVar(839) = 1
        f.Screeny = New PlayScreenClass2(g, f)
        ' The Big map button is found by stepping back six 84-pixel buttons from 320 pixels left
        ' of the right edge and clicking 40 pixels into it.
        ScreenTests.Click(f, g.ScreenWidth - 320 - 6 * 84 + 40, 15) ' Big map
        Assert.NotNull(f.Screeny.GetWindow(GetType(BigMiniMapWindowClass)))
        ScreenTests.Click(f, g.ScreenWidth - 320 - 6 * 84 + 40, 15)
        Assert.Null(f.Screeny.GetWindow(GetType(BigMiniMapWindowClass)))
    End Sub

    <Fact>
    Public Sub DiplomacyMessageReachesTheChosenRegimeWhoReadsItInFullAtLogin()
        Dim f As Form1 = ClassicPlay()
        Dim g As GameClass = DrawMod.TGame
        ' With Turn at 0, regime 0 is the sender, and the first other regime in the list is regime
        ' 1.
        g.Data.Turn = 0
        Dim before As Integer = g.Data.RegimeObj(1).MessCounter
        Dim w As New DipWindowClass(g, Nothing, 0, 0)
        w.HandleMouseClick(20, 54, 1) ' the first other regime
        w.HandleMouseClick(840, 40, 1) ' Message
        Dim f2 As Form2 = Application.OpenForms.OfType(Of Form2)().Last()
        ' Form2 is the text dialog. Type 7 is the message kind, and nr 1 names regime 1 as the
        ' addressee.
        Assert.Equal(7, f2.type)
        Assert.Equal(1, f2.nr)
        f2.Controls.Find("TextBox1", True)(0).Text = "Hold the bridge"
        ' The dialog answers with a message box: closed here as the player would.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each o As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                   If Not TypeOf o Is Form1 And Not TypeOf o Is Form2 Then o.Close()
                               Next
                           End Sub
        t.Start()
        CType(f2.Controls.Find("Button1", True)(0), Button).PerformClick()
        t.Dispose()
        Assert.Equal(before + 1, g.Data.RegimeObj(1).MessCounter)
        ' The new message is added at index before + 1, and its text contains the typed words.
        Assert.Contains("Hold the bridge", g.Data.RegimeObj(1).MessString(before + 1))
        ' The main form must be enabled again once the dialog has closed.
        Assert.True(f.Enabled)
        ' Turn 1 hands play to regime 1 so its login shows the waiting message.
        g.Data.Turn = 1
        Dim loop1 As New GameLoopMainWindowClass(g)
        loop1.EnterTurn()
        loop1.HandleMouseClick(450, 727, 1) ' Login
        loop1.HandleMouseClick(505, 727, 1) ' Start turn: the message
        Dim lines As New List(Of String)
        For Each p As SubPartClass In loop1.SubPartList
            ' ListCount is the last index, so ListCount + 1 rows are taken to include the final
            ' line.
            If TypeOf p Is TextAreaClass2 Then lines.AddRange(CType(p, TextAreaClass2).ListObj(0).ListName.Take(CType(p, TextAreaClass2).ListObj(0).ListCount + 1))
        Next
        ' The full message comes back in single quotes as one line of the text area.
        Assert.Contains("'Hold the bridge'", lines)
    End Sub
End Class
