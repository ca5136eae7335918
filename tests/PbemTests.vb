' PBEM++ play against the stand-in server (stubs/PbemServer) started in-process on a free loopback port.
' The stand-in refuses the serial and login steps; a test that needs the lobby sets the logged-in
' state itself (the "login" cookie the stand-in reads, and the lobby's LoggedIn).
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

Public Class PbemTests
    Private Shared Sub Login(ByVal g As GameClass, ByVal url As String, ByVal name As String)
        g.EditObj.PbemServerUrl = url
        g.EditObj.PbemUserName = name
        g.EditObj.ServerCookieValue = "login=" & name & ";"
    End Sub

    ''' <summary>Runs command as popup 15 does, on a thread of its own (a POST waits forever on the test's own).</summary>
    Private Shared Sub Send(ByVal g As GameClass, ByVal command As ServerCommandType)
        g.EditObj.ServerCommand = command
        Dim client As New ServerClass(g)
        Dim t As New Threading.Thread(AddressOf client.Go)
        t.Start()
        t.Join()
    End Sub

    ''' <summary>Waits for the exchange of the server popup (15) shown.</summary>
    Private Shared Sub ServerPopupRun(ByVal f As Form1, ByVal g As GameClass)
        Assert.IsType(Of MessagePopUpScreenClass2)(f.Screeny)
        Assert.Equal(15, g.EditObj.PopupValue)
        CType(GetType(MessagePopUpScreenClass).GetField("ServerThread", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f.Screeny), Threading.Thread).Join(10000)
    End Sub

    ''' <summary>Waits for the server popup's exchange, then closes the popup with a click.</summary>
    Friend Shared Sub ServerPopupDone(ByVal f As Form1, ByVal g As GameClass)
        ServerPopupRun(f, g)
        ScreenTests.Click(f, 0, 0)
        ScreenTests.Tick(f)
    End Sub

    ''' <summary>Answers the next InputBox with text: a timer ticks in its modal loop, types text and presses OK.</summary>
    Private Shared Function AnswerInputBox(ByVal text As String) As Timer
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each fm As Form In Application.OpenForms.Cast(Of Form).Where(Function(o) Not TypeOf o Is Form1).ToList()
                                   t.Dispose()
                                   fm.Controls.OfType(Of TextBox).First().Text = text
                                   fm.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>The started game with a two-player PBEM++ scenario, logged in (by the test) as alice.</summary>
    Private Shared Function PbemGameAsAlice(ByVal url As String) As Form1
        Dim f As Form1 = ScreenTests.Started()
        Dim g As GameClass = DrawMod.TGame
        Login(g, url, "alice")
        g.Data = TestGame.NewGame().Data
        DrawMod.TGame = g
        g.Data.RegimeObj(0).PbemPlayer = 1
        g.Data.RegimeObj(1).PbemPlayer = 2
        Return f
    End Function

    ''' <summary>PBEM++ and REFRESH on the main menu; returns the number of scenarios, whose rows stand above the challenges.</summary>
    Private Shared Function RefreshedLobby(ByVal f As Form1, ByVal g As GameClass) As Integer
        Dim scenarios As Integer = IO.Directory.GetFiles(g.AppPath & "scenarios", "*.dc4").Length
        Dim rows As Integer = scenarios + 4
        ScreenTests.Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 40 * rows) \ 2) + 40 * (rows - 3) + 16) ' PBEM++
        rows = scenarios + 2
        ScreenTests.Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 40 * rows) \ 2) + 16) ' REFRESH
        ServerPopupDone(f, g)
        Return scenarios
    End Function

    <Fact>
    Public Sub EndTurnInAPbemGameUploadsItShowsTheServersRefusalAndEndsAtTheMainMenu()
        Dim url As String = ""
        Dim server As PbemServer.PbemServer = ServerClassTests.StartServer(url)
        Try
            Dim f As Form1 = ScreenTests.Started()
            Dim g As GameClass = DrawMod.TGame
            Login(g, url, "alice")
            g.Data = TestGame.NewGame().Data
            DrawMod.TGame = g
            g.Data.PbemGameID = 7
            g.Data.InTurn = True
            ' As PLAY TURN leaves them: its setup phase and the game's sides (regimes 0 and 1 human).
            g.EditObj.PbemGameSetup = PbemGameSetupPhase.PlayTurn
            g.EditObj.PbemChallengeMiscData = StrDup(56, "0") & "23000000"
            f.Screeny = New PlayScreenClass2(g, f)
            ScreenTests.Click(f, g.ScreenWidth - 360, 15) ' End turn
            Assert.IsType(Of GameLoopScreenClass2)(f.Screeny)
            Assert.Equal(ServerCommandType.UploadInstance, g.EditObj.ServerCommand)
            Assert.NotEmpty(g.EditObj.ServerUploadFile)
            ScreenTests.Tick(f)
            ServerPopupRun(f, g)
            Assert.StartsWith("The PBEM++ server refused", ServerClass.ResultText(g.EditObj))
            ScreenTests.Click(f, 0, 0) ' closes the popup: the next side is played on the other player's machine
            Assert.IsAssignableFrom(Of FirstScreenClass)(f.Screeny)
            Assert.Equal(-1, f.Screeny.WindowCounter) ' the menu rows, no setup over them
            ' SMALL FRONT from this menu sets up a plain game: Red, its AI side, stays AI.
            EventsAndScreensTests.ClickScenarioRow(f, "Small Front.dc4")
            Assert.True(g.Data.RegimeObj(1).AI)
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ChallengeWithAPasswordIsPrivateAndAcceptedOnlyWithIt()
        Dim url As String = ""
        Dim server As PbemServer.PbemServer = ServerClassTests.StartServer(url)
        Dim loggedIn As FieldInfo = GetType(FirstScreenClass).GetField("LoggedIn", BindingFlags.NonPublic Or BindingFlags.Static)
        Try
            Dim f As Form1 = PbemGameAsAlice(url)
            Dim g As GameClass = DrawMod.TGame
            g.EditObj.PbemGameSetup = PbemGameSetupPhase.MakingChallenge
            Dim w As New IntroWindowClass2(g)
            w.HandleMouseClick(500, 730, 1) ' password field
            g.EditObj.TextInputString = "secret"
            w.handleTimer()
            w.HandleMouseClick(800, 735, 1) ' CHALLENGE
            Send(g, g.EditObj.ServerCommand)
            Assert.Equal(ServerGenericReplyType.Succes, g.EditObj.ServerGenericReply)

            Login(g, url, "bob")
            loggedIn.SetValue(Nothing, True)
            Dim scenarios As Integer = RefreshedLobby(f, g)
            Assert.Equal("alice", g.EditObj.ServerChallengeList(0).challengerUserName)
            Assert.Equal(1, g.EditObj.ServerChallengeList(0).challengePrivate)
            Dim rows As Integer = scenarios + 3
            For Each password As String In {"", "secret"}
                Using AnswerInputBox(password)
                    ScreenTests.Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 40 * rows) \ 2) + 40 * (scenarios + 1) + 16) ' ACCEPT ... OF ALICE
                End Using
                ServerPopupRun(f, g)
                Assert.Equal(If(password = "", ServerGenericReplyType.Failure, ServerGenericReplyType.Succes), g.EditObj.ServerGenericReply)
                ScreenTests.Click(f, 0, 0)
                ScreenTests.Tick(f)
                ServerPopupDone(f, g) ' the lists asked for again
            Next
        Finally
            loggedIn.SetValue(Nothing, False)
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub CancelledChallengeLeavesTheLobbyAtOnce()
        Dim url As String = ""
        Dim server As PbemServer.PbemServer = ServerClassTests.StartServer(url)
        Dim loggedIn As FieldInfo = GetType(FirstScreenClass).GetField("LoggedIn", BindingFlags.NonPublic Or BindingFlags.Static)
        Try
            Dim f As Form1 = PbemGameAsAlice(url)
            Dim g As GameClass = DrawMod.TGame
            g.EditObj.PbemTitle = "Duel"
            g.EditObj.ServerUploadFile = New Byte(199) {}
            Send(g, ServerCommandType.Challenge)
            loggedIn.SetValue(Nothing, True)
            Dim kinds As FieldInfo = GetType(FirstScreenClass).GetField("Kinds", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim scenarios As Integer = RefreshedLobby(f, g)
            Assert.Contains("CANCEL", CType(kinds.GetValue(f.Screeny), List(Of String)))
            Dim rows As Integer = scenarios + 3
            ScreenTests.Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 40 * rows) \ 2) + 40 * (scenarios + 1) + 16) ' CANCEL DUEL
            ServerPopupDone(f, g)
            ServerPopupDone(f, g)
            Assert.IsType(Of FirstScreenClass2)(f.Screeny)
            Assert.DoesNotContain("CANCEL", CType(kinds.GetValue(f.Screeny), List(Of String)))
        Finally
            loggedIn.SetValue(Nothing, False)
            server.Stop()
        End Try
    End Sub
End Class
