' Tests of the game's ServerClass against the stand-in PBEM++ server (stubs/PbemServer), started in-process
' on a free loopback port.
Imports System.Net
Imports System.Net.Sockets

Public Class ServerClassTests
    Friend Shared Function StartServer(ByRef url As String) As PbemServer.PbemServer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        Dim server As New PbemServer.PbemServer(url)
        server.Start()
        Return server
    End Function

    Private Shared Function Run(ByVal url As String, ByVal login As String, ByVal command As ServerCommandType) As EditClass
        Dim game As New GameClass()
        game.EditObj.PbemServerUrl = url
        game.EditObj.ServerCookieValue = "login=" & login & ";"
        game.EditObj.PbemSteam = False
        game.EditObj.PbemSerial = "1111-2222-3333-4444"
        game.EditObj.ServerCommand = command
        Dim client As New ServerClass(game)
        client.Go()
        Return game.EditObj
    End Function

    <Fact>
    Public Sub RefreshListsChallengeSentByAnotherPlayer()
        Dim url As String = ""
        Dim server As PbemServer.PbemServer = StartServer(url)
        Try
            Using web As New WebClient()
                web.Headers.Add(HttpRequestHeader.Cookie, "login=alice;")
                web.UploadData(url & "issue_challenge.php?GameName=Duel&ChallengerSide=1&FirstPlayerSide=2&ProductID=0&ArmyName=Blue&ArmyPoints=0&ShowName=1&MiscData=m&FileSize=200", New Byte(199) {})
            End Using
            Dim e As EditClass = Run(url, "bob", ServerCommandType.Refresh)
            Assert.Equal(ServerGenericReplyType.Succes, e.ServerGenericReply)
            Assert.Equal(1, e.ServerChallengeList.Length)
            Assert.Equal("alice", e.ServerChallengeList(0).challengerUserName)
            Assert.Equal("Duel", e.ServerChallengeList(0).gameName)
            Assert.Equal(2, e.ServerChallengeList(0).firstPlayerSide)
            Assert.Empty(e.ServerRunningGameList)
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub LoginFromThePbemMenuIsSentAndRefused()
        Dim url As String = ""
        Dim server As PbemServer.PbemServer = StartServer(url)
        Try
            Dim f As Form1 = ScreenTests.Started()
            Dim g As GameClass = DrawMod.TGame
            g.EditObj.PbemServerUrl = url
            g.EditObj.PbemUserName = "alice"
            Dim rows As Integer = 4
            If IO.Directory.Exists(g.AppPath & "scenarios") Then rows += IO.Directory.GetFiles(g.AppPath & "scenarios", "*.dc4").Length
            ScreenTests.Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 40 * rows) \ 2) + 40 * (rows - 3) + 16) ' PBEM++
            ScreenTests.Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 120) \ 2) + 16) ' LOGIN
            Assert.IsType(Of MessagePopUpScreenClass2)(f.Screeny)
            Dim t As Date = Now.AddSeconds(10)
            While g.EditObj.ServerExactErrorCode = 0 And Now < t
                Threading.Thread.Sleep(50)
            End While
            Assert.Equal(ServerCommandType.Login, g.EditObj.ServerCommand)
            Assert.Equal(1, g.EditObj.ServerExactErrorCode)
            Assert.Equal(ServerAuthReplyType.AuthFailure, g.EditObj.ServerAuthReply)
        Finally
            server.Stop()
        End Try
    End Sub
End Class
