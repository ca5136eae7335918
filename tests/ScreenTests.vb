Imports System.Reflection

''' <summary>
''' The screens as Form1 switches them: the form is started and fed clicks and keys through its own
''' handlers, and the screen it then shows is checked.
''' </summary>
Public Class ScreenTests
    Private Shared Sub Raise(ByVal f As Form1, ByVal handler As String, ByVal e As EventArgs)
        GetType(Form1).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, New Object() {f, e})
    End Sub

    Friend Shared Sub Click(ByVal f As Form1, ByVal x As Integer, ByVal y As Integer)
        Raise(f, "Form1_Mousedown", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
        Raise(f, "Form1_Mouseup", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    Private Shared Sub Key(ByVal f As Form1, ByVal k As Keys)
        Raise(f, "Form1_Keydown", New KeyEventArgs(k))
    End Sub

    ''' <summary>A started form showing the main menu (the intro cinematics skipped with Esc).</summary>
    Friend Shared Function Started() As Form1
        Dim f As New Form1()
        Raise(f, "Timer1_Tick", EventArgs.Empty)
        If TypeOf f.Screeny Is CinematicsScreenClass Then Key(f, Keys.Escape)
        Return f
    End Function

    ''' <summary>Writes a small two-sided scenario (new look, not started) to scenarios/ and returns its file name.</summary>
    Private Shared Function WriteScenario() As String
        Dim g As New GameClass()
        g.Data = New DataClass(8, 8, True)
        g.Data.AddRegime()
        g.Data.AddRegime()
        g.Data.AddPeople()
        g.Data.AddSFType()
        g.Data.RegimeObj(0).People = 0
        g.Data.RegimeObj(1).People = 0
        g.Data.RuleVar(839) = 1
        g.Data.Round = 0
        For x As Integer = 0 To 8
            For y As Integer = 0 To 8
                g.Data.MapObj(0).HexObj(x, y).Regime = If(x < 4, 0, 1)
            Next
        Next
        IO.Directory.CreateDirectory(g.AppPath & "scenarios")
        Dim name As String = "screentest.dc4"
        g.Data.serialize(g.AppPath & "scenarios/" & name)
        g.HandyFunctionsObj.ZipFile(g.AppPath & "scenarios/" & name)
        Return name
    End Function

    ''' <summary>Opens the setup of the scenario written by WriteScenario from the main menu.</summary>
    Private Shared Function SetupShown() As Form1
        Dim name As String = WriteScenario()
        Dim f As Form1 = Started()
        Dim g As GameClass = DrawMod.TGame
        Dim files() As String = IO.Directory.GetFiles(g.AppPath & "scenarios", "*.dc4")
        Dim row As Integer = Array.IndexOf(files, IO.Path.Combine(g.AppPath & "scenarios", name))
        Dim rows As Integer = files.Length + 4
        Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 40 * rows) \ 2) + 40 * row + 16)
        Return f
    End Function

    <Fact>
    Public Sub StartupShowsTheMainMenu()
        Dim f As Form1 = Started()
        Assert.IsType(Of FirstScreenClass2)(f.Screeny)
    End Sub

    <Fact>
    Public Sub SetupStartsTheGameLoopWhichOpensThePlayScreen()
        Dim f As Form1 = SetupShown()
        Dim g As GameClass = DrawMod.TGame
        Dim x0 As Integer = (g.ScreenWidth - 1024) \ 2, y0 As Integer = (g.ScreenHeight - 768) \ 2
        Assert.Equal(1, g.Data.RegimeCounter)
        Click(f, x0 + 860, y0 + 735) ' START
        Assert.IsType(Of GameLoopScreenClass2)(f.Screeny)
        Assert.Equal(1, g.Data.Round)
        Assert.Equal(0, g.Data.Turn)
        Click(f, x0 + 450, y0 + 727) ' LOGIN
        Click(f, x0 + 505, y0 + 727) ' START TURN
        Assert.IsType(Of PlayScreenClass2)(f.Screeny)
    End Sub

    <Fact>
    Public Sub ClassicGameLoopLoginClearsTheOldButtons()
        Started()
        Dim g As GameClass = DrawMod.TGame
        g.Data.LoadGame = "scenarios/Small Front.dc4"
        g.HandyFunctionsObj.LoadGameNow()
        g.Data.RuleVar(839) = 0
        g.Data.Round = 1
        Dim w As New GameLoopMainWindowClass(g)
        w.EnterTurn()
        ' Save & Quit stands at 530-630; after login, beside the new Start Turn (455-555), the background shows again.
        Assert.NotEqual(w.BackBitmap.GetPixel(600, 727), w.Paint().GetPixel(600, 727))
        w.HandleMouseClick(450, 727, 1) ' Login
        Assert.Equal(w.BackBitmap.GetPixel(600, 727), w.Paint().GetPixel(600, 727))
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
    Public Sub SetupEditButtonOpensTheEditorAndBackReturnsToTheMenu()
        Dim f As Form1 = SetupShown()
        Dim g As GameClass = DrawMod.TGame
        Dim x0 As Integer = (g.ScreenWidth - 1024) \ 2, y0 As Integer = (g.ScreenHeight - 768) \ 2
        Key(f, Keys.Escape) ' Back
        Assert.IsType(Of FirstScreenClass2)(f.Screeny)
        Assert.True(g.EditObj.ShowInitialMenu)
        Dim f2 As Form1 = SetupShown()
        Click(f2, x0 + 175, y0 + 735) ' EDIT
        Assert.IsType(Of MainEditScreenClass)(f2.Screeny)
    End Sub

    <Fact>
    Public Sub CreditsOpenAsAPopupOverTheMenuAndEscClosesThem()
        Dim f As Form1 = Started()
        Dim g As GameClass = DrawMod.TGame
        Dim rows As Integer = 4
        If IO.Directory.Exists(g.AppPath & "scenarios") Then rows += IO.Directory.GetFiles(g.AppPath & "scenarios", "*.dc4").Length
        Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 40 * rows) \ 2) + 40 * (rows - 2) + 16) ' CREDITS
        Assert.IsType(Of MessagePopUpScreenClass2)(f.Screeny)
        Assert.IsType(Of FirstScreenClass2)(f.StoredScreeny)
        Key(f, Keys.Escape)
        Assert.IsType(Of FirstScreenClass2)(f.Screeny)
    End Sub
End Class
