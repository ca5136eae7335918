' Stand-in for the PBEM++ game server, for local runs and tests: the console host.
' Usage: PbemServer.exe [prefix], prefix by default http://127.0.0.1:8731/ (point the game's PbemServerUrl at it).
Imports System.Threading

Module Program
    Sub Main(ByVal args As String())
        Dim prefix As String = If(args.Length > 0, args(0), "http://127.0.0.1:8731/")
        Dim server As New PbemServer(prefix)
        server.Start()
        Console.WriteLine("PBEM++ stand-in server on " & prefix & " (stops when stdin closes or on Ctrl+C)")
        'An empty stdin (the null device of a background run) never was open: then only Ctrl+C stops it.
        If Console.In.ReadLine() Is Nothing Then Thread.Sleep(Timeout.Infinite)
        While Console.In.ReadLine() IsNot Nothing
        End While
        server.Stop()
    End Sub
End Module
