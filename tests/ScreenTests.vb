Imports System.Reflection

''' <summary>
''' The screens as Form1 switches them: the form is started and fed clicks and keys through its own
''' handlers, and the screen it then shows is checked.
''' </summary>
Public Class ScreenTests
    Implements IDisposable

    Private Shared Sub Raise(ByVal f As Form1, ByVal handler As String, ByVal e As EventArgs)
        GetType(Form1).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, New Object() {f, e})
    End Sub

    Friend Shared Sub Click(ByVal f As Form1, ByVal x As Integer, ByVal y As Integer, Optional ByVal button As MouseButtons = MouseButtons.Left)
        Raise(f, "Form1_Mousedown", New MouseEventArgs(button, 1, x, y, 0))
        Raise(f, "Form1_Mouseup", New MouseEventArgs(button, 1, x, y, 0))
    End Sub

    Friend Shared Sub Key(ByVal f As Form1, ByVal k As Keys)
        Raise(f, "Form1_Keydown", New KeyEventArgs(k))
    End Sub

    Friend Shared Sub Tick(ByVal f As Form1)
        Raise(f, "Timer1_Tick", EventArgs.Empty)
    End Sub

    ''' <summary>A started form showing the main menu (the intro cinematics skipped with Esc).</summary>
    Friend Shared Function Started() As Form1
        Dim f As New Form1()
        Raise(f, "Timer1_Tick", EventArgs.Empty)
        If TypeOf f.Screeny Is CinematicsScreenClass Then Key(f, Keys.Escape)
        Return f
    End Function

    ''' <summary>Writes TestGame's two-sided scenario (new look, not started), changed by change, to scenarios/ and returns its file name.</summary>
    Private Shared Function WriteScenario(Optional ByVal change As Action(Of GameClass) = Nothing) As String
        Dim g As GameClass = NewGame()
        g.Data.RuleVar(839) = 1
        g.Data.Round = 0
        If Not IsNothing(change) Then change(g)
        IO.Directory.CreateDirectory(g.AppPath & "scenarios")
        Dim name As String = "screentest.dc4"
        g.Data.serialize(g.AppPath & "scenarios/" & name)
        g.HandyFunctionsObj.ZipFile(g.AppPath & "scenarios/" & name)
        Return name
    End Function

    ''' <summary>Opens the setup of the scenario written by WriteScenario from the main menu.</summary>
    Private Shared Function SetupShown(Optional ByVal change As Action(Of GameClass) = Nothing) As Form1
        Dim name As String = WriteScenario(change)
        Dim f As Form1 = Started()
        Dim g As GameClass = DrawMod.TGame
        Dim files() As String = IO.Directory.GetFiles(g.AppPath & "scenarios", "*.dc4")
        Dim row As Integer = Array.IndexOf(files, IO.Path.Combine(g.AppPath & "scenarios", name))
        Dim rows As Integer = files.Length + 4
        Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 40 * rows) \ 2) + 40 * row + 16)
        Return f
    End Function

    ''' <summary>Starts the scenario written by WriteScenario from its setup and opens regime 0's first turn.</summary>
    Private Shared Function TurnShown(ByVal change As Action(Of GameClass)) As Form1
        Dim f As Form1 = SetupShown(change)
        Dim g As GameClass = DrawMod.TGame
        Dim x0 As Integer = (g.ScreenWidth - 1024) \ 2, y0 As Integer = (g.ScreenHeight - 768) \ 2
        Click(f, x0 + 860, y0 + 735) ' START
        Click(f, x0 + 450, y0 + 727) ' LOGIN
        Click(f, x0 + 505, y0 + 727) ' START TURN
        Return f
    End Function

    <Fact>
    Public Sub StartupShowsTheMainMenu()
        Dim f As Form1 = Started()
        Assert.IsType(Of FirstScreenClass2)(f.Screeny)
    End Sub

    ''' <summary>The started game with SMALL FRONT loaded, classic look, in round 1.</summary>
    Private Function ClassicSmallFrontRound1() As GameClass
        Started()
        Dim g As GameClass = DrawMod.TGame
        g.Data.LoadGame = "scenarios/Small Front.dc4"
        g.HandyFunctionsObj.LoadGameNow()
        g.Data.RuleVar(839) = 0
        g.Data.Round = 1
        Return g
    End Function

    <Fact>
    Public Sub ClassicGameLoopLoginClearsTheOldButtons()
        Dim g As GameClass = ClassicSmallFrontRound1()
        Dim w As New GameLoopMainWindowClass(g)
        w.EnterTurn()
        ' Save & Quit stands at 530-630; after login, beside the new Start Turn (455-555), the background shows again.
        Assert.NotEqual(w.BackBitmap.GetPixel(600, 727), w.Paint().GetPixel(600, 727))
        w.HandleMouseClick(450, 727, 1) ' Login
        Assert.Equal(w.BackBitmap.GetPixel(600, 727), w.Paint().GetPixel(600, 727))
    End Sub

    <Fact>
    Public Sub ClassicMessageOfMoreLinesThanItsTextPartsShowsTheFirstOnes()
        Dim g As GameClass = ClassicSmallFrontRound1()
        g.HandyFunctionsObj.AddMessageForAll(String.Join("#", Enumerable.Range(0, 25).Select(Function(i) "Line " & i)), -1, -1, "")
        Dim w As New GameLoopMainWindowClass(g)
        w.ViewMessage() ' a heading and 24 lines, for 21 text parts
        Assert.Equal(21, w.SubPartList.OfType(Of TextPartClass).Count())
    End Sub

    <Fact>
    Public Sub ChallengeOfAScenarioWithoutHumansMakesTwoSidesHuman()
        Started()
        Dim g As GameClass = DrawMod.TGame
        g.Data = NewGame().Data
        g.Data.RegimeObj(0).AI = True
        g.Data.RegimeObj(1).AI = True
        g.EditObj.PbemGameSetup = PbemGameSetupPhase.MakingChallenge
        Dim w As New IntroWindowClass2(g)
        g.EditObj.PbemGameSetup = PbemGameSetupPhase.None
        Assert.Equal({1, 2}, {g.Data.RegimeObj(0).PbemPlayer, g.Data.RegimeObj(1).PbemPlayer})
        Assert.False(g.Data.RegimeObj(0).AI Or g.Data.RegimeObj(1).AI)
    End Sub

    <Fact>
    Public Sub SetupWithTheShroudRowsStillTogglesUncertainty()
        Started()
        Dim g As GameClass = DrawMod.TGame
        g.Data = NewGame().Data
        g.Data.RuleVar(353) = 0 ' SHROUD and SHROUD PEEK are offered
        Dim w As New IntroWindowClass2(g)
        Dim boxes As New List(Of Point)
        For i As Integer = 0 To w.SubPartCounter
            If TypeOf w.SubPartList(i) Is BradatroRadioPartClass Then boxes.Add(New Point(w.SubPartX(i) + 17, w.SubPartY(i) + 17))
        Next
        Dim was As Boolean = g.Data.UncertaintyOn
        For Each p As Point In boxes
            w.HandleMouseClick(p.X, p.Y, 1)
        Next
        Assert.NotEqual(was, g.Data.UncertaintyOn)
    End Sub

    <Fact>
    Public Sub EndTurnOnThePlayScreenPassesTheTurnToTheNextRegime()
        Dim f As Form1 = SetupShown()
        Dim g As GameClass = DrawMod.TGame
        Dim x0 As Integer = (g.ScreenWidth - 1024) \ 2, y0 As Integer = (g.ScreenHeight - 768) \ 2
        Click(f, x0 + 860, y0 + 735) ' START
        For turn As Integer = 0 To 1
            Click(f, x0 + 450, y0 + 727) ' LOGIN
            Click(f, x0 + 505, y0 + 727) ' START TURN
            Assert.IsType(Of PlayScreenClass2)(f.Screeny)
            Click(f, g.ScreenWidth - 360, 15) ' End turn
            Assert.IsType(Of GameLoopScreenClass2)(f.Screeny)
            Assert.Equal(1 - turn, g.Data.Turn)
            Assert.Equal(1 + turn, g.Data.Round)
        Next
    End Sub

    <Fact>
    Public Sub LoginInTheGameLoopRunsTheScenariosLoginEvent()
        Dim f As Form1 = SetupShown(Sub(sg)
                                        ' EXEC ExecMessage(regime 0, none, keep description, no picture), checked at login (mode 4).
                                        Dim e As Integer = MessageScreensTests.AddExecEvent(sg, 11, "0", "-1", "0", "-1")
                                        With sg.Data.EventObj(e)
                                            .CheckMode = 4
                                            .CommandList(0).DataString = "Reinforcements are near."
                                        End With
                                    End Sub)
        Dim g As GameClass = DrawMod.TGame
        Dim x0 As Integer = (g.ScreenWidth - 1024) \ 2, y0 As Integer = (g.ScreenHeight - 768) \ 2
        Click(f, x0 + 860, y0 + 735) ' START
        Assert.Equal(-1, g.Data.RegimeObj(0).MessCounter)
        Click(f, x0 + 450, y0 + 727) ' LOGIN
        Assert.Equal(0, g.Data.RegimeObj(0).MessCounter)
        Assert.Equal("Reinforcements are near.", g.Data.RegimeObj(0).MessString(0))
    End Sub

    <Fact>
    Public Sub AfterEndTurnTheNextRegimesLoginShowsItsReport()
        Dim f As Form1 = TurnShown(Nothing)
        Dim g As GameClass = DrawMod.TGame
        Dim x0 As Integer = (g.ScreenWidth - 1024) \ 2, y0 As Integer = (g.ScreenHeight - 768) \ 2
        g.HandyFunctionsObj.AddMessageForOne("Attacked at dawn", 1, -1, -1, "")
        Click(f, g.ScreenWidth - 360, 15) ' End turn
        Click(f, x0 + 450, y0 + 727) ' LOGIN
        Click(f, x0 + 505, y0 + 727) ' START TURN: the report comes first
        Assert.IsType(Of GameLoopScreenClass2)(f.Screeny)
        Dim area As TextAreaClass2 = f.Screeny.GetWindow(GetType(GameLoopMainWindowClass)).SubPartList.OfType(Of TextAreaClass2).First()
        Assert.Contains("Attacked at dawn", area.ListObj(0).ListName)
    End Sub

    <Fact>
    Public Sub EscOnTheSetupReturnsToTheMenu()
        Dim f As Form1 = SetupShown()
        Key(f, Keys.Escape) ' Back
        Assert.IsType(Of FirstScreenClass2)(f.Screeny)
        Assert.True(DrawMod.TGame.EditObj.ShowInitialMenu)
    End Sub

    <Fact>
    Public Sub CreditsOpenAsAPopupOverTheMenuAndTheirOKClosesThem()
        Dim f As Form1 = Started()
        Dim g As GameClass = DrawMod.TGame
        Dim rows As Integer = 4
        If IO.Directory.Exists(g.AppPath & "scenarios") Then rows += IO.Directory.GetFiles(g.AppPath & "scenarios", "*.dc4").Length
        Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 40 * rows) \ 2) + 40 * (rows - 2) + 16) ' CREDITS
        Assert.IsType(Of MessagePopUpScreenClass2)(f.Screeny)
        Assert.IsType(Of FirstScreenClass2)(f.StoredScreeny)
        Click(f, f.Screeny.WindowX(0) + 420, f.Screeny.WindowY(0) + 640) ' OK
        Assert.IsType(Of FirstScreenClass2)(f.Screeny)
    End Sub

    ''' <summary>Clicks the middle of hex x, y on the screen's map.</summary>
    Private Shared Sub ClickHex(ByVal f As Form1, ByVal x As Integer, ByVal y As Integer, Optional ByVal button As MouseButtons = MouseButtons.Left)
        Dim s As ScreenClass = f.Screeny
        For i As Integer = 0 To s.WindowCounter
            If TypeOf s.WindowList(i) Is MapWindowClass Or TypeOf s.WindowList(i) Is MapWindowClass2 Then
                Dim m As MapPartClass = s.WindowList(i).SubPartList(0)
                Dim p As Point = m.HexPos(x, y)
                Click(f, s.WindowX(i) + p.X + m.StepW() \ 2, s.WindowY(i) + p.Y + m.StepH() \ 2, button)
            End If
        Next
    End Sub

    ''' <summary>Regime 0's unit (with its historical unit, as the map's orders need) at 1, 2; moves by left/right clicks.</summary>
    Private Shared Sub AddUnit(ByVal g As GameClass)
        g.Data.RuleVar(701) = 1
        AddTroops(g, 1, 2, 0, 10)
        g.Data.AddHistoricalUnit()
        g.Data.UnitObj(0).Historical = 0
    End Sub

    <Fact>
    Public Sub ClicksOnTheMapMoveTheSelectedUnit()
        Dim f As Form1 = TurnShown(AddressOf AddUnit)
        Dim g As GameClass = DrawMod.TGame
        ClickHex(f, 1, 2) ' select
        Assert.Equal(0, g.EditObj.UnitSelected)
        ClickHex(f, 2, 2, MouseButtons.Right) ' move there
        Assert.Equal(2, g.Data.UnitObj(0).X)
        Assert.Equal(2, g.Data.UnitObj(0).Y)
        Assert.Equal(90, g.Data.SFObj(g.Data.UnitObj(0).SFList(0)).Ap)
    End Sub

    <Fact>
    Public Sub SaveAndQuitKeepsTheGameWhichLoadGameOpensAgain()
        Dim f As Form1 = TurnShown(AddressOf AddUnit)
        Dim g As GameClass = DrawMod.TGame
        Dim x0 As Integer = (g.ScreenWidth - 1024) \ 2, y0 As Integer = (g.ScreenHeight - 768) \ 2
        Click(f, g.ScreenWidth - 360, 15) ' End turn: regime 1's turn in the game loop
        Dim fn As String = g.AppPath_SAVEGAMES & "screentest-save.dc4"
        IO.Directory.CreateDirectory(g.AppPath_SAVEGAMES)
        IO.File.Delete(fn)
        AnswerFileDialog(fn)
        Click(f, x0 + 580, y0 + 727) ' SAVE + QUIT
        Assert.IsType(Of FirstScreenClass2)(f.Screeny)
        Assert.Equal(-1, g.Data.UnitCounter)
        Dim rows As Integer = IO.Directory.GetFiles(g.AppPath & "scenarios", "*.dc4").Length
        AnswerFileDialog(fn)
        Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 40 * (rows + 4)) \ 2) + 40 * rows + 16) ' LOAD GAME
        Assert.IsType(Of GameLoopScreenClass2)(f.Screeny)
        Assert.Equal(1, g.Data.Round)
        Assert.Equal(1, g.Data.Turn)
        Assert.Equal(0, g.Data.UnitCounter)
        Assert.Equal(1, g.Data.UnitObj(0).X)
        Assert.Equal(0, g.Data.MapObj(0).HexObj(1, 2).UnitList(0))
        Assert.Equal(1, g.Data.MapObj(0).HexObj(5, 4).Regime)
        Assert.Equal(10, g.Data.SFObj(g.Data.UnitObj(0).SFList(0)).Qty)
    End Sub

    <Fact>
    Public Sub ClassicPlayScreenSidePanelSelectsTheClickedUnit()
        Dim f As Form1 = TurnShown(Sub(sg)
                                       sg.Data.RuleVar(839) = 0
                                       AddTroops(sg, 1, 2, 0, 10)
                                       AddTroops(sg, 1, 2, 0, 10)
                                   End Sub)
        Dim g As GameClass = DrawMod.TGame
        Assert.IsType(Of PlayScreenClass)(f.Screeny)
        ClickHex(f, 1, 2)
        Assert.Equal(0, g.EditObj.UnitSelected)
        Click(f, g.ScreenWidth - 170, 86 + 16 + 16 + 8) ' the side panel's second unit
        Assert.Equal(1, g.EditObj.UnitSelected)
    End Sub

    ''' <summary>Opens the setup of TestGame's scenario and clicks EDIT, or SIMPLE EDITOR (which the scenario allows).</summary>
    Private Shared Function EditorShown(ByVal simple As Boolean) As Form1
        Dim f As Form1 = SetupShown(Sub(sg) sg.Data.SimpleEditor = simple)
        Dim g As GameClass = DrawMod.TGame
        Click(f, (g.ScreenWidth - 1024) \ 2 + If(simple, 310, 175), (g.ScreenHeight - 768) \ 2 + 735)
        Return f
    End Function

    ''' <summary>Clicks the editor bar's Save button at x, answers its dialog, and loads the file it saved.</summary>
    Private Shared Function SavedAndLoaded(ByVal f As Form1, ByVal x As Integer) As DataClass
        Dim g As GameClass = DrawMod.TGame
        Dim fn As String = g.AppPath_SAVEGAMES & "editortest.dc4"
        IO.Directory.CreateDirectory(g.AppPath_SAVEGAMES)
        IO.File.Delete(fn)
        AnswerFileDialog(fn)
        Click(f, x, 25) ' Save
        g.Data.LoadGame = fn
        g.HandyFunctionsObj.LoadGameNow()
        Return g.Data
    End Function

    <Fact>
    Public Sub OldEditorPaintsAHexOwnerThatTheSavedScenarioKeeps()
        Dim f As Form1 = EditorShown(False)
        Assert.IsType(Of MainEditScreenClass)(f.Screeny)
        Click(f, 370, 25) ' Map: its pencil panel, the map below it
        Click(f, 60, 50 + 30 + 16 + 3 * 16 + 8) ' pencil Owner (row 3); the first choice is regime 0
        ClickHex(f, 6, 2)
        Assert.Equal(0, SavedAndLoaded(f, 684).MapObj(0).HexObj(6, 2).Regime)
    End Sub

    <Fact>
    Public Sub HeightFillSetsTheStartHexsAreaOnly()
        Dim g As GameClass = NewGame()
        g.Data.MapObj(0).HexObj(1, 1).HeightLevel = 2
        g.Data.MapObj(0).HexObj(1, 2).HeightLevel = 2
        g.Data.MapObj(0).HexObj(6, 6).HeightLevel = 10
        g.SelectX = 1
        g.SelectY = 1
        Dim map As New MapWindowClass(g, 305, 220, -2)
        map.heightLevelFill(1)
        Assert.Equal(1, g.Data.MapObj(0).HexObj(1, 2).HeightLevel)
        Assert.Equal(0, g.Data.MapObj(0).HexObj(4, 4).HeightLevel) ' another area
        Assert.Equal(0, g.Data.MapObj(0).HexObj(6, 5).HeightLevel) ' beside the peak, away from the fill
        Assert.Equal(10, g.Data.MapObj(0).HexObj(6, 6).HeightLevel)
    End Sub

    <Fact>
    Public Sub TroopTypeEditorAddsATypeThatTheSavedScenarioKeeps()
        Dim f As Form1 = EditorShown(True)
        Dim g As GameClass = DrawMod.TGame
        Click(f, 100, 50 + 184 + 14) ' Troop types
        Assert.IsType(Of SimpleTroopTypeScreenClass)(f.Screeny)
        Click(f, 520, 54) ' Add
        Click(f, g.ScreenWidth - 70, g.ScreenHeight - 26) ' Back
        Assert.IsType(Of SimpleEditScreenClass)(f.Screeny)
        Dim d As DataClass = SavedAndLoaded(f, 684)
        Assert.Equal(1, d.SFTypeCounter)
        Assert.Equal("New troop type", d.SFTypeObj(1).Name)
    End Sub

    <Fact>
    Public Sub HistoricalUnitEditorAddsAUnitThatTheSavedScenarioKeeps()
        Dim f As Form1 = EditorShown(True)
        Dim g As GameClass = DrawMod.TGame
        Click(f, 100, 50 + 220 + 14) ' Historical units
        Assert.IsType(Of SimpleHisScreenClass)(f.Screeny)
        Click(f, 520, 54) ' Add
        Click(f, g.ScreenWidth - 70, g.ScreenHeight - 26) ' Back
        Dim d As DataClass = SavedAndLoaded(f, 684)
        Assert.Equal(0, d.HistoricalUnitCounter)
        Assert.Equal("New historical unit", d.HistoricalUnitObj(0).Name)
    End Sub

    <Fact>
    Public Sub SSEditorAddsAnEventPictureThatTheSavedScenarioKeeps()
        Dim f As Form1 = EditorShown(True)
        Dim g As GameClass = DrawMod.TGame
        IO.Directory.CreateDirectory(g.AppPath & "graphics")
        Using bmp As New Bitmap(4, 4)
            bmp.Save(g.AppPath & "graphics/screentest.png", Imaging.ImageFormat.Png)
        End Using
        Click(f, 100, 50 + 328 + 14) ' Graphics
        Assert.IsType(Of SS_ScreenClass)(f.Screeny)
        Click(f, 164, 25) ' Event pics
        AnswerFileDialog(g.AppPath & "graphics/screentest.png")
        Click(f, 520, 50 + 54) ' Add
        Dim d As DataClass = SavedAndLoaded(f, 476)
        Assert.Equal(0, d.EventPicCounter)
        Assert.Equal("screentest.png", d.EventPicName(0))
    End Sub

    ''' <summary>The timer that answers file dialogs for the running test.</summary>
    Private Shared Answerer As Timer

    ''' <summary>
    ''' Answers the next file dialog with file name fn: a timer ticks in the dialog's modal loop, types fn and
    ''' presses Save or Open. Any other window that opens in a modal loop after that, until the test ends, is closed, so the test waits on none.
    ''' </summary>
    Private Shared Sub AnswerFileDialog(ByVal fn As String)
        If Not IsNothing(Answerer) Then Answerer.Dispose()
        Dim answered As Boolean = False
        Answerer = New Timer With {.Interval = 50}
        AddHandler Answerer.Tick, Sub()
                                      For Each fm As Form In Application.OpenForms.Cast(Of Form).Where(Function(o) Not TypeOf o Is Form1).ToList()
                                          Dim all As List(Of Control) = AllControls(fm)
                                          Dim box As ComboBox = all.OfType(Of ComboBox).FirstOrDefault(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
                                          Dim ok As Button = all.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Save" Or b.Text.Replace("&", "") = "Open")
                                          If answered Or IsNothing(box) Or IsNothing(ok) Then
                                              fm.Close()
                                          Else
                                              answered = True
                                              box.Text = fn
                                              fm.BeginInvoke(New Action(AddressOf ok.PerformClick))
                                          End If
                                      Next
                                  End Sub
        Answerer.Start()
    End Sub

    ''' <summary>Ends the answerer with the test that started it: left ticking, it closes the next tests' windows.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not IsNothing(Answerer) Then Answerer.Dispose()
    End Sub

    Private Shared Function AllControls(ByVal c As Control) As List(Of Control)
        Dim l As New List(Of Control)
        For Each ch As Control In c.Controls
            l.Add(ch)
            l.AddRange(AllControls(ch))
        Next
        Return l
    End Function
End Class
