Partial Public Class ServerClass
    ''' <summary>Appends a line to logs/server.txt.</summary>
    Private Sub WriteLog(ByVal s As String)
        System.IO.Directory.CreateDirectory(game.AppPath & "logs")
        System.IO.File.AppendAllText(game.AppPath & "logs/server.txt", s & vbCrLf)
    End Sub
End Class
