''' <summary>
''' Event commands with their arguments, the folders the program writes into, the screens and
''' dialogs the play and editor screens open, and quitting from the main menu.
''' </summary>
Public Class EventsAndScreensTests
    ''' <summary>The main menu with the setup of scenarios/name opened from its row.</summary>
    Friend Shared Function SetupOf(ByVal name As String) As Form1
        ' Starts the form on the main menu and then clicks the scenario's row, so the form
        ' returned shows that scenario's setup, and callers read the game from DrawMod.TGame.
        Dim f As Form1 = ScreenTests.Started()
        ClickScenarioRow(f, name)
        Return f
    End Function

    ''' <summary>Clicks the row of scenarios/name in the main menu shown.</summary>
    Friend Shared Sub ClickScenarioRow(ByVal f As Form1, ByVal name As String)
        Dim g As GameClass = DrawMod.TGame
        Dim files() As String = IO.Directory.GetFiles(g.AppPath & "scenarios", "*.dc4")
        ' Rows follow the order GetFiles gives, so row is the index of the combined path in that
        ' list; a file not found gives -1, one row above the first scenario.
        Dim row As Integer = Array.IndexOf(files, IO.Path.Combine(g.AppPath & "scenarios", name))
        ' The menu has one 40-pixel row per scenario file plus four more, centred vertically but
        ' never starting above y 40, and + 16 lands inside a row; with a screen 768 high and 2
        ' files, 6 rows start at (768 - 240) \ 2 = 264, so row 1 is clicked at 264 + 40 + 16 =
        ' 320.
        Dim rows As Integer = files.Length + 4
        ScreenTests.Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 40 * rows) \ 2) + 40 * row + 16)
    End Sub

    ''' <summary>Sets event line nr to exec code with the arguments given (numbers, else texts).</summary>
    Friend Shared Sub ExecLine(ByVal ev As EventClass, ByVal nr As Integer, ByVal code As Integer, ByVal ParamArray args() As String)
        ' Each line is a new CommandClass of type 3 with its code in Data(0, 1), and argument i
        ' takes two cells from column 4 + 3 * i: its kind (4 for a number, 8 for a text), then its
        ' value, so a second argument goes to columns 7 and 8.
        ev.CommandList(nr) = New CommandClass(0)
        ev.CommandList(nr).type = 3
        ev.CommandList(nr).Data(0, 1) = code.ToString
        ' An empty ParamArray has upper bound -1, so a line with no arguments skips the loop.
        For i As Integer = 0 To args.GetUpperBound(0)
            ev.CommandList(nr).Data(0, 4 + 3 * i) = If(IsNumeric(args(i)), "4", "8")
            ev.CommandList(nr).Data(0, 5 + 3 * i) = args(i)
        Next
    End Sub

    <Fact>
    Public Sub QuitOnTheMainMenuClosesTheFormOnceIdle()
        Dim f As Form1 = ScreenTests.Started()
        Dim g As GameClass = DrawMod.TGame
        ' QUIT is the last row of the same layout ClickScenarioRow uses, four fixed rows plus one
        ' per file, so row rows - 1 is clicked; without a scenarios folder only the four count.
        Dim rows As Integer = 4
        If IO.Directory.Exists(g.AppPath & "scenarios") Then rows += IO.Directory.GetFiles(g.AppPath & "scenarios", "*.dc4").Length
        ScreenTests.Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 40 * rows) \ 2) + 40 * (rows - 1) + 16) ' QUIT
        ' The form is expected to close only once the application goes idle, so the test raises
        ' Idle itself before checking IsDisposed.
        Application.RaiseIdle(EventArgs.Empty)
        Assert.True(f.IsDisposed)
    End Sub

    <Fact>
    Public Sub OldEditorGridButtonRepaintsTheMapInTheMiddle()
        Dim f As Form1 = ScreenTests.Started()
        Dim g As GameClass = DrawMod.TGame
        ' The scenario is loaded into the game the form started with before the edit screen is
        ' built over it.
        g.Data.LoadGame = "scenarios/Small Front.dc4"
        g.HandyFunctionsObj.LoadGameNow()
        Dim s As New MainEditScreenClass(g, f)
        ' The map part is found among the MapWindowClass window's parts, so its own bitmap can be
        ' marked directly.
        Dim map As SubPartClass = Array.Find(s.GetWindow(GetType(MapWindowClass)).SubPartList, Function(p) TypeOf p Is MapPartClass)
        s.Paint()
        map.OwnBitmap.SetPixel(200, 200, Color.White) ' a mark the map's repaint covers
        ' Toolbar buttons are 104 pixels apart from x 10, and 10 + 7 * 104 + 50 = 788 is the
        ' middle of the eighth, Grid.
        s.HandleMouseClick(10 + 7 * 104 + 50, 25, 1) ' Grid
        Dim after As Color = s.Paint().GetPixel(200, 250)
        ' Clicked before the assert, so a failing assert still leaves the setting as the other
        ' tests found it.
        s.HandleMouseClick(10 + 7 * 104 + 50, 25, 1) ' Grid back as it was
        Assert.NotEqual(Color.White.ToArgb(), after.ToArgb())
    End Sub

    <Fact>
    Public Sub PdfEventWritesIntoTheDocumentationFolderOfAFreshCopy()
        ' The folder beside the test binaries is deleted first, so the test shows whether starting
        ' the program creates it again.
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & "/documentation"
        If IO.Directory.Exists(dir) Then IO.Directory.Delete(dir, True)
        ScreenTests.Started()
        Dim g As GameClass = DrawMod.TGame
        Assert.True(IO.Directory.Exists(dir)) ' else the event would stop on its failure message
        ' Exec code 257 is run directly with these arguments, and the file it writes must begin
        ' with the PDF signature.
        g.EventRelatedObj.DoExec(0, 257, "", "freshcopy", "Report", "0", "")
        Assert.Equal("%PDF", IO.File.ReadAllText(dir & "/freshcopy.pdf").Substring(0, 4))
    End Sub

    <Fact>
    Public Sub EventCommandsActOnTheArgumentsTheEventGives()
        Dim g As GameClass = NewGame()
        g.Data.AddLocType()
        g.Data.AddLoc(2, 2, 0)
        g.Data.AddEvent()
        Dim ev As EventClass = g.Data.EventObj(0)
        ' CommandCounter holds the last index, so 2 means three lines, matching ReDim
        ' CommandList(2).
        ev.CommandCounter = 2
        ReDim ev.CommandList(2)
        ExecLine(ev, 0, 272, "3", "7", "-1", "0") ' ExecAreaSet: area slot 3 to 7 on every hex
        ExecLine(ev, 1, 313, "0", "2", "25") ' ExecSetLIS: location 0 sends 25 of item 2
        ExecLine(ev, 2, 266, "Reinforcements", "1") ' ExecSetUDSpopupText
        ' Running event 0 carries out its three lines in order; hex 5,5 stands for any hex, and
        ' tempLIS is read at the entry FindNr gives for item 2.
        g.EventRelatedObj.DoCheckSpecificEvent(0)
        Assert.Equal(7, g.Data.MapObj(0).HexObj(5, 5).AreaCode(3))
        Assert.Equal(25, g.Data.LocObj(0).tempLIS.Weight(g.Data.LocObj(0).tempLIS.FindNr(2)))
        Assert.Equal("Reinforcements", g.EditObj.UDSpopupText)
        Assert.Equal(1, g.EditObj.UDSpopupMode)
    End Sub

    <Fact>
    Public Sub PlayOpensTheScreensTheScenarioAsksForAndEachGoesBack()
        Dim d As GameClass = NewGame()
        d.Data.RuleVar(839) = 1
        d.Data.Round = 0
        d.Data.AddEvent()
        d.Data.AddEvent()
        d.Data.AddStringList()
        With d.Data.StringListObj(0)
            For c As Integer = 0 To 3
                .AddCol(c, "Col " & c)
            Next
            .AddRowWithData("1", "0", "", "0") ' a cinematics page; as a management tab, event 0's page
        End With
        d.Data.RuleVar(971) = d.Data.StringListObj(0).ID
        d.Data.RuleVar(441) = d.Data.StringListObj(0).ID
        d.Data.RuleVar(442) = 1
        ' Saved and zipped into the scenarios folder so the main menu lists it as a row; it is
        ' deleted at the end.
        d.Data.serialize(d.AppPath & "scenarios/screens19.dc4")
        d.HandyFunctionsObj.ZipFile(d.AppPath & "scenarios/screens19.dc4")
        Dim f As Form1 = SetupOf("screens19.dc4")
        Dim g As GameClass = DrawMod.TGame
        ' The setup and turn buttons sit on a 1024 by 768 area centred on the screen, and x0, y0
        ' are its top-left corner.
        Dim x0 As Integer = (g.ScreenWidth - 1024) \ 2, y0 As Integer = (g.ScreenHeight - 768) \ 2
        ScreenTests.Click(f, x0 + 860, y0 + 735) ' START
        ScreenTests.Click(f, x0 + 450, y0 + 727) ' LOGIN
        ScreenTests.Click(f, x0 + 505, y0 + 727) ' START TURN
        ' After START, LOGIN and START TURN, the list named by RuleVar 971 is expected to open the
        ' cinematics screen before the play screen.
        Assert.IsType(Of DynamicCinematicsScreenClass)(f.Screeny)
        ScreenTests.Click(f, 10, 10) ' past the only page
        Assert.IsType(Of PlayScreenClass2)(f.Screeny)
        g.HandyFunctionsObj.AddMessageForOne("Orders from above", 0, -1, -1, "") ' Report opens only on a message
        Dim kinds() As Type = {GetType(EventScreenClass), GetType(StatsScreenClass), GetType(ManagementScreenClass), GetType(RandomScreenClass2)}
        For k As Integer = 0 To 3
            ' The buttons run leftward 84 pixels apart from slot 7 below ScreenWidth - 320, and +
            ' 40 aims at a button's middle; with width 1024, Report (k 0) is clicked at 704 - 588
            ' + 40 = 156 and Stats at 704 - 672 + 40 = 72.
            ScreenTests.Click(f, g.ScreenWidth - 320 - (7 + k) * 84 + 40, 15) ' Report, Stats, Manage, Random
            Assert.IsType(kinds(k), f.Screeny)
            ' Escape must bring each screen back to the play screen before the next button is
            ' tried.
            ScreenTests.Key(f, Keys.Escape)
            Assert.IsType(Of PlayScreenClass2)(f.Screeny)
        Next
        IO.File.Delete(g.AppPath & "scenarios/screens19.dc4")
    End Sub

    <Fact>
    Public Sub DescriptionEditedInTheLongTextDialogIsKeptInTheSavedScenario()
        Dim f As Form1 = SetupOf("Small Front.dc4")
        Dim g As GameClass = DrawMod.TGame
        ' SIMPLE EDITOR sits at 310, 735 in the centred 1024 by 768 setup layout.
        ScreenTests.Click(f, (g.ScreenWidth - 1024) \ 2 + 310, (g.ScreenHeight - 768) \ 2 + 735) ' SIMPLE EDITOR
        Assert.IsType(Of SimpleEditScreenClass)(f.Screeny)
        ScreenTests.Click(f, 100, 50 + 198) ' the dashboard's Troop types
        ScreenTests.Click(f, 520, 54) ' Add
        ScreenTests.Click(f, 520, 162) ' Description of the added one
        ' The long text dialog is a Form2, and the last open one is taken as the dialog just
        ' opened; its first text box and OK button are driven directly.
        Dim dialog As Form2 = Application.OpenForms.OfType(Of Form2)().Last()
        dialog.Controls.OfType(Of TextBox)().First().Text = "Hold the hills."
        dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
        ' OK must leave the main form enabled again.
        Assert.True(f.Enabled)
        Dim fn As String = g.AppPath & "scenarios/described19.dc4"
        ' Saving, zipping and loading the scenario back shows that the description goes through
        ' the file, not only through the data in memory.
        g.Data.serialize(fn)
        g.HandyFunctionsObj.ZipFile(fn)
        g.Data.LoadGame = "scenarios/described19.dc4"
        g.HandyFunctionsObj.LoadGameNow()
        IO.File.Delete(fn)
        ' The added troop type is the last one, so SFTypeCounter still points at it after loading.
        Assert.Equal("Hold the hills.", g.Data.SFTypeObj(g.Data.SFTypeCounter).Description)
    End Sub

    <Fact>
    Public Sub LogicStringsKeepNamesWithCheAndTheSignOfNegativeValues()
        Dim g As GameClass = NewGame()
        g.Data.AddStringList() ' flags
        g.Data.AddStringList() ' values by name
        With g.Data.StringListObj(1)
            .AddCol(0, "Name")
            .AddCol(1, "Value")
            .AddRowWithData("archers", "7")
            .AddRowWithData("loss", "-3")
        End With
        ' Both lists are passed by ID; names in the string are read from the Name and Value
        ' columns of the second list, and archers must be read whole as 7; 10-loss is 10 - (-3) =
        ' 13, 2*-loss is 2 * 3 = 6 because the minus negates the -3 read, 0==loss is false (0) and
        ' loss<=-3 true (1).
        Dim flags As Integer = g.Data.StringListObj(0).ID, values As Integer = g.Data.StringListObj(1).ID
        Assert.Equal(7, g.EventRelatedObj.CheckLogicStringStart(flags, values, "archers", 0))
        Assert.Equal(13, g.EventRelatedObj.CheckLogicStringStart(flags, values, "10-loss", 0))
        Assert.Equal(6, g.EventRelatedObj.CheckLogicStringStart(flags, values, "2*-loss", 0))
        Assert.Equal(0, g.EventRelatedObj.CheckLogicStringStart(flags, values, "0==loss", 0))
        Assert.Equal(1, g.EventRelatedObj.CheckLogicStringStart(flags, values, "loss<=-3", 0))
    End Sub

    <Fact>
    Public Sub JoinAreaSendsFleeingUnitsToTheirOldOwnersHexes()
        Dim g As GameClass = NewGame()
        Dim u As Integer = AddTroops(g, 3, 3, 0, 10)
        g.Data.MapObj(0).HexObj(3, 3).AreaCode(0) = 5 ' joined to regime 1
        g.Data.MapObj(0).HexObj(4, 3).AreaCode(0) = 7 ' nearest target, but regime 1's
        g.Data.MapObj(0).HexObj(1, 3).AreaCode(0) = 7 ' regime 0's
        ' Exec code 14 runs on area code 5 handed to regime 1, and the unit of regime 0 standing
        ' there must flee to an area-7 hex.
        Dim ev As Integer = MessageScreensTests.AddExecEvent(g, 14, "0", "5", "1", "7") ' ExecJoinArea
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        ' The unit ends at 1,3, its own regime's area-7 hex, though 4,3 is nearer.
        Assert.Equal(1, g.Data.UnitObj(u).X)
        Assert.Equal(3, g.Data.UnitObj(u).Y)
    End Sub

    <Fact>
    Public Sub LogicStringDivisionByAZeroValueLeavesTheLeftSide()
        Dim g As GameClass = NewGame()
        g.Data.AddStringList() ' flags
        g.Data.AddStringList() ' values by name
        With g.Data.StringListObj(1)
            .AddCol(0, "Name")
            .AddCol(1, "Value")
            .AddRowWithData("towns", "0")
        End With
        ' towns is 0, so 10/towns would divide by zero, and the expected result is the left side
        ' unchanged, 10.
        Assert.Equal(10, g.EventRelatedObj.CheckLogicStringStart(g.Data.StringListObj(0).ID, g.Data.StringListObj(1).ID, "10/towns", 0))
    End Sub

    <Fact>
    Public Sub CheckSqrt3TreatsADivisorOf0As1()
        Dim g As GameClass = NewGame()
        Assert.Equal("2", g.EventRelatedObj.DoCheck(235, "16", "0", "2", "1")) ' 16 / 0, two square roots, times 1
    End Sub

    <Fact>
    Public Sub ChangeUnitRegimeTakesTheUnitsOwnHex()
        Dim g As GameClass = NewGame()
        Dim u As Integer = AddTroops(g, 2, 3, 0, 10)
        g.Data.AddEvent()
        Dim ev As EventClass = g.Data.EventObj(0)
        ev.CommandCounter = 0
        ReDim ev.CommandList(0)
        ExecLine(ev, 0, 133, u.ToString, "1") ' ExecChangeUnitRegime: the unit goes over to regime 1
        g.EventRelatedObj.DoCheckSpecificEvent(0)
        Assert.Equal(1, g.Data.UnitObj(u).Regime)
        Assert.Equal(1, g.Data.MapObj(0).HexObj(2, 3).Regime)
        Assert.Equal(0, g.Data.MapObj(0).HexObj(1, 0).Regime) ' not the hex at x = new regime
    End Sub

    <Fact>
    Public Sub RemoveTroopsOnAHexBearsAUnitOffTheMap()
        Dim g As GameClass = NewGame()
        AddTroops(g, 2, 2, 0, 10)
        ' The second unit is taken off the map by hand, out of its hex list and set to -1, -1, so
        ' the exec's pass over units must get past a unit on no hex.
        Dim away As Integer = AddTroops(g, 5, 5, 1, 10)
        g.Data.MapObj(0).HexObj(5, 5).RemoveUnitFromList(away) ' off the map, carried by none
        g.Data.UnitObj(away).X = -1
        g.Data.UnitObj(away).Y = -1
        Dim ev As Integer = MessageScreensTests.AddExecEvent(g, 57, "2", "2", "-1", "100") ' ExecRemoveTroops: all at 2,2
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        ' A UnitCounter of -1 means the hex's unit list is empty, so every unit on 2,2 was
        ' removed.
        Assert.Equal(-1, g.Data.MapObj(0).HexObj(2, 2).UnitCounter)
    End Sub

    <Fact>
    Public Sub CheckPreDefInAnEventGetsItsPredefNumber()
        Dim g As GameClass = NewGame()
        AddTroops(g, 1, 1, 0, 10)
        Dim u As Integer = AddTroops(g, 2, 2, 0, 10)
        g.Data.UnitObj(u).PreDef = 5
        ' The first line of an exec-0 event is rewritten by hand as a check line of type 2, code
        ' 74, whose one numeric argument sits in columns 4 and 5 as ExecLine lays them out.
        Dim ev As Integer = MessageScreensTests.AddExecEvent(g, 0)
        With g.Data.EventObj(ev).CommandList(0)
            .Data(0, 0) = "2" : .Data(0, 1) = "74" ' CheckPreDef(5)
            .Data(0, 4) = "4" : .Data(0, 5) = "5"
        End With
        ' GetItemValue2 must give the number of the unit with PreDef 5, not that of the unit added
        ' first.
        Assert.Equal(u.ToString, g.EventRelatedObj.GetItemValue2(ev, 0, 0))
    End Sub

    <Fact>
    Public Sub CheckLibVarLandscapeAndRoadInAnEventReadTheNamedVariable()
        Dim g As GameClass = NewGame()
        g.Data.AddLibrary()
        g.Data.LibraryObj(0).name = "Terrain"
        g.Data.AddLibVar(0)
        ' Both variables belong to library 0 and instance 0 and differ in type and name, so each
        ' check must pick its own variable.
        With g.Data.LibVarObj(0)
            .type = NewEnums.LibVarType.Landscape : .name = "Cover" : .value = 7 : .instanceId.id = 0
        End With
        g.Data.AddLibVar(0)
        With g.Data.LibVarObj(1)
            .type = NewEnums.LibVarType.Road : .name = "Speed" : .value = 4 : .instanceId.id = 0
        End With
        Dim ev As Integer = MessageScreensTests.AddExecEvent(g, 0)
        With g.Data.EventObj(ev).CommandList(0)
            .Data(0, 0) = "2" : .Data(0, 1) = "173" ' CheckLibVarLandscape(0, "Terrain", "Cover")
            .Data(0, 4) = "4" : .Data(0, 5) = "0" : .Data(0, 7) = "8" : .Data(0, 8) = "Terrain" : .Data(0, 10) = "8" : .Data(0, 11) = "Cover"
        End With
        Assert.Equal("7", g.EventRelatedObj.GetItemValue2(ev, 0, 0))
        ' Only the code and the variable name change; the instance and library arguments stay as
        ' set above.
        With g.Data.EventObj(ev).CommandList(0)
            .Data(0, 1) = "177" : .Data(0, 11) = "Speed" ' CheckLibVarRoad(0, "Terrain", "Speed")
        End With
        Assert.Equal("4", g.EventRelatedObj.GetItemValue2(ev, 0, 0))
    End Sub

    <Fact>
    Public Sub ModifyAttackScoreScalesByItsModifier()
        Dim g As GameClass = NewGame()
        Dim ev As Integer = MessageScreensTests.AddExecEvent(g, 139, "0", "-1", "0", "50") ' ExecModifyAttackScore: type 0 versus group 0 at half
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        ' 20 is type 0's attack power against group 0 after the 50 modifier is applied.
        Assert.Equal(20, g.Data.SFTypeObj(0).AttackPower(0))
    End Sub

    <Fact>
    Public Sub AddHistoricalUnitPutsANewPartUnderTheHQOfItsFormation()
        Dim g As GameClass = NewGame()
        ' The model unit has no hex and PreDef 5, the number the division's SubParts(0) names
        ' below.
        Dim model As Integer = AddTroops(g, -1, -1, 0, 10)
        g.Data.UnitObj(model).PreDef = 5
        For h As Integer = 0 To 2
            g.Data.AddHistoricalUnit()
            g.Data.HistoricalUnitObj(h).TempRegime = 0
            g.Data.HistoricalUnitObj(h).Type = If(h < 2, 8, 5) ' two corps and a division
        Next
        g.Data.HistoricalUnitObj(2).SubParts(0) = 5
        Dim corpsA As Integer = AddTroops(g, 0, 0, 0, 10)
        Dim corpsB As Integer = AddTroops(g, 3, 6, 0, 10)
        For Each hq As Integer In {corpsA, corpsB}
            g.Data.UnitObj(hq).IsHQ = True
            ' hq - corpsA gives 0 for corps A and 1 for corps B, as B is added right after A,
            ' matching the two corps entries.
            g.Data.UnitObj(hq).Historical = hq - corpsA
        Next
        ' The division already has a part serving under corps A.
        Dim part As Integer = AddTroops(g, 0, 1, 0, 10)
        g.Data.UnitObj(part).Historical = 2
        g.Data.UnitObj(part).HQ = corpsA
        Dim ev As Integer = MessageScreensTests.AddExecEvent(g, 110, "3", "6", g.Data.HistoricalUnitObj(2).ID.ToString, "0") ' ExecAddHistoricalUnit: the division's part, at corps B
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        ' Exactly one unit is added, and though the event places it at 3,6 where corps B stands,
        ' its HQ is corps A, the HQ of its formation's existing part.
        Assert.Equal(part + 1, g.Data.UnitCounter)
        Assert.Equal(corpsA, g.Data.UnitObj(g.Data.UnitCounter).HQ)
    End Sub
End Class
