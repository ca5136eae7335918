' The game's PBEM++ login against the stand-in PBEM++ server (stubs/PbemServer), started in-process
' on a free loopback port.
Imports System.Net
Imports System.Net.Sockets

Public Class ServerClassTests
    ''' <summary>
    ''' Binds a listener to port 0 so the system picks a free loopback port, then stops it so the
    ''' server can claim that port; the address comes back through url.
    ''' </summary>
    Friend Shared Function StartServer(ByRef url As String) As PbemServer.PbemServer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        Dim server As New PbemServer.PbemServer(url)
        server.Start()
        Return server
    End Function

    <Fact>
    Public Sub RefusedLoginFromThePbemMenuShowsTheRefusalAndTheLobbyStaysClosed()
        Dim url As String = ""
        Dim server As PbemServer.PbemServer = StartServer(url)
        Try
            Dim f As Form1 = ScreenTests.Started()
            Dim g As GameClass = DrawMod.TGame
            g.EditObj.PbemServerUrl = url
            g.EditObj.PbemUserName = "alice"
            Dim rows As Integer = 4
            ' The menu has 4 rows plus one per .dc4 scenario, 40 pixels each, centred; with no
            ' scenarios and a 768-high screen, the PBEM++ row (rows - 3 = 1) is clicked at 304 +
            ' 40 + 16 = 360.
            If IO.Directory.Exists(g.AppPath & "scenarios") Then rows += IO.Directory.GetFiles(g.AppPath & "scenarios", "*.dc4").Length
            ScreenTests.Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 40 * rows) \ 2) + 40 * (rows - 3) + 16) ' PBEM++
            ScreenTests.Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 120) \ 2) + 16) ' LOGIN
            PbemTests.ServerPopupDone(f, g)
            Assert.Equal(ServerCommandType.Login, g.EditObj.ServerCommand)
            Assert.StartsWith("The PBEM++ server refused", ServerClass.ResultText(g.EditObj))
            ' Kinds is private, so it is read by reflection.
            Dim kinds As List(Of String) = GetType(FirstScreenClass).GetField("Kinds", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f.Screeny)
            Assert.Contains("LOGIN", kinds)
            Assert.DoesNotContain("REFRESH", kinds)
        Finally
            ' Stops the server even when an assertion fails.
            server.Stop()
        End Try
    End Sub
End Class
