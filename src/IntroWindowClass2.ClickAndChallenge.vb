Partial Public Class IntroWindowClass2
    ''' <summary>
    ''' Back returns to the main menu, START begins the game (through the game loop, which opens the
    ''' first turn), CHALLENGE uploads the set-up game to the PBEM++ server, EDIT and SIMPLE EDITOR
    ''' open the editors. The option buttons toggle the setting they show, a click on an opponent
    ''' toggles it between AI and human, and the title and password fields take the typing.
    ''' Settings can only be changed outside pbem or while making a challenge.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim rw As New WindowReturnClass
        Dim i, j, r As Integer
        Dim canSet As Boolean = game.EditObj.PbemGameSetup = PbemGameSetupPhase.None Or game.EditObj.PbemGameSetup = PbemGameSetupPhase.MakingChallenge
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Dim id As Integer = SubPartID(i)
                Select Case id
                    Case cancelID
                        game.EditObj.PbemGameSetup = PbemGameSetupPhase.None
                        game.EditObj.ShowInitialMenu = True
                        rw.AddCommand(3, 1)
                        Return rw
                    Case BStartGameID
                        If game.EditObj.PbemGameSetup = PbemGameSetupPhase.MakingChallenge Then
                            IssueChallenge()
                            rw.AddCommand(5, 14)
                            Return rw
                        End If
                        ' A scenario that has not started yet has its first turn opened by the
                        ' end-of-turn routine: the last regime counts as having just played round 0.
                        If game.Data.Round = 0 Then
                            game.Data.Turn = game.Data.RegimeCounter
                            game.Data.InTurn = True
                        End If
                        game.EditObj.ShowInitialMenu = False
                        rw.AddCommand(3, 13)
                        Return rw
                    Case BEditorID
                        rw.AddCommand(3, 2)
                        Return rw
                    Case BSimpleId
                        rw.AddCommand(3, 17)
                        Return rw
                    Case pass, title
                        selectedid = id
                    Case TempText
                        SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                    Case RegimeListId
                        r = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        If r > -1 And canSet Then
                            ' While making a challenge a side steps AI, challenger, opponent.
                            With game.Data.RegimeObj(r)
                                If game.EditObj.PbemGameSetup = PbemGameSetupPhase.None Then
                                    .AI = Not .AI
                                ElseIf .AI Then
                                    .AI = False : .PbemPlayer = 1
                                ElseIf .PbemPlayer = 1 Then
                                    .PbemPlayer = 2
                                Else
                                    .AI = True : .PbemPlayer = 0
                                End If
                            End With
                            detailnr = r
                            DoStuff()
                        End If
                        SubPartFlag(i) = True
                    Case Else
                        If Not canSet Then Return rw
                        If id = opt1 Then game.Data.FOWOn = Not game.Data.FOWOn
                        If id = opt2 Then game.Data.ShrowdOn = Not game.Data.ShrowdOn
                        If id = opt3 Then game.Data.PasswordsOn = Not game.Data.PasswordsOn
                        If id = opt5 Then game.Data.PBEM = Not game.Data.PBEM
                        If id = opt7 Then game.Data.ShrowdPeek = Not game.Data.ShrowdPeek
                        If id = opt9 Then game.Data.DontShowAIMove = Not game.Data.DontShowAIMove
                        If id = opt10 Then game.Data.UncertaintyOn = Not game.Data.UncertaintyOn
                        ' Difficulty and speed step through the levels DoStuff names, for every regime.
                        For r = 0 To game.Data.RegimeCounter
                            With game.Data.RegimeObj(r)
                                If id = opt6 And game.Data.Product = 6 Then .AIHelpStrategic = (.AIHelpStrategic + 50) Mod 250
                                If id = opt6 And game.Data.Product <> 6 Then
                                    .AIHelpMove = If(.AIHelpMove >= 50, 0, If(.AIHelpMove = 0, 20, .AIHelpMove + 10))
                                    .AIHelpCombat = .AIHelpMove
                                End If
                                If id = opt4 Then .ProdBonus = If(.ProdBonus = 0, 100, If(.ProdBonus <= 100, 250, 0))
                            End With
                        Next r
                        For j = 0 To 11
                            If id = vari(j) Then game.Data.GameSlot(game.Data.Variants(j)) = If(game.Data.GameSlot(game.Data.Variants(j)) > 0, -1, 1)
                        Next j
                        DoStuff()
                End Select
                rw.SetFlag(True)
                Return rw
            End If
        Next i
        Return rw
    End Function

    ''' <summary>
    ''' Puts the settings in PbemMiscString the way the constructor reads PbemChallengeMiscData
    ''' (1-40 scenario name, 41-44 options, 45-56 variants, 57-64 sides of regimes 0 to 7), packs
    ''' the game as the upload and asks popup 15 to send the challenge.
    ''' </summary>
    Sub IssueChallenge()
        Dim s As String = Left(game.Data.Name & Space(40), 40)
        Dim i As Integer
        s &= If(game.Data.FOWOn, "1", "0") & If(game.Data.PasswordsOn, "1", "0") & If(game.Data.PBEM, "1", "0") & If(game.Data.DontShowAIMove, "1", "0")
        For i = 0 To 11
            s &= If(game.Data.Variants(i) > -1 AndAlso game.Data.GameSlot(game.Data.Variants(i)) > 0, "1", "0")
        Next
        For i = 0 To 7
            If i > game.Data.RegimeCounter OrElse game.Data.RegimeObj(i).AI Then
                s &= "0"
            Else
                s &= Trim(Str(game.Data.RegimeObj(i).PbemPlayer + 1))
            End If
        Next
        game.EditObj.PbemMiscString = s
        Dim f As String = IO.Path.GetTempFileName()
        game.Data.serialize(f)
        game.HandyFunctionsObj.ZipFile(f)
        game.EditObj.ServerUploadFile = IO.File.ReadAllBytes(f)
        IO.File.Delete(f)
        game.EditObj.ServerCommand = ServerCommandType.Challenge
        game.EditObj.PopupValue = 15
    End Sub
End Class
