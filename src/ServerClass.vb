Imports System.Net
Imports System.Web
Imports System.Threading
Imports System.IO

Partial Public Class ServerClass
    ''' <summary>
    ''' Source of the edit object and of the game data that SetUrl reads (regimes, turn, round, game
    ''' id, winner and draw flags).
    ''' </summary>
    Private game As GameClass
    ''' <summary>
    ''' Set from game.EditObj in the constructor. Go hands the same object to each WebRequestState,
    ''' so `e` and `request.e` in the callbacks refer to one object. Commands, step counters, reply
    ''' values, cookie, progress counters and the text buffer all pass between the methods through
    ''' it.
    ''' </summary>
    Private e As EditClass
    ''' <summary>
    ''' Replaced with a new request on every step of Go. The async callbacks use the copy stored in
    ''' WebRequestState, not this field.
    ''' </summary>
    Private wr As HttpWebRequest 'the request object
    ''' <summary>
    ''' Built by SetUrl for the current command and step, then read by Go to create the request and
    ''' the SEND log line.
    ''' </summary>
    Private url As String
    ''' <summary>
    ''' The constructor overwrites this with e.PbemServerUrl. SetUrl starts every URL except
    ''' CheckPlayer from it.
    ''' </summary>
    Private baseurl As String = "defaultURL"
    ''' <summary>
    ''' Also set to e.PbemServerUrl in the constructor. Only the CheckPlayer command starts its URL
    ''' from this field.
    ''' </summary>
    Private exchangebaseurl As String = "defaultExchangeURL"
    Private pbempassword As String = "defaultPass"
    ''' <summary>
    ''' Controls only the SEND and RECV log lines in Go. ReadReceive writes its own log lines
    ''' whatever this value is.
    ''' </summary>
    Private debug As Boolean = True
    ''' <summary>
    ''' Text reply of the current step. Go clears it and fills it after the wait loop, ReadResponse
    ''' clears it on each chunk, and ReadReceive parses it. Go reassigns it after completion, so its
    ''' value while reading has no effect.
    ''' </summary>
    Private receive As String
    ''' <summary>
    ''' Go creates a new one in the signalled state for each step. ReadResponse waits on it before
    ''' touching the buffers and sets it again before queuing the next read, so chunk handling runs
    ''' one callback at a time.
    ''' </summary>
    Private auto As AutoResetEvent
    Private manual As ManualResetEvent

    ''' <summary>
    ''' Per-step state shared between Go's polling loop and the async callbacks. Go waits until
    ''' `completed` becomes True and then takes the text from `tempreceive` or the bytes from
    ''' `upload`.
    ''' </summary>
    Private Class WebRequestState
        Public Request As WebRequest
        Public Response As WebResponse
        Public RespStream As Stream
        ''' <summary>
        ''' VB sizes arrays by upper bound, so this holds 131073 bytes. Each read asks for 131072
        ''' bytes, so one chunk always fits.
        ''' </summary>
        Public buf As Byte() = New Byte(131072) {}
        Public headerRead As Boolean
        Public completed As Boolean
        ''' <summary>
        ''' Accumulates the ASCII text of the reply for every command except PlayTurn. It stays
        ''' Nothing when no text chunk arrives.
        ''' </summary>
        Public tempreceive As String
        ''' <summary>
        ''' For PlayTurn this holds the downloaded bytes, not data to send. The first chunk shrinks
        ''' it to a single element, and ReadResponse grows it as chunks arrive.
        ''' </summary>
        Public upload As Byte() = New Byte(4194304) {}
        ''' <summary>
        ''' Number of valid bytes in `upload`, which is also the next write position.
        ''' </summary>
        Public uploaddone As Long
        Public e As EditClass
        ''' <summary>
        ''' False until the first PlayTurn chunk arrives. That chunk resets the counters and the
        ''' array.
        ''' </summary>
        Public responseStarted As Boolean
        ''' <summary>
        ''' Refreshed on every callback. Go's cancel branch aborts the request only once this is
        ''' more than 2 seconds old.
        ''' </summary>
        Public lastRead As Date

        ''' <summary>
        ''' Only the request is set here. Go assigns `e` right after construction, and the callbacks
        ''' fill in the response and stream.
        ''' </summary>
        Public Sub New(ByVal newRequest As WebRequest)
            Me.Request = newRequest
            Me.responseStarted = False
        End Sub
    End Class

    ''' <summary>
    ''' Points both base URLs at the server URL held by the edit object. It also clears the
    ''' lost-connection flag and the progress text, so each new ServerClass starts from a clean
    ''' status.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass)
        game = tgame
        e = game.EditObj
        baseurl = e.PbemServerUrl
        exchangebaseurl = e.PbemServerUrl
        e.ServerLostConnect = False
        e.ServerTextBuffer = ""
        If game.EditObj.donequest = 0 Then
            game.EditObj.donequest = 1
            game.EditObj.donequest = 2
        End If
    End Sub

    ''' <summary>
    ''' Callback for BeginGetResponse. On success it opens the response stream and queues the first
    ''' read, which chains into ReadResponse. On cancel or WebException it closes and aborts, and it
    ''' returns without setting `completed`. Go's wait loop then ends only through its own cancel
    ''' timeout, which works because ServerOrderCancel is True on both paths. Exceptions other than
    ''' WebException are not caught here.
    ''' </summary>
    Private Sub Response(ByVal ar As IAsyncResult)
        Dim i As Integer = 0
        Dim request As WebRequestState = CType(ar.AsyncState, WebRequestState)
        Dim hwr As HttpWebRequest = CType(request.Request, HttpWebRequest)
        ' Resets the 2-second cancel window that Go measures against this timestamp.
        request.lastRead = Now

        ' A cancel requested while the request was in flight is honoured before the response is
        ' read at all.
        If request.e.ServerOrderCancel Then
            If Not IsNothing(request.Response) Then request.Response.Close()
            hwr.Abort()
            request.e.ServerLostConnect = True
            Exit Sub
        End If

        Try
            ' EndGetResponse raises WebException both for network failures and for HTTP error
            ' statuses, so either one takes the Catch path.
            request.Response = hwr.EndGetResponse(ar)
            request.RespStream = request.Response.GetResponseStream
            ' Starts the read chain. Every later read is queued by ReadResponse itself, always
            ' into the same `buf`.
            request.RespStream.BeginRead(request.buf, 0, 131072, AddressOf ReadResponse, request)

        Catch wex As WebException
            ' Setting the cancel flag is what lets Go's polling loop abort and finish the step,
            ' because this path never sets `completed`. Go then replaces the reply with the
            ' client-cancel text.
            request.e.ServerOrderCancel = True
            If Not IsNothing(request.Response) Then request.Response.Close()
            hwr.Abort()
            request.e.ServerLostConnect = True
            Exit Sub
        End Try
        Exit Sub
    End Sub
    ''' <summary>
    ''' Handles one chunk of the response and then queues the next read into the same buffer.
    ''' PlayTurn bytes are copied into the growing `upload` array. Any other command's bytes are
    ''' appended as ASCII text. Text replies end once the text is as long as ContentLength. PlayTurn
    ''' replies end on a zero-byte read or on cancel. Every exit path sets `completed` so that Go's
    ''' polling loop can continue.
    ''' </summary>
    Private Sub ReadResponse(ByVal ar As IAsyncResult)
        receive = ""
        Dim i As Integer = 0
        Dim request As WebRequestState = CType(ar.AsyncState, WebRequestState)
        Dim hwr As HttpWebRequest = CType(request.Request, HttpWebRequest)
        Dim wr As WebResponse = request.Response
        Dim header As Boolean
        Dim respstream As Stream = request.RespStream
        Dim tempstring As String
        Dim dummy As String

        Try
            request.lastRead = Now
            ' EndRead returns the number of bytes placed in `buf`. Zero means the end of the
            ' stream and goes to the Else branch below.
            i = respstream.EndRead(ar)

            ' Both operands are plain Booleans, so the non-short-circuit `And` only costs an extra
            ' evaluation. A chunk that arrives after `completed` was set falls to the
            ' end-of-stream branch.
            If i > 0 And Not request.completed Then
                ' The event is created signalled, so the first chunk passes straight through.
                ' Later chunks wait here until the previous one has called Set.
                auto.WaitOne()
                ' A PlayTurn download is treated as a binary file. Go later decides by its size
                ' whether it is a file or a short text reply.
                If e.ServerCommand = ServerCommandType.PlayTurn Then
                    ' The first chunk resets the progress counter and shrinks the array to upper
                    ' bound 0. The growth check below then sizes the array from the actual data.
                    If Not request.responseStarted Then
                        request.e.ServerDownloadDone = 0
                        request.uploaddone = 0
                        ReDim request.upload(0)
                        request.responseStarted = True
                    End If
                    ' Grows the array when the next chunk plus a 32368-byte margin would pass the
                    ' upper bound. For example, the first chunk of 131072 bytes gives 0 + 131072 +
                    ' 32368 = 163440, which is greater than 0, so the upper bound becomes 1045876.
                    ' The second chunk gives 131072 + 131072 + 32368 = 294512, which is less than
                    ' 1045876, so no growth happens. One step of 1045876 is larger than any single
                    ' chunk, so one ReDim per chunk is enough.
                    If request.uploaddone + i + 32368 > request.upload.GetUpperBound(0) Then
                        ReDim Preserve request.upload(request.upload.GetUpperBound(0) + 1045876)
                    End If
                    request.e.ServerStatus = ServerStatusType.Receiving
                    ' Copies byte by byte to the current end. `uploaddone` is advanced only after
                    ' the copy.
                    For n As Integer = 0 To i - 1
                        request.upload(request.uploaddone + n) = request.buf(n)
                    Next
                    request.uploaddone += i
                    ' Progress count kept on the edit object. It is reset to 0 at the start of
                    ' each PlayTurn download.
                    request.e.ServerDownloadDone += i

                ElseIf i > 0 Then
                    header = True
                    e.ServerStatus = ServerStatusType.Receiving
                    ' ASCII decoding yields one character per byte, so the length of `tempreceive`
                    ' equals the number of bytes received. The ContentLength check below relies on
                    ' that.
                    request.tempreceive += Text.Encoding.ASCII.GetString(request.buf, 0, i)
                    e = e
                End If

                ' Waits until the stream reports that it can be read before the next read is
                ' queued.
                While Not respstream.CanRead
                    Thread.Sleep(1)
                End While
                ' Released before BeginRead, so the callback for the next chunk can get past
                ' WaitOne.
                auto.Set()
                ' The next read is queued before the completion checks below. A Close further down
                ' therefore acts on a stream that already has a read pending.
                respstream.BeginRead(request.buf, 0, 131072, AddressOf ReadResponse, request)

                ' A cancel seen mid-download marks the connection as lost and aborts. For text
                ' replies the check below also ends the loop.
                If e.ServerOrderCancel Then
                    request.e.ServerLostConnect = True
                    respstream.Close()
                    hwr.Abort()
                End If

                ' A PlayTurn download has no length check. It ends on cancel here, or on the
                ' zero-byte read in the Else branch further down.
                If e.ServerCommand = ServerCommandType.PlayTurn Then
                    If e.ServerOrderCancel Then
                        'end readingloop because receiving has finished
                        respstream.Close()
                        request.completed = True
                        request.Response = wr
                        request.e.ServerLostConnect = True
                    End If

                Else
                    ' Text replies finish once the collected characters reach ContentLength. For
                    ' example, with ContentLength 120 and chunks of 80 and 40 bytes, the second
                    ' chunk gives 120 <= 120 and completes. A response without a Content-Length
                    ' header reports -1, so it completes after its first chunk.
                    If wr.ContentLength <= request.tempreceive.Length Or e.ServerOrderCancel Then
                        'end readingloop because receiving has finished
                        respstream.Close()
                        request.completed = True
                        request.Response = wr
                    End If
                End If

            Else
                'end readingloop because receiving has finished
                respstream.Close()
                hwr.Abort()
                request.completed = True
                request.Response = wr
                request.e.ServerLostConnect = True
                ' Released so that no callback still queued stays blocked on the event.
                auto.Set()
            End If
        Catch ex As Exception
            ' Any read failure is turned into a cancel. Go then replaces the reply with "99
            ' ***CANCELLED BY CLIENT***", which ReadReceive maps to code 900.
            e.ServerOrderCancel = True
            If Not IsNothing(respstream) Then respstream.Close()
            hwr.Abort()
            request.completed = True
            request.Response = wr
            auto.Set()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Runs every step of the current command on the calling thread. For each step, SetUrl builds
    ''' the URL, an optional file body is sent, and the response is read asynchronously while this
    ''' thread polls. The reply is then extracted, the session cookie is kept, and ReadReceive
    ''' interprets the reply. Refresh and Initialize take 2 steps, UploadInstance and Register take
    ''' 3, and all other commands take 1. ReadReceive may lower ServerCommandMaxStep to stop the
    ''' command after an early step.
    ''' </summary>
    Public Sub Go()
        e.ServerMessages = New MessageList
        e.ServerCommandMaxStep = 1
        If e.ServerCommand = ServerCommandType.Refresh Then e.ServerCommandMaxStep = 2
        If e.ServerCommand = ServerCommandType.UploadInstance Then e.ServerCommandMaxStep = 3
        If e.ServerCommand = ServerCommandType.Initialize Then e.ServerCommandMaxStep = 2
        If e.ServerCommand = ServerCommandType.Register Then e.ServerCommandMaxStep = 3
        ' Keeps the planned step count, because ReadReceive and SetUrl may lower
        ' ServerCommandMaxStep while the loop runs.
        e.ServerCommandMaxStepOrig = e.ServerCommandMaxStep

        ' VB evaluates the For end value once, so lowering ServerCommandMaxStep does not shorten
        ' the loop. The If below skips the remaining iterations instead. For example, a non-Steam
        ' Register that gets code 0 at step 1 sets the maximum to 1, and iterations 2 and 3 then
        ' do nothing.
        For e.ServerCommandStep = 1 To e.ServerCommandMaxStep
            ' This check is what actually ends a command early, after ReadReceive or SetUrl has
            ' lowered the maximum step.
            If e.ServerCommandStep <= e.ServerCommandMaxStep Then
                receive = ""
                e.ServerStatus = ServerStatusType.Sending
                SetUrl()
                ' Any `password=` value is masked case-insensitively before logging. Other query
                ' parameters, such as the login, are written as they are.
                If debug Then WriteLog("SEND: " & Text.RegularExpressions.Regex.Replace(url, "password=[^&]*", "password=***", Text.RegularExpressions.RegexOptions.IgnoreCase))

                'FIRST THE SENDING
                e.ServerStatus = ServerStatusType.Sending
                e.ServerStatusStartTime = Date.Now
                ' A new request is created for every step. Timeout governs synchronous calls such
                ' as GetRequestStream. The asynchronous wait below depends on the polling loop and
                ' the cancel flag instead.
                wr = CType(WebRequest.Create(url), HttpWebRequest)
                wr.Timeout = 9000
                ' Sends the cookie captured from an earlier reply, so steps and later commands
                ' stay in the same server session.
                If e.ServerCookieValue <> "" Then wr.Headers.Add(HttpRequestHeader.Cookie, e.ServerCookieValue)
                Dim writestream As System.IO.Stream

                ' `And` binds tighter than `Or`, so a body is sent for Challenge, or for
                ' UploadInstance only at step 3, and in both cases only when a file is set. SetUrl
                ' runs first and clears ServerUploadFile for a finished game, so marking a game as
                ' viewed sends no body.
                If (e.ServerCommand = ServerCommandType.Challenge Or e.ServerCommand = ServerCommandType.UploadInstance And e.ServerCommandStep = 3) AndAlso Not IsNothing(e.ServerUploadFile) Then
                    'then prepare stuff for uploading
                    Dim f As String
                    Dim l, n, t As Integer
                    f = "----------------------------" + DateTime.Now.Ticks.ToString("x")
                    wr.Method = "POST"
                    wr.ContentType = "myHttpWebRequest.ContentType = ""application/x-www-form-urlencoded"""
                    ' Uploads get a much longer timeout than the 9000 ms used for plain requests.
                    wr.Timeout = 320000
                    ' The content length is the byte count of the file (upper bound + 1). The
                    ' write loop below must send exactly this many bytes.
                    wr.ContentLength = e.ServerUploadFile.GetUpperBound(0) + 1
                    e.ServerUploadSize = wr.ContentLength

                    ' This call opens the connection and sends the headers. The body is then
                    ' streamed in blocks.
                    writestream = wr.GetRequestStream
                    Dim buffer(1024) As Byte
                    ' Sends the file in blocks of 1024 bytes, and the last block is shorter. For a
                    ' 2500-byte file the writes are 1024, 1024 and 452 bytes, and then t = 2500
                    ' ends the loop.
                    While t < e.ServerUploadFile.GetUpperBound(0) + 1
                        l = 0
                        For n = t To t + 1023
                            ' Stops filling the block once the file's last index is reached. The
                            ' rest of the For loop then copies nothing.
                            If t + l <= e.ServerUploadFile.GetUpperBound(0) Then
                                buffer(l) = e.ServerUploadFile(n)
                                l += 1
                            Else
                                l = l
                            End If
                        Next
                        writestream.Write(buffer, 0, l)
                        t += l
                        ' Upload progress kept on the edit object, in bytes sent so far.
                        e.ServerUploadDone = t
                        ' A cancel aborts the request mid-upload. The stream is then left
                        ' unclosed, and the response phase below is skipped.
                        If e.ServerOrderCancel Then
                            wr.Abort()
                            Exit While
                        End If
                    End While
                    If Not e.ServerOrderCancel Then writestream.Close()
                End If

                receive = ""
                Dim mybuffer(8192) As Byte
                Dim read As Integer = 0

                ' Carries this step's state into the callbacks. Giving it the same edit object
                ' lets the callbacks see cancel requests and report progress.
                Dim wrs As New WebRequestState(wr)
                wrs.e = e
                If Not e.ServerOrderCancel Then
                    ' Created signalled, so the first ReadResponse call does not block.
                    auto = New AutoResetEvent(True)
                    wr.BeginGetResponse(New AsyncCallback(AddressOf Response), wrs)

                    ' Polls every millisecond until a callback sets `completed`. Without a cancel
                    ' request this wait has no time limit. After a cancel it aborts only when no
                    ' callback has touched the state for 2 seconds (20,000,000 ticks of 100 ns).
                    wrs.lastRead = Now
                    While Not wrs.completed
                        Thread.Sleep(1)
                        If e.ServerOrderCancel Then
                            If Now.Ticks - 20000000 > wrs.lastRead.Ticks Then
                                wrs.Request.Abort()
                                wrs.completed = True
                            End If
                        End If
                    End While
                    ' Nothing for a PlayTurn download, because that path collects bytes instead of
                    ' text.
                    receive = wrs.tempreceive

                    ' A PlayTurn body under 99 bytes is taken as a short text reply and parsed
                    ' normally. A larger one is copied out as the game file. For a 500000-byte
                    ' body, `receive` stays Nothing, and ReadReceive turns that into "" for
                    ' PlayTurn and reports success.
                    If e.ServerCommand = ServerCommandType.PlayTurn And e.ServerCommandStep = 1 Then
                        If wrs.uploaddone < 99 Then
                            receive = Text.Encoding.ASCII.GetString(wrs.upload, 0, wrs.uploaddone)
                        Else
                            ReDim e.ServerDownloadFile(wrs.uploaddone - 1)
                            For n As Integer = 0 To wrs.uploaddone - 1
                                e.ServerDownloadFile(n) = wrs.upload(n)
                            Next
                        End If
                    End If

                    If Not e.ServerOrderCancel Then
                        Dim cookies As String
                        Dim currentcookie As String
                        Dim cookieloop As Integer
                        ' Only a header named exactly "Set-Cookie" is used. Its text up to and
                        ' including the first ";" becomes the stored cookie, so "sid=abc; path=/"
                        ' is stored as "sid=abc;". Without a ";", IndexOf gives -1 and the stored
                        ' cookie becomes "".
                        Dim httpwr As HttpWebResponse = CType(wrs.Response, HttpWebResponse)
                        If httpwr.Headers.Count > 0 Then
                            For cookieloop = 0 To httpwr.Headers.Count - 1
                                If httpwr.Headers.Keys(cookieloop) = "Set-Cookie" Then
                                    cookies = httpwr.Headers(cookieloop)
                                    currentcookie = Mid(cookies, 1, cookies.IndexOf(";"c) + 1)
                                    e.ServerCookieValue = currentcookie
                                End If
                            Next
                        End If
                    Else
                        ' The client-cancel text starts with 99, which ReadReceive maps to code
                        ' 900, the same code it uses for no connection.
                        receive = "99 ***CANCELLED BY CLIENT***"
                    End If
                Else
                    receive = "99 ***CANCELLED BY CLIENT***"
                End If
                wrs = Nothing

                e.ServerStatus = ServerStatusType.Received
                If debug Then WriteLog("RECV: " & receive)
                ' Parsed even for a cancelled step, so the reply values on the edit object always
                ' reflect this step's outcome.
                ReadReceive()
            End If
        Next
        ' Cleared after all steps so that a later command does not send the same file again.
        e.ServerUploadFile = Nothing

        e.ServerStatus = ServerStatusType.Completed

    End Sub
    Private Sub ScanTimeoutCallback(ByRef state As Object, ByVal timedOut As Boolean)
        If timedOut Then
            Dim request As WebRequestState = CType(state, WebRequestState)
            If Not IsNothing(request) Then
                request.Request.Abort()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds `url` for the current command and step. Initialize, Register and Login take different
    ''' endpoints on Steam than otherwise, while the other commands share one form. Each branch
    ''' starts from a base URL, adds a progress line to ServerTextBuffer, and first stores a failure
    ''' reply value that ReadReceive later replaces according to the response code. A cancel request
    ''' empties the step plan at the end.
    ''' </summary>
    Public Sub SetUrl()
        Dim newstring As String
        Dim i, command_level, player, dseed, dround, turnno As Integer

        ' The Steam branch authenticates through auth_steam.php and receives its serial from the
        ' server. The other branch checks an existing serial first.
        If game.EditObj.PbemSteam Then

            'STEAM INITIALIZE
            If e.ServerCommand = ServerCommandType.Initialize Then
                url = baseurl

                If e.ServerCommandStep = 1 Then
                    e.ServerTextBuffer += "Checking username+password..." & vbCrLf
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    ' The stored serial is compared with a fixed literal. On a match the request
                    ' sends client_serial=new, and otherwise it sends the stored serial.
                    If game.EditObj.PbemSerial = "0000-0000-0000-0000" Then
                        url += "auth_steam.php?client_serial=new&login=" & HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                    Else
                        url += "auth_steam.php?client_serial=" & HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                    End If
                End If
            End If


            'STEAM REGISTER
            If e.ServerCommand = ServerCommandType.Register Then
                url = baseurl

                If e.ServerCommandStep = 1 Then
                    e.ServerTextBuffer += "Registering serial number..." & vbCrLf
                    e.ServerRegisterReply = ServerRegisterReplyType.RegisterationFailure
                    url += "register_steam.php?login=" & HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & HttpUtility.UrlEncode(game.EditObj.PbemPassword) & "&email=" & HttpUtility.UrlEncode(game.EditObj.PbemEmail)
                ElseIf e.ServerCommandStep = 2 Then
                    e.ServerTextBuffer += "Checking user/pass..." & vbCrLf
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    url += "auth_steam.php?client_serial=new&login=" & HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                End If
            End If

            'STEAM LOGIN
            If e.ServerCommand = ServerCommandType.Login Then
                url = baseurl

                If e.ServerCommandStep = 1 Then
                    e.ServerTextBuffer += "Checking user/pass..." & vbCrLf
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    If game.EditObj.PbemSerial = "0000-0000-0000-0000" Then
                        url += "auth_steam.php?client_serial=new&login=" & HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                    Else
                        url += "auth_steam.php?client_serial=" & HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                    End If
                End If
            End If

        Else

            'BUYPBEM INITIALIZE
            If e.ServerCommand = ServerCommandType.Initialize Then
                url = baseurl

                If e.ServerCommandStep = 1 Then
                    e.ServerTextBuffer += "Checking serial number..." & vbCrLf
                    e.ServerSerialReply = ServerSerialReplyType.SerialFailure
                    url += "serial_information.php?serial_num=" & HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&password=" & pbempassword
                End If

                If e.ServerCommandStep = 2 Then
                    e.ServerTextBuffer += "Checking username+password..." & vbCrLf
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    url += "auth_steam.php?client_serial=" & HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                End If
            End If

            'BUYPBEM REGISTER
            If e.ServerCommand = ServerCommandType.Register Then
                url = baseurl

                If e.ServerCommandStep = 1 Then
                    e.ServerTextBuffer += "Checking serial number..." & vbCrLf
                    e.ServerSerialReply = ServerSerialReplyType.SerialFailure
                    url += "serial_information.php?serial_num=" & HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&password=" & pbempassword
                ElseIf e.ServerCommandStep = 2 Then
                    e.ServerTextBuffer += "Registering serial number..." & vbCrLf
                    e.ServerRegisterReply = ServerRegisterReplyType.RegisterationFailure
                    url += "register.php?serial_num=" & HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & HttpUtility.UrlEncode(game.EditObj.PbemPassword) & "&email=" & HttpUtility.UrlEncode(game.EditObj.PbemEmail)
                ElseIf e.ServerCommandStep = 3 Then
                    e.ServerTextBuffer += "Checking user/pass..." & vbCrLf
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    url += "auth_steam.php?client_serial=" & HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                End If
            End If


            'BUYPBEM LOGIN
            If e.ServerCommand = ServerCommandType.Login Then
                url = baseurl

                If e.ServerCommandStep = 1 Then
                    e.ServerTextBuffer += "Checking user/pass..." & vbCrLf
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    url += "auth.php?serial_num=" & HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                End If
            End If

        End If


        'CHECKPLAYER
        If e.ServerCommand = ServerCommandType.CheckPlayer Then
            url = exchangebaseurl
            If e.ServerCommandStep = 1 Then
                e.ServerTextBuffer += "Checking info on a player..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                url += "rankings.php?login=" & HttpUtility.UrlEncode(game.EditObj.PbemCheckPlayer)
            End If

        End If

        'REFRESH
        If e.ServerCommand = ServerCommandType.Refresh Then
            url = baseurl
            If e.ServerCommandStep = 1 Then
                e.ServerTextBuffer += "Updating challenges..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                url += "list_challenges.php"
            End If
            If e.ServerCommandStep = 2 Then
                e.ServerTextBuffer += "Updating running games..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                url += "games_list.php"
            End If
        End If


        'LOGOUT
        If e.ServerCommand = ServerCommandType.Logout Then
            url = baseurl
            If e.ServerCommandStep = 1 Then
                e.ServerTextBuffer += "Logging out..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                url += "logout.php?password=" & pbempassword & "&serial_num=" & HttpUtility.UrlEncode(game.EditObj.PbemSerial)
            End If
        End If


        'ACCEPT CHALLENGE
        If e.ServerCommand = ServerCommandType.AcceptChallenge Then
            url = baseurl
            If e.ServerCommandStep = 1 Then
                e.ServerTextBuffer += "Accepting a challenge..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                ' The challenge password parameter is added only when a private password is set.
                If game.EditObj.PbemPrivatePassword.Length > 0 Then
                    url += "accept_challenge.php?ChallengeID=" & HttpUtility.UrlEncode(game.EditObj.PbemChallengeID) & "&ChallengePassword=" & HttpUtility.UrlEncode(game.EditObj.PbemPrivatePassword)
                Else
                    url += "accept_challenge.php?ChallengeID=" & HttpUtility.UrlEncode(game.EditObj.PbemChallengeID)
                End If
            End If
        End If


        'CANCEL CHALLENGE
        If e.ServerCommand = ServerCommandType.CancelChallenge Then
            url = baseurl
            If e.ServerCommandStep = 1 Then
                e.ServerTextBuffer += "Cancelling a challenge..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                url += "cancel_challenge.php?ChallengeID=" & HttpUtility.UrlEncode(game.EditObj.PbemChallengeID)
            End If
        End If


        'PLAY TURN
        If e.ServerCommand = ServerCommandType.PlayTurn Then
            url = baseurl
            If e.ServerCommandStep = 1 Then
                e.ServerTextBuffer += "Playing a turn (downloading game file)..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                url += "download_instance.php?InstanceID=" & HttpUtility.UrlEncode(game.EditObj.PbemGameID)
            End If

        End If

        'CLAIM A GAME
        If e.ServerCommand = ServerCommandType.Claim Then
            url = baseurl
            If e.ServerCommandStep = 1 Then
                e.ServerTextBuffer += "Claiming a game..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                ' Uses e.PbemGameID. `e` is the same object as game.EditObj, so this is the game
                ' id used by the other commands.
                url += "claim_old_game.php?InstanceID=" & HttpUtility.UrlEncode(e.PbemGameID)
            End If
        End If

        'CHALLENGE
        If e.ServerCommand = ServerCommandType.Challenge Then
            url = baseurl
            If e.ServerCommandStep = 1 Then
                Dim challengeplayerside As Integer = 1
                Dim firstplayerside As Integer = 1
                For i = 0 To game.Data.RegimeCounter
                    If Not game.Data.RegimeObj(i).Sleep And Not game.Data.RegimeObj(i).AI Then
                        If game.Data.RegimeObj(i).PbemPlayer = 1 Then
                            challengeplayerside = 1
                            firstplayerside = 1
                            Exit For
                        ElseIf game.Data.RegimeObj(i).PbemPlayer = 2 Then
                            challengeplayerside = 1
                            firstplayerside = 2
                            Exit For
                        End If
                    End If
                Next
                e.ServerTextBuffer += "Issuing a challenge..." & vbCrLf
                e.ServerGenericReply = ServerGenericReplyType.Failure
                url += "issue_challenge.php?"
                url += "GameName=" & HttpUtility.UrlEncode(game.EditObj.PbemTitle)
                If game.EditObj.PbemPrivatePassword.Length > 0 Then url += "&ChallengePassword=" & HttpUtility.UrlEncode(game.EditObj.PbemPrivatePassword)
                ' The integer is converted to text implicitly before encoding.
                url += "&ChallengerSide=" & HttpUtility.UrlEncode(challengeplayerside)
                url += "&FirstPlayerSide=" & HttpUtility.UrlEncode(firstplayerside)
                url += "&ProductID=" & HttpUtility.UrlEncode("0")
                ' The army name always comes from regime 0, whichever regime the side scan above
                ' picked.
                url += "&ArmyName=" & HttpUtility.UrlEncode(game.Data.RegimeObj(0).Name)
                url += "&ArmyPoints=" & HttpUtility.UrlEncode("0")
                url += "&ShowName=" & HttpUtility.UrlEncode("1")
                url += "&MiscData=" & HttpUtility.UrlEncode(game.EditObj.PbemMiscString)
                ' Str puts a leading space before non-negative numbers, which Trim removes, so a
                ' 2500-byte file gives FileSize=2500. ServerUploadFile must be set before Go runs
                ' a Challenge, because both this line and the upload read its bounds.
                url += "&FileSize=" & HttpUtility.UrlEncode(Trim(Str(game.EditObj.ServerUploadFile.GetUpperBound(0) + 1)))
            End If
        End If

        'UPLOADINSTANCE
        If e.ServerCommand = ServerCommandType.UploadInstance Then
            url = baseurl
            ' An offset added to the step number in both SetUrl and ReadReceive. At 0, steps 1 to
            ' 3 map directly to the three checks.
            command_level = 0

            'First check: Is Serial number OK?
            If e.ServerCommandStep + command_level = 1 Then
                e.ServerTextBuffer += "Checking serial number..." & vbCrLf
                e.ServerSerialReply = ServerSerialReplyType.SerialFailure
                url += "serial_information.php?serial_num=" & HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&password=YOUR_EXCHANGE_PASSWORD"
            End If

            'Second check: Is user-password combination OK?
            If e.ServerCommandStep + command_level = 2 Then
                e.ServerTextBuffer += "Checking username+password..." & vbCrLf
                e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                If game.EditObj.PbemSteam Then
                    url += "auth_steam.php?client_serial=" & HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                Else
                    url += "auth_steam.php?client_serial=" & HttpUtility.UrlEncode(game.EditObj.PbemSerial) & "&login=" & HttpUtility.UrlEncode(game.EditObj.PbemUserName) & "&password=" & HttpUtility.UrlEncode(game.EditObj.PbemPassword)
                End If

            End If

            'Third check: Upload the instance
            If e.ServerCommandStep + command_level = 3 Then
                e.ServerGenericReply = ServerGenericReplyType.Failure
                ' A finished game is only marked as viewed. Clearing the upload file here, before
                ' Go's upload check, means no body is sent in this step.
                If game.Data.PbemGameOver = 1 Then
                    e.ServerTextBuffer += "Marking finished game as viewed..." & vbCrLf
                    url += "mark_game_viewed.php?"
                    url += "InstanceID=" & HttpUtility.UrlEncode(game.Data.PbemGameID)
                    url += "&Viewed=" & HttpUtility.UrlEncode("1")
                    e.ServerUploadFile = Nothing
                Else
                    e.ServerTextBuffer += "Uploading turn..." & vbCrLf
                    url += "upload_instance.php?"
                    url += "GameInstanceID=" & HttpUtility.UrlEncode(game.Data.PbemGameID)


                    ' The recipient is chosen by the PbemPlayer of the regime whose index is the
                    ' current turn. A value of 1 selects PbemPlayer1's name, and any other value
                    ' selects PbemPlayer2's.
                    If game.Data.RegimeObj(game.Data.Turn).PbemPlayer = 1 Then
                        url += "&PlayerToUserName=" & HttpUtility.UrlEncode(game.Data.PbemPlayer1)
                    Else
                        url += "&PlayerToUserName=" & HttpUtility.UrlEncode(game.Data.PbemPlayer2)

                    End If
                    url += "&TurnNo=" & HttpUtility.UrlEncode(game.Data.Round)

                    ' The game counts as over when a winner index is set (greater than -1) or a
                    ' draw is flagged.
                    If game.Data.LastWinner > -1 Or game.Data.PbemDrawGame = 1 Then
                        url += "&GameOver=" & HttpUtility.UrlEncode("1")
                    Else
                        url += "&GameOver=" & HttpUtility.UrlEncode("0")
                    End If
                    url += "&AccepterArmyName=" & HttpUtility.UrlEncode("n/a")

                    url += "&FileSize=" & HttpUtility.UrlEncode(Trim(Str(game.EditObj.ServerUploadFile.GetUpperBound(0) + 1)))
                    ' Loss flags: a draw gives both players 1. Otherwise the player who is not the
                    ' winner's PbemPlayer gets 1. For example, LastWinner = 3 with
                    ' RegimeObj(3).PbemPlayer = 2 gives Player1Losses=1 and Player2Losses=0.
                    If game.Data.LastWinner > -1 Or game.Data.PbemDrawGame = 1 Then
                        If game.Data.PbemDrawGame = 1 Then
                            url += "&Player1Losses=" & HttpUtility.UrlEncode("1")
                            url += "&Player2Losses=" & HttpUtility.UrlEncode("1")
                        ElseIf game.Data.RegimeObj(game.Data.LastWinner).PbemPlayer = 1 Then
                            url += "&Player1Losses=" & HttpUtility.UrlEncode("0")
                            url += "&Player2Losses=" & HttpUtility.UrlEncode("1")
                        Else
                            url += "&Player1Losses=" & HttpUtility.UrlEncode("1")
                            url += "&Player2Losses=" & HttpUtility.UrlEncode("0")
                        End If
                        url += "&Resigned=" & HttpUtility.UrlEncode("0")
                        url += "&ScorePlayer1" & HttpUtility.UrlEncode("0")
                    End If

                End If

            End If

        End If

        'CHECK IF USER REQUESTED CANCEL
        If e.ServerOrderCancel Then
            ' Setting the maximum step to 0 makes Go skip every later iteration. Within the
            ' current one, Go sees the cancel flag, sends no request, and uses the client-cancel
            ' text as the reply.
            url = baseurl
            e.ServerCommandMaxStep = 0
        End If

    End Sub

    ''' <summary>
    ''' Interprets the text reply of the current step. The first line starts with a numeric status
    ''' code, where 0 means success. Any other first character, and the client's own 99, become 900.
    ''' Per command and step, the code sets the reply values on the edit object and may lower
    ''' ServerCommandMaxStep to stop Go early. For Refresh it parses the list lines.
    ''' ServerLostConnect is reset before interpretation, so only a 900 code sets it again here.
    ''' </summary>
    Public Sub ReadReceive()
        WriteLog("READING")
        ' Nothing means no text was collected. For text commands this becomes a 99 message, which
        ' maps to code 900. For PlayTurn it becomes "", which the check below treats as a
        ' completed download.
        If IsNothing(receive) Then
            receive = "99 ***ZERO LENGTH STRING RETURNED BY PBEM++ SERVER***"
            If e.ServerCommand = ServerCommandType.PlayTurn Then receive = ""
        End If

        'first break down the return string into lines
        Dim temp(), tempsplit() As String
        Dim code As Integer
        Dim maxline As Integer
        Dim tempsub() As String
        Dim line As String
        Dim i, j As Integer

        ' An empty PlayTurn reply means Go has already stored the downloaded file, so the step
        ' succeeds without any parsing.
        If e.ServerCommand = ServerCommandType.PlayTurn And receive = "" Then
            e.ServerStatus = ServerStatusType.Completed
            e.ServerGenericReply = ServerGenericReplyType.Succes
            Exit Sub
        End If

        ' Lines are split on LF only. The first line carries the code, and the later lines carry
        ' list data for Refresh.
        temp = receive.Split(New Char() {ControlChars.Lf})
        line = temp(0)
        ' A first character outside '0' to '9' means the reply is not a server status, so it is
        ' reported as code 900.
        If AscW(Left(line, 1)) < 48 Or AscW(Left(line, 1)) > 57 Then
            code = 900
        Else
            ' Val reads the leading digits of the first two characters. "05 text" gives 5, and "0
            ' abc" gives 0. Elsewhere, Mid(temp(0), 3) takes the text after those two characters,
            ' such as a serial or a username.
            code = Val(Left(line, 2))
        End If
        ' Client-generated messages start with 99. Mapping 99 to 900 lets them share the
        ' no-connection handling below.
        If code = 99 Then
            code = 900
        End If
        e.ServerExactErrorCode = code

        'Determine the last line that is not empty
        maxline = temp.GetUpperBound(0)
        While temp(maxline).Length = 0
            maxline -= 1
        End While
        WriteLog("READING: CODE: " & code.ToString & ", MAXLINE: " & maxline.ToString & ", SERVERCOMMAND: " & e.ServerCommand.ToString & ", SERVERCOMMANDSTEP: " & e.ServerCommandStep.ToString)

        'Code for initialization, first step (Serial number)
        e.ServerLostConnect = False
        ' For Steam without an existing account, Initialize is a single auth step. On code 0 the
        ' serial is taken from the first line and the edit object is saved to "editobj.txt". The
        ' maximum step is forced to 1 on every path, so step 2 never runs.
        If e.ServerCommand = ServerCommandType.Initialize Then
            'Special case for steam first step (username+password is incorrect)
            'Check SERIALREGISTERED first
            'And all things on the way
            If game.EditObj.PbemSteam And Not game.EditObj.PbemAlreadyAccount Then

                If e.ServerCommandStep = 1 Then
                    If code = 0 Then
                        e.ServerAuthReply = ServerAuthReplyType.AuthSucces
                        e.ServerSerialReply = ServerSerialReplyType.SerialRegistered
                        game.EditObj.PbemSerial = Mid(temp(0), 3)
                        game.EditObj.Save("editobj.txt")
                    Else
                        e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                        e.ServerSerialReply = ServerSerialReplyType.SerialNotRegistered
                    End If
                End If

                e.ServerCommandMaxStep = 1

            Else
                'Either if buypbem, or if steam and alreadyaccount=true
                If e.ServerCommandStep = 1 Then
                    If code = 0 Then
                        e.ServerSerialReply = ServerSerialReplyType.SerialRegistered
                        e.ServerRegisterUserNameReply = Mid(temp(0), 3)
                    ElseIf code = 5 Then
                        e.ServerSerialReply = ServerSerialReplyType.SerialNotRegistered
                        e.ServerCommandMaxStep = 1
                    ElseIf code = 900 Then
                        e.ServerSerialReply = ServerSerialReplyType.NoConnection
                        e.ServerLostConnect = True
                        e.ServerCommandMaxStep = 1
                    Else
                        If game.EditObj.PbemSteam Then
                            e.ServerSerialReply = ServerSerialReplyType.SerialNotRegistered
                        Else
                            e.ServerSerialReply = ServerSerialReplyType.SerialFailure
                        End If
                        e.ServerCommandMaxStep = 1
                    End If

                ElseIf e.ServerCommandStep = 2 Then
                    If code = 0 Then
                        e.ServerAuthReply = ServerAuthReplyType.AuthSucces
                    Else
                        e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    End If
                End If
            End If

        End If


        ' On Steam, a failed registration stops the command at step 1. Step 2 authenticates and
        ' saves the serial the server returned, and then caps the command at 2 steps.
        If e.ServerCommand = ServerCommandType.Register Then
            If game.EditObj.PbemSteam Then
                If e.ServerCommandStep = 1 Then
                    If code = 0 Then
                        e.ServerRegisterReply = ServerRegisterReplyType.RegisterationSucces
                    Else
                        e.ServerRegisterReply = ServerRegisterReplyType.RegisterationFailure
                        e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                        e.ServerCommandMaxStep = 1
                    End If
                ElseIf e.ServerCommandStep = 2 Then
                    If code = 0 Then
                        e.ServerAuthReply = ServerAuthReplyType.AuthSucces
                        game.EditObj.PbemSerial = Mid(temp(0), 3)
                        game.EditObj.Save("editobj.txt")
                    Else
                        e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    End If
                    e.ServerCommandMaxStep = 2

                End If
            ElseIf Not game.EditObj.PbemSteam Then
                If e.ServerCommandStep = 1 Then
                    If code = 0 Then
                        e.ServerSerialReply = ServerSerialReplyType.SerialRegistered
                        e.ServerRegisterUserNameReply = Mid(temp(0), 3)
                        e.ServerCommandMaxStep = 1
                    ElseIf code = 5 Then
                        e.ServerSerialReply = ServerSerialReplyType.SerialNotRegistered
                    Else
                        e.ServerSerialReply = ServerSerialReplyType.SerialFailure
                        e.ServerCommandMaxStep = 1
                    End If

                ElseIf e.ServerCommandStep = 2 Then
                    If code = 0 Then
                        e.ServerRegisterReply = ServerRegisterReplyType.RegisterationSucces
                    Else
                        e.ServerRegisterReply = ServerRegisterReplyType.RegisterationFailure
                        e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                        e.ServerCommandMaxStep = 1
                    End If

                ElseIf e.ServerCommandStep = 3 Then
                    If code = 0 Then
                        e.ServerAuthReply = ServerAuthReplyType.AuthSucces
                    Else
                        e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    End If

                End If

            End If
        End If

        'Code for second login phase (authenticate)
        If e.ServerCommand = ServerCommandType.Login Then
            ' Login is a single step. On Steam, a successful reply also carries the serial, which
            ' is saved to "editobj.txt".
            If e.ServerCommandStep = 1 Then

                If code = 0 Then
                    e.ServerAuthReply = ServerAuthReplyType.AuthSucces
                    If game.EditObj.PbemSteam Then
                        game.EditObj.PbemSerial = Mid(temp(0), 3)
                        game.EditObj.Save("editobj.txt")
                    End If
                Else
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                End If
            End If
        End If

        If e.ServerCommand = ServerCommandType.Logout Then
            If e.ServerCommandStep = 1 Then
                ' A successful logout clears the auth state and both cached lists, so the UI
                ' cannot show data from the old session.
                If code = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    e.ServerRunningGameList = Nothing
                    e.ServerChallengeList = Nothing
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                End If
            End If
        End If

        If e.ServerCommand = ServerCommandType.CheckPlayer Then
            If e.ServerCommandStep = 1 Then
                If code = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes

                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                    ' Lowering the maximum step only matters for multi-step commands. CheckPlayer
                    ' has just 1 step, so this changes only the value left on the edit object.
                    e.ServerCommandMaxStep = 1
                End If
            End If
        End If

        'code for refresh
        If e.ServerCommand = ServerCommandType.Refresh Then
            If e.ServerCommandStep = 1 Then
                ' Each line after the first is one challenge of 12 comma-separated fields. Quoted
                ' text fields lose their first and last character, so "Alice" in quotes becomes
                ' Alice. With maxline 0 the list is created empty. A comma inside a field would
                ' shift the later columns, because the split ignores quotes.
                If code = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                    ReDim e.ServerChallengeList(maxline - 1)
                    For i = 1 To maxline
                        e.ServerChallengeList(i - 1) = New ChallengeClass
                        tempsplit = temp(i).Split(New Char() {","c})
                        e.ServerChallengeList(i - 1).challengeID = CInt(tempsplit(0))
                        e.ServerChallengeList(i - 1).challengerUserName = Mid(tempsplit(1), 2, Len(tempsplit(1)) - 2)
                        e.ServerChallengeList(i - 1).challengerSide = CInt(tempsplit(2))
                        e.ServerChallengeList(i - 1).firstPlayerSide = CInt(tempsplit(3))
                        e.ServerChallengeList(i - 1).gameName = Mid(tempsplit(4), 2, Len(tempsplit(4)) - 2)
                        e.ServerChallengeList(i - 1).dateIssued = CDate(tempsplit(5))
                        e.ServerChallengeList(i - 1).challengePrivate = CInt(tempsplit(6))
                        e.ServerChallengeList(i - 1).productID = CInt(tempsplit(7))
                        e.ServerChallengeList(i - 1).armyName = Mid(tempsplit(8), 2, Len(tempsplit(8)) - 2)
                        e.ServerChallengeList(i - 1).armyPoints = CInt(tempsplit(9))
                        e.ServerChallengeList(i - 1).showName = CInt(tempsplit(10))
                        ' miscData keeps the whole field unchanged, quotes included.
                        e.ServerChallengeList(i - 1).miscData = Mid(tempsplit(11), 1, Len(tempsplit(11)) - 0)
                    Next

                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                    e.ServerCommandMaxStep = 1
                End If

            End If
            'CODE FOR REFRESH, STEP 2 (GAMESLIST)


            If e.ServerCommandStep = 2 Then
                If code = 0 Then
                    ' One entry per list line. The array is created before parsing, so any entry
                    ' not reached keeps the value Nothing.
                    e.ServerRunningGameList = New RunningGameClass(maxline - 1) {}
                    ' Fields 0 to 9 and 15 are read for every game. Fields 10, 11, 12 and 16 are
                    ' read only for finished games. A failing line is logged and ends parsing, the
                    ' entries after it stay Nothing, and the reply is still set to success.
                    Try
                        For i = 1 To maxline
                            WriteLog("READING LINE " & i.ToString)
                            e.ServerRunningGameList(i - 1) = New RunningGameClass
                            tempsplit = temp(i).Split(New Char() {","c})
                            e.ServerRunningGameList(i - 1).gameInstanceID = CInt(tempsplit(0))
                            e.ServerRunningGameList(i - 1).pairedGameID = CInt(tempsplit(1))
                            e.ServerRunningGameList(i - 1).playerToUserName = Mid(tempsplit(2), 2, Len(tempsplit(2)) - 2)
                            e.ServerRunningGameList(i - 1).Player1UserName = Mid(tempsplit(3), 2, Len(tempsplit(3)) - 2)
                            e.ServerRunningGameList(i - 1).Player2UserName = Mid(tempsplit(4), 2, Len(tempsplit(4)) - 2)
                            e.ServerRunningGameList(i - 1).TurnNo = CInt(tempsplit(5))
                            e.ServerRunningGameList(i - 1).GameName = tempsplit(6)
                            e.ServerRunningGameList(i - 1).DateIssued = CDate(tempsplit(7))
                            e.ServerRunningGameList(i - 1).lastUploaded = CDate(tempsplit(8))
                            e.ServerRunningGameList(i - 1).GameOver = CBool(tempsplit(9))
                            e.ServerRunningGameList(i - 1).MiscData = tempsplit(15)
                            WriteLog("." & i.ToString)
                            If e.ServerRunningGameList(i - 1).GameOver Then
                                WriteLog(".." & i.ToString)

                                ' Only the first character of a loss field is checked: "1" gives a
                                ' loss of 1.0, and anything else gives 0.0.
                                If Left(tempsplit(10), 1) = "1" Then
                                    e.ServerRunningGameList(i - 1).Player1Losses = 1.0
                                Else
                                    e.ServerRunningGameList(i - 1).Player1Losses = 0.0
                                End If
                                If Left(tempsplit(11), 1) = "1" Then
                                    e.ServerRunningGameList(i - 1).Player2Losses = 1.0
                                Else
                                    e.ServerRunningGameList(i - 1).Player2Losses = 0.0
                                End If
                                e.ServerRunningGameList(i - 1).Viewed = CInt(tempsplit(12))
                                e.ServerRunningGameList(i - 1).lastTurnUploaded = CDate(tempsplit(16))
                            End If
                            WriteLog("..." & i.ToString)

                        Next
                    Catch ex As Exception
                        WriteLog("Error: " & ex.Message)
                    End Try
                    e.ServerGenericReply = ServerGenericReplyType.Succes

                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                End If
                WriteLog("....")
            End If

        End If

        'Code for issue challenge
        If e.ServerCommand = ServerCommandType.Challenge Then
            If e.ServerCommandStep = 1 Then
                If code = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                End If
            End If
        End If

        ''Code for cancel challenge
        If e.ServerCommand = ServerCommandType.CancelChallenge Then
            If e.ServerCommandStep = 1 Then
                If code = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                End If
            End If
        End If

        'Code for upload instance
        If e.ServerCommand = ServerCommandType.UploadInstance Then
            ' The same step offset as in SetUrl. Both must agree, or the replies would be
            ' interpreted for the wrong step.
            Dim command_level As Integer = 0
            'First check: Is Serial number OK?
            If e.ServerCommandStep + command_level = 1 Then
                If code = 0 Then
                    e.ServerSerialReply = ServerSerialReplyType.SerialRegistered
                    e.ServerRegisterUserNameReply = Mid(temp(0), 3)
                ElseIf code = 5 Then
                    e.ServerSerialReply = ServerSerialReplyType.SerialNotRegistered
                    e.ServerCommandMaxStep = 1
                ElseIf code = 900 Then
                    e.ServerSerialReply = ServerSerialReplyType.NoConnection
                    e.ServerLostConnect = True
                    e.ServerCommandMaxStep = 1
                Else
                    e.ServerSerialReply = ServerSerialReplyType.SerialFailure
                    e.ServerCommandMaxStep = 1
                End If

            ElseIf e.ServerCommandStep + command_level = 2 Then
                If code = 0 Then
                    e.ServerAuthReply = ServerAuthReplyType.AuthSucces
                Else
                    e.ServerAuthReply = ServerAuthReplyType.AuthFailure
                    ' A failed authentication stops the command before the upload step.
                    e.ServerCommandMaxStep = 1
                End If

            ElseIf e.ServerCommandStep + command_level = 3 Then
                If code = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                End If
                ' Step 3 is the last iteration, so this changes only the value left on the edit
                ' object, not which steps run.
                If game.EditObj.PbemSteam Then e.ServerCommandMaxStep = 2

            End If

        End If

        ''Code for claim
        If e.ServerCommand = ServerCommandType.Claim Then
            If e.ServerCommandStep = 1 Then
                If code = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                End If
            End If
        End If

        ''Code for accept challenge
        If e.ServerCommand = ServerCommandType.AcceptChallenge Then
            If e.ServerCommandStep = 1 Then
                If code = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure
                End If
            End If
        End If
        ''Code for play turn
        If e.ServerCommand = ServerCommandType.PlayTurn Then
            ' Reaching here with a PlayTurn reply means it was under 99 bytes, or a cancel text.
            ' The code then tells the server's success or failure.
            If e.ServerCommandStep = 1 Then
                If code = 0 Then
                    e.ServerGenericReply = ServerGenericReplyType.Succes
                Else
                    e.ServerGenericReply = ServerGenericReplyType.Failure

                End If

            End If
        End If
        ' Logs only the generic reply. Commands that set the serial, auth or register values leave
        ' those unlogged here.
        WriteLog("END READING. GENERICSERVERREPLY=" & e.ServerGenericReply.ToString)

    End Sub

End Class
