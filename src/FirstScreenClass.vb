''' <summary>
''' The main menu, drawn on the screen's own background: one row per scenario in scenarios/, then
''' LOAD GAME, PBEM++, CREDITS (popup) and QUIT. A chosen scenario is loaded and its setup
''' (IntroWindowClass2) covers the menu; the setup starts the game or comes back here.
''' With ShowInitialMenu off and a scenario loaded, the setup opens at once.
''' PBEM++ turns the rows into the PBEM++ screen: LOGIN and REGISTER (the registration popup, opened
''' at once while no account is stored), and once logged in REFRESH, a challenge with each scenario,
''' the challenges listed (ACCEPT, or CANCEL for your own) and the games waiting for your turn.
''' Each server request runs in popup 15; the rows are rebuilt from its replies when it closes.
''' </summary>
Public Class FirstScreenClass
    Inherits ScreenClass
    ''' <summary>The rows as shown, what each does and the scenario, challenge or game it names.</summary>
    Dim Items As New List(Of String)
    Dim Kinds As New List(Of String)
    Dim RowData As New List(Of Integer)
    Dim Scenarios As New List(Of String)
    Dim WSetup As Integer = -1
    Dim Lobby, Pending As Boolean
    Dim Played As Integer
    ''' <summary>Set by an accepted login; kept while the program runs.</summary>
    Shared LoggedIn As Boolean
    ''' <summary>The game loop screen a loaded game goes to: 4 here, 13 from the new-style menu.</summary>
    Protected LoopScreen As Integer = 4

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND1BRADATRO, tformref)
        If Not Game.EditObj.ShowInitialMenu And Game.Data.RegimeCounter > -1 Then
            WSetup = AddCentered(New IntroWindowClass2(tgame), 1024, 768)
            Exit Sub
        End If
        EditObj.PbemGameSetup = PbemGameSetupPhase.None
        If IO.Directory.Exists(Game.AppPath & "scenarios") Then
            For Each f As String In IO.Directory.GetFiles(Game.AppPath & "scenarios", "*.dc4")
                Scenarios.Add(IO.Path.GetFileName(f))
            Next
        End If
        ShowMenu()
    End Sub

    Sub AddRow(ByVal text As String, ByVal kind As String, Optional ByVal dat As Integer = 0)
        Items.Add(text)
        Kinds.Add(kind)
        RowData.Add(dat)
    End Sub

    Function ScenarioName(ByVal i As Integer) As String
        Return UCase(IO.Path.GetFileNameWithoutExtension(Scenarios(i)))
    End Function

    Sub ShowMenu()
        Dim i As Integer
        Items.Clear() : Kinds.Clear() : RowData.Clear()
        If Not Lobby Then
            For i = 0 To Scenarios.Count - 1
                AddRow(ScenarioName(i), "SCENARIO", i)
            Next
            For Each s As String In {"LOAD GAME", "PBEM++", "CREDITS", "QUIT"}
                AddRow(s, s)
            Next
            Exit Sub
        End If
        If Not LoggedIn Then
            AddRow("LOGIN", "LOGIN")
            AddRow("REGISTER", "REGISTER")
        Else
            AddRow("REFRESH", "REFRESH")
            For i = 0 To Scenarios.Count - 1
                AddRow("CHALLENGE WITH " & ScenarioName(i), "CHALLENGE", i)
            Next
            If Not IsNothing(EditObj.ServerChallengeList) Then
                For i = 0 To EditObj.ServerChallengeList.GetUpperBound(0)
                    With EditObj.ServerChallengeList(i)
                        If LCase(.challengerUserName) = LCase(EditObj.PbemUserName) Then
                            AddRow("CANCEL " & UCase(.gameName), "CANCEL", i)
                        Else
                            AddRow("ACCEPT " & UCase(.gameName) & " OF " & UCase(.challengerUserName), "ACCEPT", i)
                        End If
                    End With
                Next
            End If
            If Not IsNothing(EditObj.ServerRunningGameList) Then
                For i = 0 To EditObj.ServerRunningGameList.GetUpperBound(0)
                    With EditObj.ServerRunningGameList(i)
                        If Not .GameOver And LCase(.playerToUserName) = LCase(EditObj.PbemUserName) Then AddRow("PLAY TURN " & UCase(.GameName), "PLAY", i)
                    End With
                Next
            End If
        End If
        AddRow("BACK", "BACK")
    End Sub

    ''' <summary>The menu rows are drawn over the screen while no setup window covers it.</summary>
    Public Overrides Function Paint(Optional ByVal onlyToolTip As Boolean = False) As Bitmap
        Dim bmp As Bitmap = MyBase.Paint(onlyToolTip)
        If WSetup > -1 Then Return bmp
        Dim g As Graphics = Graphics.FromImage(bmp)
        DrawMod.DrawTextColouredBradatroCenter(g, If(Lobby, "PBEM++", "MAIN MENU"), Game.BradatroFont1, ScreenWidth \ 2, RowY(-1), Color.White, False)
        For i As Integer = 0 To Items.Count - 1
            DrawMod.DrawBlock(g, ScreenWidth \ 2 - 200, RowY(i), 400, 32, 0, 0, 0, 128)
            DrawMod.DrawTextColouredBradatroCenter(g, Items(i), Game.BradatroFont4, ScreenWidth \ 2, RowY(i) + 6, Color.White, False)
        Next
        g.Dispose()
        Return bmp
    End Function

    Function RowY(ByVal i As Integer) As Integer
        Return Math.Max(40, (ScreenHeight - 40 * Items.Count) \ 2) + 40 * i
    End Function

    ''' <summary>Opens the popup screen (14) showing popup nr (EditObj.PopupValue).</summary>
    Function PopUp(ByVal nr As Integer, ByVal res As ScreenReturnClass) As ScreenReturnClass
        EditObj.PopupValue = nr
        res.OpenPopUp = True
        res.NewScreen = 14
        Return res
    End Function

    ''' <summary>Asks popup 15 to run a server command; its replies are read when the popup closes.</summary>
    Function Ask(ByVal command As ServerCommandType, ByVal res As ScreenReturnClass) As ScreenReturnClass
        EditObj.ServerCommand = command
        Pending = True
        Return PopUp(15, res)
    End Function

    ''' <summary>
    ''' After a server request: an accepted login opens the lobby rows, a downloaded turn is loaded
    ''' and its setup (START PBEM++) covers the menu.
    ''' </summary>
    Sub ServerDone()
        If EditObj.ServerCommand = ServerCommandType.Login Then LoggedIn = EditObj.ServerExactErrorCode = 0 And EditObj.ServerAuthReply = ServerAuthReplyType.AuthSucces
        If EditObj.ServerCommand = ServerCommandType.PlayTurn And EditObj.ServerGenericReply = ServerGenericReplyType.Succes And Not IsNothing(EditObj.ServerDownloadFile) Then
            IO.File.WriteAllBytes(Game.AppPath & "pbemturn.dc4", EditObj.ServerDownloadFile)
            Game.Data.LoadGame = "pbemturn.dc4"
            Game.HandyFunctionsObj.LoadGameNow()
            With EditObj.ServerRunningGameList(Played)
                Game.Data.PbemGameID = .gameInstanceID
                Game.Data.PbemPlayer1 = .Player1UserName
                Game.Data.PbemPlayer2 = .Player2UserName
                EditObj.PbemPlayer2 = .Player2UserName
                EditObj.PbemChallengeMiscData = .MiscData
            End With
            EditObj.PbemGameSetup = PbemGameSetupPhase.PlayTurn
            WSetup = AddCentered(New IntroWindowClass2(Game), 1024, 768)
        End If
        ShowMenu()
    End Sub

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim res As ScreenReturnClass = MyBase.HandleTimer()
        If Pending Then
            Pending = False
            ServerDone()
            res.flag = True
            ' An accepted or cancelled challenge leaves the lists, which are asked for again at once.
            If EditObj.ServerCommand = ServerCommandType.AcceptChallenge Or EditObj.ServerCommand = ServerCommandType.CancelChallenge Then Return Ask(ServerCommandType.Refresh, res)
        End If
        Return res
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        If WSetup > -1 Then Return MyBase.HandleMouseClick(x, y, b)
        Dim res As New ScreenReturnClass
        Dim i As Integer = (y - RowY(0)) \ 40
        If Math.Abs(x - ScreenWidth \ 2) > 200 Or y < RowY(0) Or i >= Items.Count Then Return res
        res.flag = True
        Dim d As Integer = RowData(i)
        Select Case Kinds(i)
            Case "QUIT"
                ' The form closes once the program is idle: closed within the click, its quit message
                ' would be taken by the click handler's DoEvents and the program would go on running.
                Dim quit As EventHandler = Nothing
                quit = Sub()
                           RemoveHandler Application.Idle, quit
                           FormRef.Close()
                       End Sub
                AddHandler Application.Idle, quit
            Case "CREDITS", "REGISTER"
                PopUp(If(Kinds(i) = "CREDITS", 41, 40), res)
            Case "PBEM++", "BACK"
                Lobby = Kinds(i) = "PBEM++"
                ShowMenu()
                If Lobby And EditObj.PbemUserName = "" Then PopUp(40, res)
            Case "LOGIN"
                Return Ask(ServerCommandType.Login, res)
            Case "REFRESH"
                Return Ask(ServerCommandType.Refresh, res)
            Case "ACCEPT", "CANCEL"
                EditObj.PbemChallengeID = EditObj.ServerChallengeList(d).challengeID
                EditObj.PbemPrivatePassword = ""
                ' A private challenge is accepted with the password its challenger gave.
                If Kinds(i) = "ACCEPT" AndAlso EditObj.ServerChallengeList(d).challengePrivate > 0 Then EditObj.PbemPrivatePassword = InputBox("This challenge is private. Please give its password...", "PBEM++")
                Return Ask(If(Kinds(i) = "ACCEPT", ServerCommandType.AcceptChallenge, ServerCommandType.CancelChallenge), res)
            Case "PLAY"
                Played = d
                EditObj.PbemGameID = EditObj.ServerRunningGameList(d).gameInstanceID
                Return Ask(ServerCommandType.PlayTurn, res)
            Case "LOAD GAME"
                Using dlg As New OpenFileDialog
                    dlg.Filter = "Saved game (*.dc4)|*.dc4"
                    dlg.InitialDirectory = Game.AppPath_SAVEGAMES
                    If dlg.ShowDialog() <> DialogResult.OK Then Return res
                    Game.Data.LoadGame = If(dlg.FileName.StartsWith(Game.AppPath), dlg.FileName.Substring(Game.AppPath.Length), dlg.FileName)
                End Using
                Game.HandyFunctionsObj.LoadGameNow()
                res.NewScreen = LoopScreen
            Case Else
                ' A scenario: its setup, or with CHALLENGE the setup of a challenge to issue.
                Game.Data.LoadGame = "scenarios/" & Scenarios(d)
                Game.HandyFunctionsObj.LoadGameNow()
                If Kinds(i) = "CHALLENGE" Then EditObj.PbemGameSetup = PbemGameSetupPhase.MakingChallenge
                WSetup = AddCentered(New IntroWindowClass2(Game), 1024, 768)
        End Select
        Return res
    End Function
End Class
