''' <summary>
''' Between turns. A turn that was being played (Data.InTurn) is ended first, which opens the next
''' regime's turn; in a PBEM++ game a player's ended turn is then uploaded (popup 15), and once
''' that popup closes the main menu follows, as the next side is played on the other player's
''' machine. Otherwise a human regime gets the login/start screen of GameLoopMainWindowClass; an
''' AI regime plays on the next tick, watched on the history screen while the AI thread runs (one
''' human player, AI moves shown) or straight away behind this screen, which then opens again for
''' the following regime.
''' </summary>
Public Class GameLoopScreenClass
    Inherits ScreenClass
    ''' <summary>This screen's own number (4, or 13 for the new-style one) and its history screen.</summary>
    Protected OwnScreen As Integer = 4
    Protected HistoryScreen As Integer = 6
    ''' <summary>Set when a PBEM++ player's turn was ended here: the next tick uploads it in popup 15, the tick after it goes to the main menu.</summary>
    Dim Upload, Uploaded As Boolean

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        Me.New(tgame, tformref, New GameLoopMainWindowClass(tgame), tgame.BACKGROUND2BRADATRO)
    End Sub

    Protected Sub New(ByRef tgame As GameClass, ByVal tformref As Form1, ByVal win As GameLoopMainWindowClass, ByVal background As Integer)
        MyBase.New(tgame, background, tformref)
        ' A PBEM++ player's ended turn (not the round 0 the setup ends to open the first turn) is packed
        ' as a challenge is and uploaded for the next player from the next tick.
        Upload = Game.Data.InTurn And Game.Data.PbemGameID > 0 And Game.Data.Round > 0 AndAlso Not Game.Data.RegimeObj(Game.Data.Turn).AI
        If Game.Data.InTurn Then Game.ProcessingObj.EndTurn()
        If Upload Then
            Dim f As String = IO.Path.GetTempFileName()
            Game.Data.serialize(f)
            Game.HandyFunctionsObj.ZipFile(f)
            EditObj.ServerUploadFile = IO.File.ReadAllBytes(f)
            IO.File.Delete(f)
            EditObj.ServerCommand = ServerCommandType.UploadInstance
        End If
        AddCentered(win, 1024, 768)
        If Not Game.Data.RegimeObj(Game.Data.Turn).AI Then win.EnterTurn()
    End Sub

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim res As ScreenReturnClass = MyBase.HandleTimer()
        If Uploaded Then
            EditObj.ShowInitialMenu = True
            res.NewScreen = 1
            Return res
        End If
        If Upload Then
            Upload = False
            Uploaded = True
            EditObj.PopupValue = 15
            res.OpenPopUp = True
            res.NewScreen = 14
            Return res
        End If
        If res.NewScreen > 0 Or Not Game.Data.RegimeObj(Game.Data.Turn).AI Or Game.Data.Winner > -1 Then Return res
        Game.Data.InTurn = True
        ' InitAI runs here, as it clears AIRunning when done; the thread then runs ExecuteAI.
        If Game.Data.UseAI = 1 Then Game.NewAIObj.InitAI()
        Game.AIRunning = True
        If Game.Data.UseAI > 0 And Not Game.Data.DontShowAIMove And Game.HandyFunctionsObj.GetHumanPlayers() = 1 Then
            Game.EditObj.TempAIWatch = True
            Game.AIThreadRunning = True
            Game.AIThread = New Threading.Thread(AddressOf RunAI)
            Game.AIThread.Start()
            res.NewScreen = HistoryScreen
        Else
            FormRef.Cursor = Cursors.WaitCursor
            RunAI()
            FormRef.Cursor = Cursors.Default
            res.NewScreen = OwnScreen
        End If
        Return res
    End Function

    ''' <summary>The AI's turn for the regime in Data.Turn (after InitAI for UseAI 1); AIRunning is cleared when it is done.</summary>
    Sub RunAI()
        If Game.Data.UseAI = 1 Then
            Game.NewAIObj.ExecuteAI()
        ElseIf Game.Data.UseAI = 2 Then
            If IsNothing(Game.DC2AIObj) Then Game.DC2AIObj = New DC2AIClass(Game)
            Game.DC2AIObj.ExecuteAI()
        End If
        Game.AIRunning = False
    End Sub
End Class
