' Builds the scenario setup screen shown before a game starts, covering an ordinary new game and
' the PBEM phases of making, inspecting or playing a challenge. The constructor first settles the
' game data: it decodes the stored challenge string into settings and controller choices, or
' assigns PBEM player numbers when a challenge is being made. It then calls DoStuff, which removes
' every control and draws the whole screen again from that data. Each field ending in an ID or
' named opt/txt holds the subpart ID that AddSubPart returned, and zero means the control is
' absent. handleTimer copies typed text into the title and password fields and back into EditObj,
' doregimelist fills the opponents list, and HandleToolTip maps the hovered control to its help
' text.
Partial Public Class IntroWindowClass2
    Inherits WindowClass
    ''' <summary>
    ''' Subpart IDs of the screen's controls. DoStuff removes each one that is above zero before
    ''' rebuilding, and HandleToolTip matches hovered subparts against them.
    ''' </summary>
    Dim BStartGameID, Bstartgame2id, BLoadGameID, BSaveGameID, BRandomID, BEditorID, BSimpleId, BEditorIDb, BSimpleIdb, TempText, TempText2, txt1, txt2, txt3, pass, passText, title, opt1, opt2, opt3, opt4, opt5, opt6, opt7, txt7, txt4, txt5, txt6, txt8, opt8, txt9, opt9, opt10, cancelID As Integer
    ''' <summary>
    ''' Declared with upper bound 11, so each array has 12 entries, one per entry of
    ''' game.Data.Variants; vari(i) is the radio button for variant i.
    ''' </summary>
    Dim vari(11), varitext(11) As Integer
    ''' <summary>
    ''' Rebuilt from scratch on every doregimelist call; RegimeListId stays zero until the list
    ''' subpart is first created, after which the same subpart is refreshed with the new list.
    ''' </summary>
    Dim RegimeListObj As ListClass
    Dim RegimeListId As Integer
    Dim tempBlink As Single = 0
    ''' <summary>
    ''' Regime index whose row doregimelist selects; at -1 no regime matches, so the list is
    ''' refreshed with no selected row.
    ''' </summary>
    Dim detailnr As Integer = -1
    ''' <summary>
    ''' Starts at -1, so it matches neither pass nor title (both zero or positive) and handleTimer
    ''' applies no typed text until it is set.
    ''' </summary>
    Dim selectedid As Integer

    Public Sub New(ByRef tGame As GameClass)
        ' A 1024 by 768 window over the shared background bitmap; DoStuff redraws that same
        ' background size on every rebuild.
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND1BRADATRO, False, 0, True, "", True, Nothing, -1, -1, False)
        NewGfx = True

        ' The challenge title defaults to the scenario name; DoStuff shows it in an editable field
        ' only while a challenge is being made.
        game.EditObj.PbemTitle = game.Data.Name

        selectedid = -1
        ' The 300 by 215 size matches the map frame DoStuff draws at 620,458, so the bitmap fills
        ' it exactly.
        game.EditObj.MiniMap = New Bitmap(300, 215, System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
        game.EditObj.MiniMap.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 300, 215, False, False, True, False, -1, False, False, False, False, False, False, False)

        ' Cleared on entry; handleTimer then keeps it equal to the password field's text while
        ' that field exists.
        game.EditObj.PbemPrivatePassword = ""

        Dim i As Integer
        Dim caun As Integer = 0
        Dim autp As Integer = 0


        ' Takes the editor's hide-AI-moves choice first; when a challenge string is decoded below
        ' it overrides this value.
        game.Data.DontShowAIMove = game.EditObj.dontShowAImoves


        ' Only an existing challenge carries settings to decode; when making a new challenge the
        ' current scenario data is used as it stands.
        If game.EditObj.PbemGameSetup = PbemGameSetupPhase.Inspecting Or game.EditObj.PbemGameSetup = PbemGameSetupPhase.PlayTurn Then
            ' Strings shorter than 60 characters are ignored and the scenario keeps its own
            ' settings. Mid is 1-based, and positions past the end give an empty string whose Val
            ' is 0.
            If game.EditObj.PbemChallengeMiscData.Length < 60 Then

            Else
                ' Positions 41 to 44 are one-digit flags for fog of war, passwords, PBEM
                ' protection and hiding AI moves; each flag is first cleared and only the digit 1
                ' turns it back on.
                game.Data.FOWOn = False
                If Val(Mid(game.EditObj.PbemChallengeMiscData, 41, 1)) = 1 Then game.Data.FOWOn = True
                game.Data.PasswordsOn = False
                If Val(Mid(game.EditObj.PbemChallengeMiscData, 42, 1)) = 1 Then game.Data.PasswordsOn = True
                game.Data.PBEM = False
                If Val(Mid(game.EditObj.PbemChallengeMiscData, 43, 1)) = 1 Then game.Data.PBEM = True
                game.Data.DontShowAIMove = False
                If Val(Mid(game.EditObj.PbemChallengeMiscData, 44, 1)) = 1 Then game.Data.DontShowAIMove = True

                ' Positions 45 to 56 hold one digit per variant slot i; any digit above zero sets
                ' that slot to 1 and anything else, including a blank, sets it to -1. Entries
                ' whose Variants value is -1 have no slot and are skipped.
                For i = 0 To 11
                    If game.Data.Variants(i) > -1 Then
                        If (Val(Mid(game.EditObj.PbemChallengeMiscData, 45 + i, 1)) > 0) Then
                            game.Data.GameSlot(game.Data.Variants(i)) = 1
                        Else
                            game.Data.GameSlot(game.Data.Variants(i)) = -1
                        End If
                    End If
                Next i
                ' Positions 57 to 64 hold one digit for each of the first eight regimes; Math.Min
                ' stops the loop at the last regime when there are fewer, and with RegimeCounter
                ' -1 it runs zero times. Digit 0 makes the regime AI, 2 makes it human player 1, 3
                ' makes it human player 2, and any other digit leaves it unchanged. Example: "0"
                ' at 57 and "2" at 58 make regime 0 AI and regime 1 player 1.
                For i = 0 To Math.Min(7, game.Data.RegimeCounter)
                    If Val(Mid(game.EditObj.PbemChallengeMiscData, 57 + i, 1)) = 0 Then
                        game.Data.RegimeObj(i).AI = True
                    Else
                        If Val(Mid(game.EditObj.PbemChallengeMiscData, 57 + i, 1)) = 2 Then
                            game.Data.RegimeObj(i).AI = False
                            game.Data.RegimeObj(i).PbemPlayer = 1
                        Else
                            If Val(Mid(game.EditObj.PbemChallengeMiscData, 57 + i, 1)) = 3 Then
                                game.Data.RegimeObj(i).AI = False
                                game.Data.RegimeObj(i).PbemPlayer = 2
                            End If
                        End If
                    End If
                Next i
            End If

        End If

        ' Flags set to 1 once player 2 (wich) or player 1 (autp) has been handed out; the fallback
        ' passes below read them to give out only the missing number.
        Dim wich As Integer = 0
        Dim Humans As Integer = 0
        ' When making a challenge every human regime must carry player number 1 or 2, and the
        ' challenge button in DoStuff is only enabled when both numbers are present.
        If game.EditObj.PbemGameSetup = PbemGameSetupPhase.MakingChallenge Then
            For i = 0 To game.Data.RegimeCounter
                ' Regimes that already hold a positive player number keep it, and their number
                ' does not set autp or wich.
                If game.Data.RegimeObj(i).PbemPlayer <= 0 Then

                    ' AI or sleeping regimes get number 0, which doregimelist does not show as
                    ' challenger or opponent.
                    If game.Data.RegimeObj(i).AI = True Or game.Data.RegimeObj(i).Sleep = True Then
                        game.Data.RegimeObj(i).PbemPlayer = 0
                    Else
                        ' caun cycles 1, 2, 1, 2 over human regimes in index order; for example
                        ' three humans without numbers get 1, 2 and 1.
                        caun = caun + 1
                        If caun > 2 Then caun = 1
                        If autp = 0 And caun = 1 Then autp = 1
                        If wich = 0 And caun = 2 Then wich = 1
                        game.Data.RegimeObj(i).PbemPlayer = caun
                    End If


                End If
                ' Counts awake human regimes whether or not they were numbered in this pass.
                If game.Data.RegimeObj(i).Sleep = False And game.Data.RegimeObj(i).AI = False Then Humans += 1
            Next i
            ' With at most one human a challenge has no second side, so the first awake AI regime
            ' is turned human and given the missing number, player 1 before player 2. It is
            ' counted even when both numbers are already taken, in which case it is left
            ' unchanged. Nothing is converted when NoPlayChoice is set.
            If Humans <= 1 Then
                For i = 0 To game.Data.RegimeCounter
                    If game.Data.RegimeObj(i).Sleep = False And game.Data.RegimeObj(i).AI = True And game.Data.NoPlayChoice = False Then
                        Humans += 1
                        If autp = 0 Then
                            game.Data.RegimeObj(i).PbemPlayer = 1
                            autp = 1
                            game.Data.RegimeObj(i).AI = False
                        ElseIf wich = 0 Then
                            game.Data.RegimeObj(i).PbemPlayer = 2
                            wich = 1
                            game.Data.RegimeObj(i).AI = False
                        End If
                        Exit For
                    End If
                Next i
            End If
            ' Runs again when the first pass still left at most one human, for example when the
            ' scenario started with none. The first converted regime is no longer AI, so this pass
            ' finds the next awake AI regime. The two checks here are independent, so that regime
            ' takes whichever number is missing, and 2 when both are.
            If Humans <= 1 Then
                For i = 0 To game.Data.RegimeCounter
                    If game.Data.RegimeObj(i).Sleep = False And game.Data.RegimeObj(i).AI = True And game.Data.NoPlayChoice = False Then
                        Humans += 1
                        If autp = 0 Then
                            game.Data.RegimeObj(i).PbemPlayer = 1
                            autp = 1
                            game.Data.RegimeObj(i).AI = False
                        End If
                        If wich = 0 Then
                            game.Data.RegimeObj(i).PbemPlayer = 2
                            wich = 1
                            game.Data.RegimeObj(i).AI = False
                        End If
                        Exit For
                    End If
                Next i
            End If
        End If
        ' Runs after the data above is settled, so the buttons and the opponents list show the
        ' final assignments.
        DoStuff()

    End Sub
    ''' <summary>
    ''' nr is a Windows virtual key code: 37 to 40 are the arrow keys and 27 is Escape.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim i, id, cou, vl As Integer
        Dim v As Boolean
        Dim rw As WindowReturnClass
        Dim MyText As String
        Dim x, y, w, h As Integer
        rw = New WindowReturnClass
        If nr = 40 Then
            ' The arrow keys scroll the description text area TempText and flag it for redraw,
            ' whichever control has focus.
            SubPartList(SubpartNr(TempText)).ShiftDown()
            subpartflag(SubpartNr(TempText)) = True
            rw.SetFlag(True)
        End If
        If nr = 38 Then
            SubPartList(SubpartNr(TempText)).ShiftUp()
            subpartflag(SubpartNr(TempText)) = True
            rw.SetFlag(True)
        End If
        If nr = 37 Then
            SubPartList(SubpartNr(TempText)).ShiftLeft()
            subpartflag(SubpartNr(TempText)) = True
            rw.SetFlag(True)
        End If
        If nr = 39 Then
            SubPartList(SubpartNr(TempText)).ShiftRight()
            subpartflag(SubpartNr(TempText)) = True
            rw.SetFlag(True)
        End If
        ' Escape hands HandleMouseClick a point one pixel inside the back button's box, so it
        ' takes the same route as clicking BACK.
        If nr = 27 Then rw = HandleMouseClick(SubpartX(SubpartNr(cancelID)) + 1, SubpartY(SubpartNr(cancelID)) + 1, 1) : rw.SetFlag(True) : Return rw
        Return rw

    End Function
    ''' <summary>
    ''' Rebuilds the whole screen: it removes the existing controls, redraws the background and
    ''' static text onto OwnBitmap, and adds fresh controls whose states come from game.Data and
    ''' game.EditObj. It can be called again after any setting changes.
    ''' </summary>
    Public Sub DoStuff()
        Dim editorAdmin As Boolean = False
        Dim windowobj As Graphics
        Dim hs, i, j, k As Integer
        Dim cistr, ts As String
        Dim ursize As SizeF = Nothing
        Dim prev As Integer
        Dim myfont As Font
        Dim passValue As String
        Dim x, y, w, h As Integer
        Dim refresh As Boolean
        Dim tp() As String
        Dim na, la As String

        ' The password text is read before its field is removed, so a rebuild during challenge
        ' making keeps what was typed; it is restored when the field is recreated below.
        If pass > 0 Then passValue = SubPartList(SubpartNr(pass)).GetText()
        ' Only pass and title are reset to zero here, because handleTimer reads them on every tick
        ' and must not use a removed subpart when they are not recreated.
        If pass > 0 Then RemoveSubPart(pass) : pass = 0
        If title > 0 Then RemoveSubPart(title) : title = 0
        If passText > 0 Then RemoveSubPart(passText)
        If TempText > 0 Then RemoveSubPart(TempText)
        If TempText2 > 0 Then RemoveSubPart(TempText2)
        If BStartGameID > 0 Then RemoveSubPart(BStartGameID)
        If Bstartgame2id > 0 Then RemoveSubPart(Bstartgame2id)
        If BRandomID > 0 Then RemoveSubPart(BRandomID)
        If BLoadGameID > 0 Then RemoveSubPart(BLoadGameID)
        If BEditorID > 0 Then RemoveSubPart(BEditorID)
        If BSimpleId > 0 Then RemoveSubPart(BSimpleId)
        If BEditorIDb > 0 Then RemoveSubPart(BEditorIDb)
        If BSimpleIdb > 0 Then RemoveSubPart(BSimpleIdb)
        If opt1 > 0 Then RemoveSubPart(opt1)
        If txt1 > 0 Then RemoveSubPart(txt1)
        If opt2 > 0 Then RemoveSubPart(opt2)
        If txt2 > 0 Then RemoveSubPart(txt2)
        If opt3 > 0 Then RemoveSubPart(opt3)
        If txt3 > 0 Then RemoveSubPart(txt3)
        If opt4 > 0 Then RemoveSubPart(opt4)
        If txt4 > 0 Then RemoveSubPart(txt4)
        If opt5 > 0 Then RemoveSubPart(opt5)
        If txt5 > 0 Then RemoveSubPart(txt5)
        If opt6 > 0 Then RemoveSubPart(opt6)
        If txt6 > 0 Then RemoveSubPart(txt6)
        If opt7 > 0 Then RemoveSubPart(opt7)
        If txt7 > 0 Then RemoveSubPart(txt7)
        If opt8 > 0 Then RemoveSubPart(opt8)
        If txt8 > 0 Then RemoveSubPart(txt8)
        If opt9 > 0 Then RemoveSubPart(opt9)
        If txt9 > 0 Then RemoveSubPart(txt9)
        If opt10 > 0 Then RemoveSubPart(opt10)
        ' The variant radio buttons are recreated for every filled variant entry, so all old ones
        ' go first.
        For i = 0 To 11
            If vari(i) > 0 Then RemoveSubPart(vari(i))
            If varitext(i) > 0 Then RemoveSubPart(varitext(i))
        Next i
        If cancelID > 0 Then RemoveSubPart(cancelID)

        ' Clears the mouse tooltip areas so only the ones added during this rebuild remain, such
        ' as the designer credit.
        ClearMouse()
        NewBackGroundAndClearAll(1024, 768, game.BACKGROUND1BRADATRO)


        ' All static drawing goes onto OwnBitmap through this Graphics object, which is disposed
        ' at the end of the method.
        windowobj = Graphics.FromImage(OwnBitmap)
        windowobj.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        windowobj.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
        windowobj.TextContrast = 1

        ' The title is editable only while making a challenge; handleTimer copies its text into
        ' PbemTitle. Otherwise the scenario name is drawn in upper case.
        If game.EditObj.PbemGameSetup = PbemGameSetupPhase.MakingChallenge Then
            DrawMod.DrawTextColouredBradatro(windowobj, "SCENARIO:", game.BradatroFont1, 175, 27, Color.White, False)
            title = AddSubPart(New InputTextClass(game.EditObj.PbemTitle, game.BradatroFont4, 200, 20, False, 50, True, 50), 320, 34, 200, 20, 0)
        Else
            DrawMod.DrawTextColouredBradatro(windowobj, "SCENARIO:", game.BradatroFont1, 175, 27, Color.White, False)
            DrawMod.DrawTextColouredBradatro(windowobj, UCase(game.Data.Name), game.BradatroFont2, 315, 27, Color.White, False)
        End If


        ' The credit is right-aligned so it ends near x 950: its width is measured with a 19-pixel
        ' Arial Black font and subtracted. For example a measured width of 200 puts "by:" at x 750
        ' and the names at 800.
        If Len(game.Data.Designer) < 1 Then
            ts = ""
        Else
            ts = game.Data.Designer
            If Len(game.Data.Designer2) > 0 Then ts = ts + " & " + game.Data.Designer2

            Using measureFont As New Font("Arial Black", 19, System.Drawing.FontStyle.Regular, GraphicsUnit.Pixel)
                ursize = windowobj.MeasureString("by: " & ts, measureFont)
            End Using

            w = ursize.Width
            h = ursize.Height
            x = 950 - w
            y = 27
            DrawMod.DrawTextColouredBradatro(windowobj, "by:", game.BradatroFont1, x, y, Color.White, False)
            DrawMod.DrawTextColouredBradatro(windowobj, ts, game.BradatroFont2, x + 50, y, Color.White, False)


            ' Registers the credit's box for HandleToolTip, which checks these areas before any
            ' control.
            AddMouse(New Rectangle(x, y, w, h), "", "The name of the designer of this scenario", -1, -1)

            ' The version line is drawn only in this branch, so a scenario without a designer
            ' shows no version.
            If game.Data.scenarioVersion.Length > 0 Then
                DrawMod.DrawTextColouredBradatro(windowobj, "SCN VERSION: ", game.BradatroFont14, 181, 65, Color.FromArgb(255, 240, 240, 240), False)
                DrawMod.DrawTextColouredBradatro(windowobj, game.Data.scenarioVersion.ToUpper, game.BradatroFont14, 260, 65, Color.FromArgb(255, 220, 220, 220), False)
            End If
        End If

        DrawMod.DrawBlock(windowobj, 180, 60, 775, 3, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)
        DrawMod.DrawSimple(windowobj, BitmapStore.GetBitmap(game.LOGOFLATTINY, 0), 20, 21)

        ' CampaignRoom -1 shows the minimap under a gradient and frame; otherwise no map is drawn
        ' and the description area below is made 740 wide instead of 440.
        If game.Data.CampaignRoom = -1 Then
            DrawMod.DrawSimple(windowobj, game.EditObj.MiniMap, 620, 458)
            DrawMod.DrawBlockGradient2(windowobj, 620, 458, 299, 214, game.BradatroCol1, game.BradatroCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, windowobj, 620, 458, 300, 215, -1, -1)
            DrawMod.DrawTextColouredBradatro(windowobj, "MAP", game.BradatroFont4, 630, 437, Color.White, False)
        End If

        x = 490 + game.EditObj.MiniMap.Width


        ' The AI panel needs at least one regime because it reads regime 0's settings, and it is
        ' hidden when the scenario turns AI advice off.
        If game.Data.UseAI >= 1 And game.Data.NoAIAdvice = False And game.Data.RegimeCounter > -1 Then
            If game.Data.UseAI = 1 Then DrawMod.DrawTextColouredBradatro(windowobj, "AI (DC1) SETTINGS", game.BradatroFont1, 90, 120, Color.White, False)
            If game.Data.UseAI = 2 Then DrawMod.DrawTextColouredBradatro(windowobj, "AI SETTINGS", game.BradatroFont1, 90, 120, Color.White, False)
            DrawMod.DrawBlock(windowobj, 90, 150, 250, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, game.BradatroCol3.A)
            DrawMod.DrawBlockGradient2(windowobj, 140, 158, 199, 79, game.BradatroCol1, game.BradatroCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, windowobj, 140, 158, 200, 80, -1, -1)

            ' Product 6 reads difficulty from AIHelpStrategic in steps of 50 (0 to 200) and other
            ' products from AIHelpMove (0, 20, 30, 40, 50). Any other value draws no label.
            If game.Data.Product = 6 Then
                If game.Data.RegimeObj(0).AIHelpStrategic = 0 Then DrawMod.DrawTextColouredBradatro(windowobj, "NORMAL AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                If game.Data.RegimeObj(0).AIHelpStrategic = 50 Then DrawMod.DrawTextColouredBradatro(windowobj, "CHALLENGING AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                If game.Data.RegimeObj(0).AIHelpStrategic = 100 Then DrawMod.DrawTextColouredBradatro(windowobj, "HARD AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                If game.Data.RegimeObj(0).AIHelpStrategic = 150 Then DrawMod.DrawTextColouredBradatro(windowobj, "VERY HARD AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                If game.Data.RegimeObj(0).AIHelpStrategic = 200 Then DrawMod.DrawTextColouredBradatro(windowobj, "SUPER HARD AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
            Else
                If game.Data.RegimeObj(0).AIHelpMove = 0 Then DrawMod.DrawTextColouredBradatro(windowobj, "NORMAL AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                If game.Data.RegimeObj(0).AIHelpMove = 20 Then DrawMod.DrawTextColouredBradatro(windowobj, "CHALLENGING AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                If game.Data.RegimeObj(0).AIHelpMove = 30 Then DrawMod.DrawTextColouredBradatro(windowobj, "HARD AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                If game.Data.RegimeObj(0).AIHelpMove = 40 Then DrawMod.DrawTextColouredBradatro(windowobj, "VERY HARD AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
                If game.Data.RegimeObj(0).AIHelpMove = 50 Then DrawMod.DrawTextColouredBradatro(windowobj, "SUPER HARD AI DIFFICULTY", game.BradatroFont5, 150, 170, Color.White, False)
            End If
            ' opt6 is the arrow beside the difficulty label and opt4 the arrow beside the speed
            ' label; HandleToolTip gives them the AI HELP and AI SPEED texts.
            opt6 = AddSubPart(New BradatroButtonPartClass(game.MARCARROW, 0, "", OwnBitmap, 90, 162, 0, 35), 90, 162, 35, 35, 1)
            opt4 = AddSubPart(New BradatroButtonPartClass(game.MARCARROW, 0, "", OwnBitmap, 90, 202, 0, 35), 90, 202, 35, 35, 1)
            ' ProdBonus 0 reads as fast, up to 100 as normal and up to 250 as slow; a negative
            ' value falls into the normal branch, and above 250 no label is drawn.
            If game.Data.RegimeObj(0).ProdBonus = 0 Then
                DrawMod.DrawTextColouredBradatro(windowobj, "FAST AI SPEED", game.BradatroFont5, 150, 207, Color.White, False)
            ElseIf game.Data.RegimeObj(0).ProdBonus <= 100 Then
                DrawMod.DrawTextColouredBradatro(windowobj, "NORMAL AI SPEED", game.BradatroFont5, 150, 207, Color.White, False)
            ElseIf game.Data.RegimeObj(0).ProdBonus <= 250 Then
                DrawMod.DrawTextColouredBradatro(windowobj, "SLOW AI SPEED", game.BradatroFont5, 150, 207, Color.White, False)
            End If
        End If

        ' Three framed columns: option radios beside the frame at x 420, and variants 0 to 5 and 6
        ' to 11 in the frames at 620 and 820.
        DrawMod.DrawTextColouredBradatro(windowobj, "SETTINGS", game.BradatroFont1, 370, 120, Color.White, False)
        DrawMod.DrawBlock(windowobj, 370, 150, 600, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, game.BradatroCol3.A)
        DrawMod.DrawBlockGradient2(windowobj, 420, 158, 144, 239, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, windowobj, 420, 158, 145, 240, -1, -1)
        DrawMod.DrawBlockGradient2(windowobj, 620, 158, 144, 239, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, windowobj, 620, 158, 145, 240, -1, -1)
        DrawMod.DrawBlockGradient2(windowobj, 820, 158, 144, 239, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, windowobj, 820, 158, 145, 240, -1, -1)


        ' The editor buttons appear only outside PBEM play and when the matching EditorBlock flag
        ' is off.
        If game.EditObj.PbemGameSetup = PbemGameSetupPhase.None Then
            If game.EditorBlock = False Then
                If game.Data.SimpleEditor = True And editorAdmin = True Then
                    BEditorIDb = AddSubPart(New TextButtonPartClass("EDIT", 70, "", OwnBitmap, 140, 718, True, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 140, 718, 70, 35, 1)
                Else
                    BEditorID = AddSubPart(New TextButtonPartClass("EDIT", 70, "", OwnBitmap, 140, 718, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 140, 718, 70, 35, 1)
                End If
            End If
        End If
        If game.EditObj.PbemGameSetup = PbemGameSetupPhase.None Then
            If game.EditorBlockSimple = False Then
                ' Both simple editor buttons sit at the same spot and differ only in the seventh
                ' constructor argument; HandleToolTip gives a tip only to BSimpleId.
                If game.Data.SimpleEditor = True Or game.SuperAdminRights = True Then
                    BSimpleId = AddSubPart(New TextButtonPartClass("SIMPLE EDITOR", 140, "", OwnBitmap, 240, 718, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 240, 718, 140, 35, 1)
                Else
                    BSimpleIdb = AddSubPart(New TextButtonPartClass("SIMPLE EDITOR", 140, "", OwnBitmap, 240, 718, True, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0), 240, 718, 140, 35, 1)
                End If
            End If
        End If


        ' With no regimes there is nothing to start, so only the back button is added.
        If game.Data.RegimeCounter = -1 Then
            cancelID = AddSubPart(New BradatroButtonPartClass(game.BACKBUTTON, 0, "", OwnBitmap, 20, 718, 0, 35), 20, 718, 35, 35, 1)
        Else
            ' The bottom row depends on the PBEM phase: START outside PBEM, START PBEM++ when
            ' playing a turn, a password field and CHALLENGE when making a challenge, and only
            ' BACK when inspecting.
            If game.EditObj.PbemGameSetup = PbemGameSetupPhase.None Then
                cancelID = AddSubPart(New BradatroButtonPartClass(game.BACKBUTTON, 0, "", OwnBitmap, 20, 718, 0, 35), 20, 718, 35, 35, 1)
                BStartGameID = AddSubPart(New TextButtonPartClass("START", 120, "", OwnBitmap, 800, 710, False, False, 50, 13, game.BradatroFont1, True, True, "", Nothing, False, 0, 0, 0, 0), 800, 710, 120, 50, 1)
            ElseIf game.EditObj.PbemGameSetup = PbemGameSetupPhase.PlayTurn Then
                cancelID = AddSubPart(New BradatroButtonPartClass(game.BACKBUTTON, 0, "", OwnBitmap, 20, 710, 0, 35), 20, 710, 35, 35, 1)
                BStartGameID = AddSubPart(New TextButtonPartClass("START PBEM++", 240, "", OwnBitmap, 680, 710, False, False, 50, 13, game.BradatroFont1, True, True, "", Nothing, False, 0, 0, 0, 0), 680, 710, 240, 50, 1)

            ElseIf game.EditObj.PbemGameSetup = PbemGameSetupPhase.MakingChallenge Then
                DrawMod.DrawTextColouredBradatro(windowobj, "Optional", game.BradatroFont4, 310, 714, Color.White, False)
                DrawMod.DrawTextColouredBradatro(windowobj, "Password:", game.BradatroFont4, 310, 730, Color.White, False)
                ' On the first build pass was zero, so passValue was never read and is still
                ' Nothing.
                If IsNothing(passValue) = True Then passValue = ""
                pass = AddSubPart(New InputTextClass(passValue, game.BradatroFont4, 240, 36, False, 20, True, 50), 400, 714, 240, 36, 0)
                cancelID = AddSubPart(New BradatroButtonPartClass(game.BACKBUTTON, 0, "", OwnBitmap, 20, 710, 0, 35), 20, 710, 35, 35, 1)

                ' CHALLENGE is added as BStartGameID only when some awake human regime holds
                ' player 1 and another holds player 2. Otherwise the same label goes under
                ' Bstartgame2id, whose tooltip explains the missing side.
                Dim one As Integer = 0
                Dim two As Integer = 0
                For i = 0 To game.Data.RegimeCounter
                    If game.Data.RegimeObj(i).AI = False And game.Data.RegimeObj(i).Sleep = False Then
                        If game.Data.RegimeObj(i).PbemPlayer = 1 Then one = 1
                        If game.Data.RegimeObj(i).PbemPlayer = 2 Then two = 1
                    End If
                Next i
                If one = 1 And two = 1 Then
                    BStartGameID = AddSubPart(New TextButtonPartClass("CHALLENGE", 240, "", OwnBitmap, 680, 710, False, False, 50, 13, game.BradatroFont1, True, True, "", Nothing, False, 0, 0, 0, 0), 680, 710, 240, 50, 1)
                Else
                    Bstartgame2id = AddSubPart(New TextButtonPartClass("CHALLENGE", 240, "", OwnBitmap, 680, 710, True, False, 50, 13, game.BradatroFont1, True, True, "", Nothing, False, 0, 0, 0, 0), 680, 710, 240, 50, 1)
                End If

            ElseIf game.EditObj.PbemGameSetup = PbemGameSetupPhase.Inspecting Then
                cancelID = AddSubPart(New BradatroButtonPartClass(game.BACKBUTTON, 0, "", OwnBitmap, 20, 710, 0, 35), 20, 710, 35, 35, 1)
            End If
        End If
        ' The description is a 440-wide text area beside the minimap, or 740 wide when no map is
        ' shown; HandleKeyPress scrolls it with the arrow keys.
        If game.Data.CampaignRoom = -1 Then
            TempText = AddSubPart(New TextAreaClass2(game, 440, 12, game.BradatroFont8, game.Data.Description, 17, OwnBitmap, 140, 440, False, False, 0, False, 0, 0, 0, 0, True, True, False, True, False), 140, 440, 440, 251, 0)
        Else
            TempText = AddSubPart(New TextAreaClass2(game, 740, 12, game.BradatroFont8, game.Data.Description, 17, OwnBitmap, 140, 440, False, False, 0, False, 0, 0, 0, 0, True, True, False, True, False), 140, 440, 740, 251, 0)
        End If


        ' Scenarios without a play choice show no opponents header or list.
        If game.data.NoPlayChoice = False Then
            DrawMod.DrawTextColouredBradatro(windowobj, "OPPONENTS", game.BradatroFont1, 90, 245, Color.White, False)
            DrawMod.DrawBlock(windowobj, 90, 275, 250, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, game.BradatroCol3.A)
            doregimelist()
        End If


        ' Each option radio is created with its current value from game.Data, so a rebuild shows
        ' the settings as they stand.
        opt1 = AddSubPart(New BradatroRadioPartClass(0, game.Data.FOWOn, "", OwnBitmap, 380, 168, False), 380, 168, 35, 35, 1)
        DrawMod.DrawTextColouredBradatro(windowobj, "FOG OF WAR", game.BradatroFont5, 430, 176, Color.White, False)

        ' In any PBEM phase the passwords radio is not added and the setting is forced off on
        ' every rebuild.
        If game.EditObj.PbemGameSetup = PbemGameSetupPhase.None Then
            opt3 = AddSubPart(New BradatroRadioPartClass(0, game.Data.PasswordsOn, "", OwnBitmap, 380, 208, False), 380, 208, 35, 35, 1)
            DrawMod.DrawTextColouredBradatro(windowobj, "PASSWORDS", game.BradatroFont5, 430, 216, Color.White, False)
        Else
            game.Data.PasswordsOn = False
        End If
        opt5 = AddSubPart(New BradatroRadioPartClass(0, game.Data.PBEM, "", OwnBitmap, 380, 248, False), 380, 248, 35, 35, 1)
        DrawMod.DrawTextColouredBradatro(windowobj, "PBEM PROTECTION", game.BradatroFont5, 430, 256, Color.White, False)

        ' Rule variable 353 at zero shows the two shroud rows at y 328 and 368.
        If game.Data.RuleVar(353) = 0 Then
            opt2 = AddSubPart(New BradatroRadioPartClass(0, game.Data.ShrowdOn, "", OwnBitmap, 380, 328, False), 380, 328, 35, 35, 1)
            DrawMod.DrawTextColouredBradatro(windowobj, "SHROUD", game.BradatroFont5, 430, 336, Color.White, False)
            opt7 = AddSubPart(New BradatroRadioPartClass(0, game.Data.ShrowdPeek, "", OwnBitmap, 380, 368, False), 380, 368, 35, 35, 1)
            DrawMod.DrawTextColouredBradatro(windowobj, "SHROUD PEEK", game.BradatroFont5, 430, 376, Color.White, False)
        End If

        opt9 = AddSubPart(New BradatroRadioPartClass(0, game.Data.DontShowAIMove, "", OwnBitmap, 380, 288, False), 380, 288, 35, 35, 1)
        DrawMod.DrawTextColouredBradatro(windowobj, "HIDE AI MOVES", game.BradatroFont5, 430, 296, Color.White, False)

        ' With SHROUD and SHROUD PEEK in rows 328 and 368, UNCERTAINTY takes the row below them,
        ' at 404 so that its box ends above the description at y 440.
        Dim uncertaintyY As Integer = If(game.Data.RuleVar(353) = 0, 404, 328)
        opt10 = AddSubPart(New BradatroRadioPartClass(0, game.Data.UncertaintyOn, "", OwnBitmap, 380, uncertaintyY, False), 380, uncertaintyY, 35, 35, 1)
        DrawMod.DrawTextColouredBradatro(windowobj, "UNCERTAINTY", game.BradatroFont5, 430, uncertaintyY + 8, Color.White, False)

        prev = -1
        ' Each variant name may hold "name,text": the part before the first comma is drawn as the
        ' label and the part after becomes the radio's text, which HandleToolTip also uses. For
        ' example "Winter,Harsh weather" is shown as WINTER. Parts after a second comma are
        ' ignored.
        For i = 0 To 11
            If game.Data.Variants(i) > -1 Then

                na = game.Data.GameSlotName(game.Data.Variants(i))
                la = ""
                If InStr(na, ",") > 0 Then
                    tp = na.Split(",")
                    na = tp(0)
                    la = tp(1)
                End If

                ' Variants 0 to 5 go in the column at x 580 and 6 to 11 at x 780, 40 pixels apart;
                ' for example i 7 sits at y 164 + 1 * 40 = 204. A slot value above zero shows the
                ' radio as checked.
                If i <= 5 Then
                    If game.Data.GameSlot(game.Data.Variants(i)) <= 0 Then
                        vari(i) = AddSubPart(New BradatroRadioPartClass(0, False, la, OwnBitmap, 580, 164 + i * 40, False), 580, 164 + i * 40, 35, 35, 1)
                    Else
                        vari(i) = AddSubPart(New BradatroRadioPartClass(0, True, la, OwnBitmap, 580, 164 + i * 40, False), 580, 164 + i * 40, 35, 35, 1)
                    End If
                    DrawMod.DrawTextColouredBradatro(windowobj, UCase(na), game.BradatroFont5, 630, 176 + i * 40, Color.White, False)
                Else
                    If game.Data.GameSlot(game.Data.Variants(i)) <= 0 Then
                        vari(i) = AddSubPart(New BradatroRadioPartClass(0, False, la, OwnBitmap, 780, 164 + (i - 6) * 40, False), 780, 164 + (i - 6) * 40, 35, 35, 1)
                    Else
                        vari(i) = AddSubPart(New BradatroRadioPartClass(0, True, la, OwnBitmap, 780, 164 + (i - 6) * 40, False), 780, 164 + (i - 6) * 40, 35, 35, 1)
                    End If
                    DrawMod.DrawTextColouredBradatro(windowobj, UCase(na), game.BradatroFont5, 830, 172 + (i - 6) * 40, Color.White, False)
                End If
            End If
        Next i


        windowobj.Dispose()
    End Sub


    ''' <summary>
    ''' Applies text that arrived since the last tick to the focused field, if that is the password
    ''' or title field, then copies both fields back into EditObj.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim rw As New WindowReturnClass

        If IsNothing(game.EditObj.TextInputString) = False Then
            If game.EditObj.TextInputString.Length > 0 Then
                If selectedid = pass Then
                    SubPartList(SubpartNr(selectedid)).Refresh(game.EditObj.TextInputString)
                    subpartflag(SubpartNr(selectedid)) = True
                End If
                If selectedid = title Then
                    SubPartList(SubpartNr(selectedid)).Refresh(game.EditObj.TextInputString)
                    subpartflag(SubpartNr(selectedid)) = True
                End If
                rw.SetFlag(True)
            End If
        End If

        ' The title and the challenge password are copied back on every tick, so a rebuild or the
        ' challenge always sees the latest text.
        If title > 0 Then game.EditObj.PbemTitle = SubPartList(SubpartNr(title)).GetText()
        If pass > 0 Then game.EditObj.PbemPrivatePassword = SubPartList(SubpartNr(pass)).GetText()

        ' Cleared after use so the same text is not applied again on the next tick.
        game.EditObj.TextInputString = ""



        Return rw
    End Function
    ''' <summary>
    ''' Builds the opponents list with one row per awake regime, labelled with who controls it. A
    ''' first call creates the list subpart and later calls refresh it in place.
    ''' </summary>
    Public Sub doregimelist()
        Dim exix As Integer = -1
        Dim listobj2 As ListClass
        Dim na, controlLabel As String
        Dim i, ai, k, m As Integer
        Dim klr As Drawing.Color

        ' When the scenario has no play choice the list is removed and left empty.
        If game.Data.NoPlayChoice = True Then
            If RegimeListId > 0 Then RemoveSubPart(RegimeListId)
            Exit Sub
        End If

        m = -1
        k = -1
        RegimeListObj = New ListClass

        If game.Data.RegimeCounter > -1 Then

            For i = 0 To game.Data.RegimeCounter
                ' Sleeping regimes get no row, so m counts rows shown and k becomes the row of
                ' regime detailnr, or stays -1.
                If game.Data.RegimeObj(i).Sleep = False Then
                    m = m + 1
                    na = UCase(game.Data.RegimeObj(i).Name)

                    If i = detailnr Then k = m
                    If game.Data.RegimeObj(i).Sleep = True Then
                        If game.Data.RegimeObj(i).AI = True Then controlLabel = "FIXED AI" Else controlLabel = "FIXED HUMAN"
                    Else
                        ' When UseAI is 1 or more every AI regime reads plain AI; otherwise
                        ' ProdBonus grades it: 0 or less is AI, 1 to 100 is AI+, above 100 is
                        ' AI++. For example 150 gives AI++.
                        If game.Data.RegimeObj(i).AI Then
                            If game.Data.UseAI >= 1 Then
                                controlLabel = "AI"
                            Else
                                If game.Data.RegimeObj(i).ProdBonus <= 0 Then controlLabel = "AI"
                                If game.Data.RegimeObj(i).ProdBonus <= 100 And game.Data.RegimeObj(i).ProdBonus > 0 Then controlLabel = "AI+"
                                If game.Data.RegimeObj(i).ProdBonus > 100 Then controlLabel = "AI++"
                            End If
                        Else
                            controlLabel = "HUMAN"
                            ' In the PBEM phases player 1 reads CHALLENGER and player 2 OPPONENT.
                            ' Player 2 reads YOU when inspecting, or when playing a turn with
                            ' PbemUserName equal to PbemPlayer2 ignoring case.
                            If game.EditObj.PbemGameSetup = PbemGameSetupPhase.MakingChallenge _
                            Or game.EditObj.PbemGameSetup = PbemGameSetupPhase.Inspecting _
                            Or game.EditObj.PbemGameSetup = PbemGameSetupPhase.PlayTurn Then
                                If game.Data.RegimeObj(i).PbemPlayer = 1 Then controlLabel = "CHALLENGER"
                                If game.Data.RegimeObj(i).PbemPlayer = 2 Then
                                    controlLabel = "OPPONENT"
                                    If game.EditObj.PbemGameSetup = PbemGameSetupPhase.Inspecting Then controlLabel = "YOU"
                                    If game.EditObj.PbemGameSetup = PbemGameSetupPhase.PlayTurn Then
                                        If LCase(game.EditObj.PbemUserName) = LCase(game.EditObj.PbemPlayer2) Then controlLabel = "YOU"
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Each row carries its regime index i as data, so rows still map to regimes
                    ' after sleeping ones are skipped.
                    RegimeListObj.add(na, i, controlLabel, "", "", "", -1, Nothing, -1)

                End If
            Next i
        End If

        ' An existing list is refreshed with k as the selected row; otherwise a new list is placed
        ' at 90,285 under the OPPONENTS header.
        If RegimeListId > 0 Then
            SubPartList(SubpartNr(RegimeListId)).Refresh(RegimeListObj, k, "")
            subpartflag(SubpartNr(RegimeListId)) = True
        Else
            RegimeListId = AddSubPart(New ListSubPartClass(RegimeListObj, 6, 250, -1, game, False, "", False, False, 0, True, 80, False, OwnBitmap, 90, 285, True, Nothing, 16), 90, 285, 250, 112, 0)
        End If


    End Sub

    ''' <summary>
    ''' Fills EditObj's tip title and text for the point x,y. Areas added with AddMouse are checked
    ''' first and the first hit ends the search; the bounds are strict, so a point on an edge
    ''' misses.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        Dim i, j As Integer
        Dim nr As Boolean
        Dim u() As String
        Dim vt, vt2 As String
        For i = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    If MouseData(i) > 0 Then game.EditObj.TipButton = True
                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)
                    Exit Sub
                End If
            End If
        Next i

        ' This loop does not stop at the first hit, so where subparts overlap the last matching
        ' one in the list sets the tip.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    ' A variant radio's tip uses the name before the comma as title and the text
                    ' after it; without a comma a fixed pointer to the scenario description is
                    ' shown.
                    For j = 0 To 11
                        If SubPartID(i) = vari(j) Then
                            vt = game.Data.GameSlotName(game.Data.Variants(j))
                            vt2 = "Please check the scenario description for info on this variant."
                            If InStr(vt, ",") > 0 Then
                                u = vt.Split(",")
                                vt = u(0)
                                vt2 = u(1)
                            End If

                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = UCase(vt)
                            game.EditObj.TipText = vt2
                        End If
                    Next j
                    ' A control whose ID matches none of these cases leaves the tip fields
                    ' unchanged.
                    Select Case SubPartID(i)
                        Case cancelID
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "BACK"
                            game.EditObj.TipText = "Return to main menu. [ESC] "
                        Case RegimeListId
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "OPPONENTS"
                            game.EditObj.TipText = "Click on a player to toggle it between AI or Human controlled."
                        Case opt1
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "FOG OF WAR"
                            game.EditObj.TipText = "Your units only see nearby enemies and do not have perfect intell on them."
                        Case opt3
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "PASSWORDS"
                            game.EditObj.TipText = "You have to give a password before you can open your turn." & vbCrLf & "Make sure you do not forget it."
                        Case opt5
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "PBEM PROTECTION"
                            ' PBEM protection is described one way for an ordinary game and
                            ' another way in the PBEM phases.
                            If game.EditObj.PbemGameSetup = PbemGameSetupPhase.None Then
                                game.EditObj.TipText = "You can only save the game after ending your turn. " & vbCrLf & "And reloading a savefile is reported as cheating."
                            Else
                                game.EditObj.TipText = "If turned on nobody can save during turn. Essential for competitive play to avoid cheating."
                            End If
                        Case opt4
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "AI SPEED"
                            game.EditObj.TipText = "The slower the AI processes the turn the more it will ponder its move." & vbCrLf & "Which should result in better moves."
                        Case opt9
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "DONT SHOW AI MOVE"
                            game.EditObj.TipText = "Instead of seeing the AI moves when they come in you see a simple wait screen." & vbCrLf & "This increases speed somewhat on single core processors."
                        Case opt6
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "AI HELP"
                            game.EditObj.TipText = "The AI gets an advantage on you." & vbCrLf & "Current bonuses:" & vbCrLf

                            ' The bonus lines read regime 0's values and need at least one regime;
                            ' the transfer bonus is listed only when rule variable 976 is below 1
                            ' and the product number is below 6.
                            If game.Data.RegimeCounter > -1 Then
                                game.EditObj.TipText = game.EditObj.TipText + "Movement bonus: " + Trim(Str(game.Data.RegimeObj(0).AIHelpMove)) + "%" + vbCrLf
                                game.EditObj.TipText = game.EditObj.TipText + "Combat bonus: " + Trim(Str(game.Data.RegimeObj(0).AIHelpCombat)) + "%" + vbCrLf

                                If game.Data.RuleVar(976) < 1 And game.Data.Product < 6 Then
                                    game.EditObj.TipText = game.EditObj.TipText + "Transfer bonus: " + Trim(Str(game.Data.RegimeObj(0).AIHelpStrategic)) + "%" + vbCrLf
                                End If
                            End If

                        Case BStartGameID

                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "START GAME"
                            game.EditObj.TipText = "Click to start a new game with the settings as specified in this scenario setup screen."

                        Case Bstartgame2id

                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "START GAME"
                            game.EditObj.TipText = "Cannot issue challenge if not both a CHALLENGER player" & vbCrLf & "and OPPONENT specified"

                        Case BEditorID

                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "EDIT GAME"
                            game.EditObj.TipText = "Click to adjust this scenario in the old complicated editor."

                        Case BSimpleId

                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = "SIMPLE EDIT GAME"
                            game.EditObj.TipText = "Click to adjust this scenario in the simple editor."

                        ' The description area gets its own tooltip handling, with the point
                        ' translated into its local coordinates.
                        Case TempText

                            SubPartList(i).HandleToolTip(x - SubPartX(i), y - SubPartY(i))

                    End Select
                End If
            End If
        Next i

    End Sub
End Class
