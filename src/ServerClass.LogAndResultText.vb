Partial Public Class ServerClass
    ''' <summary>Appends a line to logs/server.txt.</summary>
    Private Sub WriteLog(ByVal s As String)
        System.IO.Directory.CreateDirectory(game.AppPath & "logs")
        System.IO.File.AppendAllText(game.AppPath & "logs/server.txt", s & vbCrLf)
    End Sub

    ''' <summary>
    ''' The outcome of a finished exchange for popup 15. A refused step ends the exchange, so the
    ''' last progress line in ServerTextBuffer names the step the server's code answers.
    ''' </summary>
    Public Shared Function ResultText(ByVal e As EditClass) As String
        If e.ServerExactErrorCode = 900 Then Return "No connection with the PBEM++ server."
        If e.ServerExactErrorCode <> 0 Then Return "The PBEM++ server refused this step (code " & e.ServerExactErrorCode & ")."
        Return "Done."
    End Function
End Class
