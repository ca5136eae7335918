' Stand-in for the PBEM++ game server, for local runs and tests.
' It answers the requests the game's ServerClass makes, in the reply format ServerClass reads: the first line
' starts with a code (0 = success), records follow on their own lines, fields split by commas. Challenges,
' running games and their files are kept in memory, made from what the clients send.
' The serial/licence steps (serial_information, auth, auth_steam, register, register_steam) are always refused.
' As no login is ever accepted, a lobby call names its player by the cookie "login=NAME" that ServerClass
' forwards from EditObj.ServerCookieValue; without it the player is nameless.
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Public Class PbemServer
    Private Class Challenge
        Public ID, ChallengerSide, FirstPlayerSide, ProductID, ArmyPoints, ShowName As Integer
        Public Challenger, GameName, Password, ArmyName, MiscData As String
        Public DateIssued As Date
        Public File As Byte()
    End Class

    Private Class RunningGame
        Public ID, TurnNo, Player1Losses, Player2Losses, Viewed As Integer
        Public PlayerTo, Player1, Player2, GameName, MiscData As String
        Public GameOver As Boolean
        Public DateIssued, LastUploaded, LastTurnUploaded As Date
        Public File As Byte()
    End Class

    Private listener As New HttpListener
    Private worker As Thread
    Private challenges As New List(Of Challenge)
    Private games As New List(Of RunningGame)
    Private lastID As Integer

    Public Sub New(ByVal prefix As String)
        listener.Prefixes.Add(prefix)
    End Sub

    Public Sub Start()
        listener.Start()
        worker = New Thread(AddressOf Listen)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    'One request at a time, so the lists need no locking.
    Private Sub Listen()
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            Try
                Serve(context)
            Catch ex As Exception
                context.Response.Abort()
            End Try
        End While
    End Sub

    Private Sub Serve(ByVal context As HttpListenerContext)
        Dim q As NameValueCollection = context.Request.QueryString
        Dim user As String = LoginOf(context.Request)
        Dim body As New MemoryStream
        context.Request.InputStream.CopyTo(body)
        Dim reply As String = ""
        Dim file As Byte() = Nothing
        Dim g As RunningGame

        Select Case LCase(Path.GetFileName(context.Request.Url.AbsolutePath))
            Case "serial_information.php", "auth.php", "auth_steam.php", "register.php", "register_steam.php"
                reply = "1 refused: this stand-in passes no serial or licence check"
            Case "logout.php"
                reply = "0 logged out"
            Case "rankings.php"
                Dim played As Integer = games.FindAll(Function(x) IsPlayer(x, Clean(q("login")))).Count
                If played > 0 Or challenges.Exists(Function(c) c.Challenger = Clean(q("login"))) Then
                    reply = "0 " & Clean(q("login")) & "," & played
                Else
                    reply = "1 unknown player"
                End If
            Case "list_challenges.php"
                reply = "0 challenges"
                For Each c As Challenge In challenges
                    reply &= vbLf & String.Join(",", c.ID, Quote(c.Challenger), c.ChallengerSide, c.FirstPlayerSide, Quote(c.GameName), Stamp(c.DateIssued), If(c.Password = "", 0, 1), c.ProductID, Quote(c.ArmyName), c.ArmyPoints, c.ShowName, c.MiscData)
                Next
            Case "games_list.php"
                reply = "0 games"
                For Each x As RunningGame In games.FindAll(Function(y) IsPlayer(y, user))
                    'fields 13 and 14 are not read by ServerClass
                    reply &= vbLf & String.Join(",", x.ID, 0, Quote(x.PlayerTo), Quote(x.Player1), Quote(x.Player2), x.TurnNo, x.GameName, Stamp(x.DateIssued), Stamp(x.LastUploaded), If(x.GameOver, 1, 0), x.Player1Losses, x.Player2Losses, x.Viewed, 0, 0, x.MiscData, Stamp(x.LastTurnUploaded))
                Next
            Case "issue_challenge.php"
                lastID += 1
                challenges.Add(New Challenge With {.ID = lastID, .Challenger = user, .GameName = Clean(q("GameName")), .Password = q("ChallengePassword") & "", _
                    .ChallengerSide = Val(q("ChallengerSide")), .FirstPlayerSide = Val(q("FirstPlayerSide")), .ProductID = Val(q("ProductID")), _
                    .ArmyName = Clean(q("ArmyName")), .ArmyPoints = Val(q("ArmyPoints")), .ShowName = Val(q("ShowName")), .MiscData = Clean(q("MiscData")), _
                    .DateIssued = Now, .File = body.ToArray()})
                reply = "0 " & lastID
            Case "cancel_challenge.php"
                If challenges.RemoveAll(Function(c) c.ID = Val(q("ChallengeID")) And c.Challenger = user) > 0 Then
                    reply = "0 cancelled"
                Else
                    reply = "1 no such challenge of yours"
                End If
            Case "accept_challenge.php"
                Dim c As Challenge = challenges.Find(Function(x) x.ID = Val(q("ChallengeID")))
                If c Is Nothing Then
                    reply = "1 no such challenge"
                ElseIf c.Password <> "" And c.Password <> q("ChallengePassword") Then
                    reply = "2 wrong challenge password"
                Else
                    challenges.Remove(c)
                    lastID += 1
                    g = New RunningGame With {.ID = lastID, .TurnNo = 1, .GameName = c.GameName, .MiscData = c.MiscData, .File = c.File, _
                        .DateIssued = Now, .LastUploaded = Now, .LastTurnUploaded = Now}
                    g.Player1 = If(c.ChallengerSide = 1, c.Challenger, user)
                    g.Player2 = If(c.ChallengerSide = 1, user, c.Challenger)
                    g.PlayerTo = If(c.FirstPlayerSide = 1, g.Player1, g.Player2)
                    games.Add(g)
                    reply = "0 " & g.ID
                End If
            Case "download_instance.php"
                g = GameOf(q("InstanceID"), user)
                If g Is Nothing Then reply = "1 no such game of yours" Else file = g.File
            Case "upload_instance.php"
                g = GameOf(q("GameInstanceID"), user)
                If g Is Nothing OrElse g.PlayerTo <> user Then
                    reply = "1 not your turn in such a game"
                Else
                    g.File = body.ToArray()
                    g.PlayerTo = Clean(q("PlayerToUserName"))
                    g.TurnNo = Val(q("TurnNo"))
                    g.GameOver = Val(q("GameOver")) = 1
                    g.Player1Losses = Val(q("Player1Losses"))
                    g.Player2Losses = Val(q("Player2Losses"))
                    g.LastUploaded = Now
                    g.LastTurnUploaded = Now
                    reply = "0 uploaded"
                End If
            Case "mark_game_viewed.php"
                g = GameOf(q("InstanceID"), user)
                If g Is Nothing Then
                    reply = "1 no such game of yours"
                Else
                    g.Viewed = Val(q("Viewed"))
                    reply = "0 viewed"
                End If
            Case "claim_old_game.php"
                'a player claims a game the opponent has left waiting: the waited-for player loses
                g = GameOf(q("InstanceID"), user)
                If g Is Nothing OrElse g.GameOver Or g.PlayerTo = user Then
                    reply = "1 nothing to claim"
                Else
                    g.GameOver = True
                    If g.PlayerTo = g.Player1 Then g.Player1Losses = 1 Else g.Player2Losses = 1
                    reply = "0 claimed"
                End If
            Case Else
                reply = "1 unknown request"
        End Select

        If file Is Nothing Then file = Encoding.ASCII.GetBytes(reply & vbLf)
        context.Response.ContentType = "text/plain"
        context.Response.ContentLength64 = file.Length
        context.Response.OutputStream.Write(file, 0, file.Length)
        context.Response.Close()
    End Sub

    Private Function GameOf(ByVal id As String, ByVal user As String) As RunningGame
        Return games.Find(Function(x) x.ID = Val(id) And IsPlayer(x, user))
    End Function

    Private Shared Function IsPlayer(ByVal x As RunningGame, ByVal user As String) As Boolean
        Return x.Player1 = user Or x.Player2 = user
    End Function

    'The name in the cookie "login", as ServerClass sends EditObj.ServerCookieValue.
    Private Shared Function LoginOf(ByVal request As HttpListenerRequest) As String
        For Each pair As String In (request.Headers("Cookie") & "").Split(";"c)
            Dim kv() As String = pair.Split(New Char() {"="c}, 2)
            If kv.Length = 2 AndAlso Trim(kv(0)) = "login" Then Return Clean(Uri.UnescapeDataString(Trim(kv(1))))
        Next
        Return ""
    End Function

    'Text kept for a reply field: no commas, quotes or line breaks, which would break the records.
    Private Shared Function Clean(ByVal s As String) As String
        Return (s & "").Replace(",", " ").Replace("""", "").Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

    Private Shared Function Quote(ByVal s As String) As String
        Return """" & s & """"
    End Function

    Private Shared Function Stamp(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function
End Class
