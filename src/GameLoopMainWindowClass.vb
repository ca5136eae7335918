''' <summary>
''' Runs the screen shown between turns: it names the regime whose turn it is, takes its login (with
''' optional password and PBEM logbook checks), shows a round summary of production, losses and
''' kills, then pages through the regime's queued messages before handing control to the play
''' screens. Setup prepares edit state, and EnterTurn builds the login and start screen; it is
''' rebuilt after each login attempt. Clicks arrive in HandleMouseClick, and key presses in
''' HandleKeyPress are turned into clicks. Start Turn either enters the turn directly or calls
''' ViewMessage, which draws one message per call by advancing PhaseData. NextMessageOrStartTurn
''' then chooses between another message and ending the screen. Every on-screen element is tracked
''' by a sub-part id held in a field, where a value above zero means the part is live and must be
''' removed before that field is reused.
''' </summary>
Public Class GameLoopMainWindowClass
    Inherits WindowClass
    ''' <summary>
    ''' Each Integer id field below holds a value returned by AddSubPart. A value above zero means
    ''' the part is on the window and has to go through RemoveSubPart before the field is filled
    ''' again; zero means nothing is shown.
    ''' </summary>
    Dim TempText As Integer
    Dim TempText2 As Integer
    Dim HeadingText As Integer
    Dim Heading2Text As Integer
    Dim EnterTurnId As Integer
    Dim EnterTurnTextId As Integer
    Dim LoginId As Integer
    Dim QuitId As Integer
    Dim okid As Integer
    Dim oktextid As Integer
    ''' <summary>
    ''' Copied from EditObj.Phase in Setup and set to 2 once the player clicks Start Turn.
    ''' </summary>
    Dim Phase As Integer
    ''' <summary>
    ''' Index into the regime's message arrays of the message on screen. It starts at -1 so that the
    ''' first ViewMessage call, which increments before reading, shows message 0.
    ''' </summary>
    Dim PhaseData As Integer
    ''' <summary>
    ''' TextId, ButId and ButEvent share slots 0..20. Slot 0 of TextId is the heading line of a
    ''' menu-style message, and slots 1..20 hold its body lines. ButEvent(j) is the event number
    ''' fired when ButId(j) is clicked, and -1 means no event.
    ''' </summary>
    Dim TextId(20) As Integer
    Dim ButId(20) As Integer
    Dim ButEvent(20) As Integer
    Dim Pic1Id, Pic2Id, SaveId As Integer
    ''' <summary>
    ''' Set after a successful Save &amp; Quit. While it is true, EnterTurn leaves out the save
    ''' button and moves the login button from x 400 to the centre slot at x 455.
    ''' </summary>
    Dim saved As Boolean
    ''' <summary>
    ''' False until a login succeeds. EnterTurn uses it to choose between Login/Save &amp; Quit and
    ''' Start Turn, and the PBEM checks set it back to false when Terror Mode refuses the turn.
    ''' </summary>
    Dim loggedin As Boolean
    ''' <summary>
    ''' Text or paper area of the prose message layouts. HandleMouseClick forwards clicks on it so
    ''' the area can scroll or react.
    ''' </summary>
    Dim TAid As Integer
    Dim refrcount As Integer
    Dim opt9, opt3 As Integer
    ''' <summary>
    ''' Rows for the production list (ListObj) and the losses/kills list (ListObj2) that EnterTurn
    ''' builds in the classic layout.
    ''' </summary>
    Dim ListObj As ATListClass
    Dim ListObj2 As ATListClass
    Dim Listid1, listid2 As Integer
    Dim cloudid As Integer
    Dim noteid As Integer
    Dim note2id As Integer
    Dim showtime As Date
    Dim DoingAI As Boolean
    ''' <summary>
    ''' Starts the window on BACKGROUND2BRADATRO. Both constructors then run the same Setup.
    ''' </summary>
    Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND2BRADATRO, False)
        Setup()
    End Sub
    ''' <summary>
    ''' Same as the other constructor except that the window starts on BACKGROUND1BRADATRO.
    ''' </summary>
    Sub New(ByRef tGame As GameClass, ByVal NewGfx As Boolean)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND1BRADATRO, False)
        Setup()
    End Sub
    ''' <summary>
    ''' Resets the shared edit state for a new turn screen and, only on round 0, tones down combat
    ''' lethality by RuleVar(319). For each SF type with a positive KillPercent, the new value is
    ''' Int(KillPercent * RuleVar(319)) and the removed share moves to RetreatPercent. Example:
    ''' KillPercent 35 with factor 0.5 gives 17.5, truncated to 17, so KillPercent becomes 17 and
    ''' RetreatPercent rises by 18. The total of the two stays the same.
    ''' </summary>
    Sub Setup()
        Dim tau, c, d As Integer

        game.EditObj.Test = -1

        Phase = game.EditObj.Phase
        ' -1 so the first ViewMessage shows message index 0, not index 1.
        PhaseData = -1
        saved = False

        showtime = Now
        ' No AI is moving and no human player is marked until the turn actually starts.
        game.EditObj.AIMoving = False
        game.EditObj.HumanPlayer = -1
        ' The Round = 0 guard limits the rescaling to the pre-game state. Running it again on a
        ' later round would shrink KillPercent a second time.
        If game.Data.Round = 0 And game.Data.RuleVar(319) < 1 Then
            For tau = 0 To game.Data.SFTypeCounter
                d = game.Data.SFTypeObj(tau).KillPercent
                If d > 0 Then
                    ' Int truncates toward negative infinity, so any fractional part of the scaled
                    ' kill chance is moved into RetreatPercent, not lost.
                    d = Int(d * game.Data.RuleVar(319))
                    game.Data.SFTypeObj(tau).RetreatPercent += (game.Data.SFTypeObj(tau).KillPercent - d)
                    game.Data.SFTypeObj(tau).KillPercent = d
                End If
            Next

        End If

    End Sub
    ''' <summary>
    ''' Takes down every element of the login screen and the menu-style message view. The id fields
    ''' keep their values, so later code can still see a nonzero id for a part that has already been
    ''' removed.
    ''' </summary>
    Sub RemoveEnterTurnViewMessageShit()
        Dim cc As Integer
        If HeadingText > 0 Then RemoveSubPart(HeadingText)
        If Heading2Text > 0 Then RemoveSubPart(Heading2Text)
        If EnterTurnId > 0 Then RemoveSubPart(EnterTurnId)
        If EnterTurnTextId > 0 Then RemoveSubPart(EnterTurnTextId)
        If TempText > 0 Then RemoveSubPart(TempText)
        If TempText2 > 0 Then RemoveSubPart(TempText2)

        If SaveId > 0 Then RemoveSubPart(SaveId)
        If SaveId > 0 Then RemoveSubPart(SaveId)

        If HeadingText > 0 Then RemoveSubPart(HeadingText)
        If Heading2Text > 0 Then RemoveSubPart(Heading2Text)
        If EnterTurnId > 0 Then RemoveSubPart(EnterTurnId)
        If EnterTurnTextId > 0 Then RemoveSubPart(EnterTurnTextId)
        If LoginId > 0 Then RemoveSubPart(LoginId)
        If QuitId > 0 Then RemoveSubPart(QuitId)

        ' Walks all 21 slots, matching the 0..20 bounds of TextId, ButId and ButEvent. Clearing
        ' ButEvent keeps a removed choice button from being tied to an event.
        For cc = 0 To 20
            If TextId(cc) > 0 Then RemoveSubPart(TextId(cc))
            If ButId(cc) > 0 Then RemoveSubPart(ButId(cc))
            ButEvent(cc) = -1
        Next

        If Pic1Id > 0 Then RemoveSubPart(Pic1Id)
        If Pic2Id > 0 Then RemoveSubPart(Pic2Id)

        If okid > 0 Then RemoveSubPart(okid)

        If oktextid > 0 Then RemoveSubPart(oktextid)


    End Sub


    ''' <summary>
    ''' Repaints the whole background and writes the header with the regime's name and either a date
    ''' or "Round N". It returns without drawing when Turn is -1 or past RegimeCounter, because
    ''' every branch indexes RegimeObj(Turn).
    ''' </summary>
    Sub DrawDateAndRegime()
        Dim g As Graphics
        Dim stoer As String
        Dim name As String
        Dim size, size2, size3 As SizeF
        size = New SizeF
        If game.Data.Turn = -1 Or game.Data.Turn > game.Data.RegimeCounter Then Exit Sub
        GC.Collect()

        ' AlternateRound above -1 means each round spans that many days, and the special value 31
        ' means one calendar month per round. The start date is rebuilt from DateTime's year 1,
        ' January 1 by adding Year-1 years, Month-1 months and Day-1 days.
        If game.Data.AlternateRound > -1 Then
            Dim newdate As System.DateTime
            newdate = New System.DateTime
            newdate = newdate.AddYears(game.Data.StartData.Year - 1)
            newdate = newdate.AddMonths(game.Data.StartData.Month - 1)
            newdate = newdate.AddDays(game.Data.StartData.Day - 1)


            ' Month steps follow DateTime.AddMonths, which clamps to the last valid day. A start
            ' of January 31 shown for round 2 therefore reads February 28 or 29.
            If game.Data.AlternateRound = 31 Then
                newdate = newdate.AddMonths((game.Data.Round - 1) * 1)
            Else
                Dim newspan As System.TimeSpan
                ' TimeSpan(days, hours, minutes, seconds). Example: start December 16, seven days
                ' per round, round 3 gives (3-1)*7 = 14 days, so December 30 of the same year.
                ' Round 1 always shows the start date itself.
                newspan = New System.TimeSpan((game.Data.Round - 1) * game.Data.AlternateRound, 0, 0, 0)
                newdate = newdate.Add(newspan)
            End If
            stoer = ""
            name = ""
            stoer = stoer + game.HandyFunctionsObj.GetMonth(newdate.Month) + " " + Trim(Str(newdate.Day))
            stoer = stoer + " " + Trim(Str(newdate.Year))
            stoer = "Date: " + stoer
            name = game.Data.RegimeObj(game.Data.Turn).Name
        Else
            name = game.Data.RegimeObj(game.Data.Turn).Name
            stoer = "Round " + Trim(Str(game.Data.Round))


            ' Without a day-based calendar, AlternateRound2 above -1 replaces "Round N" with an
            ' hourly clock of AlternateRound2 hours per round, starting at StartData.Hour.
            ' Example: start hour 6, 12 hours per round, round 4 gives 36 hours, which is the next
            ' day plus one, at 18:00.
            If game.Data.AlternateRound2 > -1 Then
                Dim newdate As System.DateTime
                newdate = New System.DateTime
                newdate = newdate.AddYears(game.Data.StartData.Year - 1)
                newdate = newdate.AddMonths(game.Data.StartData.Month - 1)
                newdate = newdate.AddDays(game.Data.StartData.Day - 1)
                newdate = newdate.AddHours(game.Data.StartData.Hour)
                Dim newspan As System.TimeSpan
                newspan = New System.TimeSpan(0, (game.Data.Round - 1) * game.Data.AlternateRound2, 0, 0)
                newdate = newdate.Add(newspan)
                stoer = ""
                name = ""
                stoer = stoer + game.HandyFunctionsObj.GetMonth(newdate.Month) + " " + Trim(Str(newdate.Day)) + " " + Trim(Str(newdate.Hour)) + ":00"
                stoer = stoer + " " + Trim(Str(newdate.Year))
                stoer = "Date: " + stoer
                name = game.Data.RegimeObj(game.Data.Turn).Name
            End If
        End If

        ' Starting from a fresh background erases anything drawn earlier on OwnBitmap. This is why
        ' callers draw their own content after this call.
        If game.Data.RuleVar(839) = 1 Then NewBackGroundAndClearAll(1024, 768, game.BACKGROUND1BRADATRO) Else NewBackGroundAndClearAll(1024, 768, TGame.BACKGROUND2BRADATRO)
        ' The Graphics object is taken only after the background reset, so it draws on the new
        ' bitmap.
        g = Graphics.FromImage(OwnBitmap)

        If game.Data.RuleVar(839) = 1 Then
            ' The logo is placed 50 pixels in from the right edge, measured from its own width, at
            ' y 33.
            DrawSimple(g, BitmapStore.GetBitmap(game.LOGOFLATTINY), OwnBitmap.Width - (BitmapStore.GetWidth(game.LOGOFLATTINY) + 50), 33)
            If game.Data.Turn > -1 Then
                ' The regime roundel is drawn scaled to 90x90 at the top-left corner, beside the
                ' name text that starts at x 85.
                If game.Data.RegimeObj(game.Data.Turn).RoundelIconSprite > -1 Then DrawScaled(g, BitmapStore.GetBitmap(game.Data.RegimeObj(game.Data.Turn).RoundelIconSprite), 4, -2, 90, 90)
            End If
        End If

        If game.Data.RuleVar(839) = 1 Then
            DrawTextColouredBradatro(g, name, game.BradatroFont1, 85, 15, Color.White)
            size = g.MeasureString(stoer, game.BradatroFont3)
            DrawTextColouredBradatro(g, stoer, game.BradatroFont3, 90, 45, Color.White)

            ' Two 3-pixel rules in BradatroCol4 frame the content area, at y 82 and y 675.
            DrawBlock(g, 92, 82, 878, 3, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)
            DrawBlock(g, 92, 675, 878, 3, game.BradatroCol4.R, game.BradatroCol4.G, game.BradatroCol4.B, game.BradatroCol4.A)
        Else
            ' Classic layout: the name is drawn at the left of a block at x 225. The date or round
            ' text is right-aligned so it ends at x 900. For example, a text 120 pixels wide
            ' starts at x 780.
            DrawLorvezaBlock(g, 225, 15, 690, 28)
            DrawTextPridania2(g, name, game.PridaniaFont1, 225, 15, game.PridaniaColor2, game.PridaniaColor2Shade)
            size = g.MeasureString(stoer, game.PridaniaFont1)
            DrawTextPridania2(g, stoer, game.PridaniaFont1, 900.0 - size.Width, 15, game.PridaniaColor2, game.PridaniaColor2Shade)
        End If
        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing

        End If
    End Sub
    ''' <summary>
    ''' Builds the pre-turn screen for the regime in Turn: it removes the previous buttons and
    ''' lists, writes a status line, and adds buttons that depend on loggedin and saved. In the
    ''' classic layout, after login, it also adds the two summary lists. HandleMouseClick calls it
    ''' again after each login attempt so the buttons match the new state.
    ''' </summary>
    Sub EnterTurn()
        Dim g As Graphics
        Dim i, j As Integer
        Dim s, s2, s3, s4 As String
        Dim size, size2, size3 As SizeF
        Dim classicStyle As Boolean
        size = New SizeF
        If HeadingText > 0 Then RemoveSubPart(HeadingText)
        If Heading2Text > 0 Then RemoveSubPart(Heading2Text)
        If EnterTurnId > 0 Then RemoveSubPart(EnterTurnId)
        If EnterTurnTextId > 0 Then RemoveSubPart(EnterTurnTextId)
        If TempText > 0 Then RemoveSubPart(TempText)
        If TempText2 > 0 Then RemoveSubPart(TempText2)
        If SaveId > 0 Then RemoveSubPart(SaveId)
        If Listid1 > 0 Then RemoveSubPart(Listid1)
        If listid2 > 0 Then RemoveSubPart(listid2)
        If LoginId > 0 Then
            RemoveSubPart(LoginId)
            ' LoginId goes back to 0, so HandleKeyPress stops aiming at the removed button when no
            ' new one is added below.
            LoginId = 0
        End If
        If QuitId > 0 Then RemoveSubPart(QuitId)


        game.FormRef.Cursor = System.Windows.Forms.Cursors.Default

        ' Forces TutStep to be at least 1. Each later successful login and each Start Turn click
        ' adds one to it.
        If game.EditObj.TutStep < 1 Then game.EditObj.TutStep = 1
        ' paint start date in upper
        If game.Data.RuleVar(839) = 1 Then DrawDateAndRegime()

        g = Graphics.FromImage(OwnBitmap)

        ' The status line depends on the state. Before login it asks for a login. After login it
        ' reports the game in progress, a win or a loss, and when VPWin is set it reports current
        ' VP against the VP needed.
        If loggedin = False Then
            s2 = game.Data.RegimeObj(game.Data.Turn).Name + ", Its your turn. Please login"
        Else
            If game.Data.VPWin = -1 Then
                If game.Data.Winner = -1 Then
                    s2 = game.Data.RegimeObj(game.Data.Turn).Name + ", Game is in progress. Please start turn."
                ElseIf game.Data.Winner = game.Data.Turn Or game.Data.Winner = game.Data.RegimeObj(game.Data.Turn).UberRegime Then
                    s2 = game.Data.RegimeObj(game.Data.Turn).Name + ", You have won this game!"
                Else
                    s2 = game.Data.RegimeObj(game.Data.Winner).Name + " has won this game. You have lost!"
                End If
            Else

                If game.Data.Winner = -1 Then
                    s2 = game.Data.RegimeObj(game.Data.Turn).Name + ", You have" + Str(game.HandyFunctionsObj.GetRegimeVP(game.Data.Turn)) + " VP of the" + Str(game.Data.VPWin) + " VP required to win."
                ElseIf game.Data.Winner = game.Data.Turn Or game.Data.Winner = game.Data.RegimeObj(game.Data.Turn).UberRegime Then
                    s2 = game.Data.RegimeObj(game.Data.Turn).Name + ", You have won this game!"
                Else
                    s2 = game.Data.RegimeObj(game.Data.Winner).Name + " has won this game. You have lost!"
                End If
            End If
        End If

        ' The heading sits at y 360 in the Bradatro layout and at y 150 in the classic layout. In
        ' the classic layout the summary lists take the space from y 210.
        If game.Data.RuleVar(839) = 1 Then
            classicStyle = False
            Heading2Text = AddSubPart(New TextPartClass(s2, game.BradatroFont1, 724, 40, True, -1, "", False, False, -1, Not classicStyle), 150, 360, 724, 30)
        Else
            classicStyle = True
            Heading2Text = AddSubPart(New ATTextPartClass(s2, game.PridaniaFont1, 724, 40, True, -1, "", False, False, -1, Not classicStyle), 150, 150, 724, 30)
        End If


        Dim sfont4 As Font
        If game.Data.RuleVar(839) = 1 Then
            sfont4 = game.BradatroFont4
        Else
            ' With Nothing as the font, the button classes get no explicit font in the classic
            ' layout.
            sfont4 = Nothing
        End If
        ' The login button sits at x 400 next to Save & Quit at x 530. Once saved is true the save
        ' button is gone, so the login button moves to the centre slot at x 455.
        If loggedin = False Then
            If game.Data.RuleVar(839) = 1 Then
                s2 = "LOGIN"
            Else
                s2 = "Login"
            End If
            If saved = False Then
                LoginId = AddSubPart(New TextButtonPartClass(s2, 100, "You have to login if playing PBEM and/or using passwords.", OwnBitmap, 400, 710, False, False, 35, 13, sfont4, Not classicStyle, Not classicStyle), 400, 710, 100, 35, 1)
            Else
                LoginId = AddSubPart(New TextButtonPartClass(s2, 100, "You have to login if playing PBEM and/or using passwords.", OwnBitmap, 455, 710, False, False, 35, 13, sfont4, Not classicStyle, Not classicStyle), 455, 710, 100, 35, 1)
            End If
        End If

        If game.Data.RuleVar(839) = 1 Then
            s2 = "SAVE + QUIT"
        Else
            s2 = "Save & Quit"
        End If
        ' Save & Quit is offered only before login and only until one save has been made.
        If loggedin = False And saved = False Then SaveId = AddSubPart(New TextButtonPartClass(s2, 100, "If your playing a PBEM and your not playing" + vbCrLf + "this regime this is a good place to save and quit.", OwnBitmap, 530, 710, False, False, 35, 13, sfont4, Not classicStyle, Not classicStyle), 530, 710, 100, 35, 1)


        If game.Data.RuleVar(839) = 1 Then
            s2 = "START TURN"
        Else
            s2 = "Start Turn"
        End If
        ' Start Turn takes the same centre slot at x 455. The login button is added only when
        ' loggedin is false, so the two never overlap.
        If loggedin = True Then EnterTurnId = AddSubPart(New TextButtonPartClass(s2, 100, "Click to start the turn.", OwnBitmap, 455, 710, False, False, 35, 13, sfont4, Not classicStyle, Not classicStyle), 455, 710, 100, 35, 1)

        ' The summary lists appear only in the classic layout (RuleVar 839 = 0) and only after
        ' login.
        If game.Data.RuleVar(839) = 0 Then
            If loggedin = True Then
                ListObj = New ATListClass


                For i = 0 To game.Data.ItemTypeCounter
                    ' One row per item type that produced something this round or lost production
                    ' to AS. Example: SProd 3 for an item type linked to an SF type with Ratio 10
                    ' shows "30".
                    If game.Data.RegimeObj(game.Data.Turn).SProd(i, game.Data.Round) > 0 Or game.Data.RegimeObj(game.Data.Turn).SASProdLost(i) > 0 Then
                        s = game.Data.ItemTypeObj(i).Name
                        s2 = "-"
                        s3 = "-"
                        j = game.Data.RegimeObj(game.Data.Turn).SProd(i, game.Data.Round)
                        If game.Data.ItemTypeObj(i).IsSFType > -1 Then j = j * game.Data.SFTypeObj(game.Data.ItemTypeObj(i).IsSFType).Ratio
                        s2 = Trim(Str(j))

                        ' The AS Loss column stays "-" unless AS is on and this item type has a
                        ' positive loss.
                        If game.Data.ASOn = True Then

                            If game.Data.RegimeObj(game.Data.Turn).SASProdLost(i) > 0 Then

                                j = game.Data.RegimeObj(game.Data.Turn).SASProdLost(i)
                                If game.Data.ItemTypeObj(i).IsSFType > -1 Then j = j * game.Data.SFTypeObj(game.Data.ItemTypeObj(i).IsSFType).Ratio
                                s3 = Trim(Str(j))

                            End If
                        End If

                        ListObj.add(s, i, s2, s3, "", "", -1, Nothing)

                    End If
                Next
                If game.Data.ASOn = False Then
                    ' When AS is off the list is narrower, so it is placed at x 185. With AS on it
                    ' moves to x 225.
                    Listid1 = AddSubPart(New ATListSubPartClass(ListObj, 18, 250, -1, game, False, "Type                                 Prod", False, False, 0, True, 100, True, OwnBitmap, 185, 210), 185, 210, 250, 336)
                Else
                    Listid1 = AddSubPart(New ATListSubPartClass(ListObj, 18, 250, -1, game, False, "Type                                 Prod    AS Loss", False, False, 0, True, 100, True, OwnBitmap, 225, 210), 225, 210, 250, 336)
                End If

                ListObj2 = New ATListClass
                ' With AS on, the losses list starts with a Supply row that shows supply lost in
                ' the Losses column and supply killed in the AS Kill column.
                If game.Data.ASOn = True Then
                    s = "Supply"
                    s2 = "-"
                    s3 = "-"
                    s4 = "-"

                    If game.Data.RegimeObj(game.Data.Turn).SASSupplyLost > 0 Then s2 = Trim(Str(game.Data.RegimeObj(game.Data.Turn).SASSupplyLost))
                    If game.Data.RegimeObj(game.Data.Turn).SASSupplyKilled > 0 Then s4 = Trim(Str(game.Data.RegimeObj(game.Data.Turn).SASSupplyKilled))
                    ListObj2.add(s, i, s2, s3, s4, "", -1, Nothing)
                End If
                ' Per-UnitGroup totals over 100 groups: a holds own losses, b holds kills and c
                ' holds AS kills, each weighted by the SF type's Ratio. Example: two SF types in
                ' group 4 losing 2 and 1 units with Ratios 10 and 5 give a(4) = 25.
                Dim a(99), b(99), c(99) As Integer

                For i = 0 To game.Data.SFTypeCounter
                    If game.Data.RegimeObj(game.Data.Turn).SLoss(i, game.Data.Round) > 0 Or game.Data.RegimeObj(game.Data.Turn).SKills(i, game.Data.Round) > 0 Or game.Data.RegimeObj(game.Data.Turn).SASKilled(i) > 0 Then

                        a(game.Data.SFTypeObj(i).UnitGroup) += game.Data.RegimeObj(game.Data.Turn).SLoss(i, game.Data.Round) * game.Data.SFTypeObj(i).Ratio
                        b(game.Data.SFTypeObj(i).UnitGroup) += game.Data.RegimeObj(game.Data.Turn).SKills(i, game.Data.Round) * game.Data.SFTypeObj(i).Ratio
                        c(game.Data.SFTypeObj(i).UnitGroup) += game.Data.RegimeObj(game.Data.Turn).SASKilled(i) * game.Data.SFTypeObj(i).Ratio
                    End If
                Next
                For i = 0 To 99
                    If a(i) > 0 Or b(i) > 0 Or c(i) > 0 Then

                        ' Group labels come from TempString(400 + group) and are cut to 15
                        ' characters so they fit the column.
                        s = game.Data.TempString(400 + i)
                        s2 = "-"
                        s3 = "-"
                        s4 = "-"

                        If Len(s) > 15 Then s = Left(s, 15)
                        If a(i) > 0 Then s2 = Trim(Str(a(i)))
                        If b(i) > 0 Then s3 = Trim(Str(b(i)))
                        ' The AS Kill column is filled only when AS is on. Otherwise it stays "-"
                        ' even if c holds a value.
                        If game.Data.ASOn = True Then
                            If c(i) > 0 Then s4 = Trim(Str(c(i)))
                        End If

                        ListObj2.add(s, i, s2, s3, s4, "", -1, Nothing)
                    End If
                Next
                If game.Data.ASOn = True Then
                    listid2 = AddSubPart(New ATListSubPartClass(ListObj2, 18, 350, -1, game, False, "Type                                                Losses Kills   AS Kill", False, False, 0, True, 150, True, OwnBitmap, 490, 210), 490, 210, 350, 336)
                Else
                    listid2 = AddSubPart(New ATListSubPartClass(ListObj2, 18, 350, -1, game, False, "Type                                                Losses Kills", False, False, 0, True, 150, True, OwnBitmap, 490, 210), 490, 210, 350, 336)
                End If

            End If
        End If

        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Shows the next queued message of the current regime. It first removes every part from the
    ''' previous view, then advances PhaseData and picks a background. When MessBackPic is not -2 it
    ''' draws a menu-style message with '#'-separated lines and optional choice buttons. When
    ''' MessBackPic is -2 it draws a prose message: a paper sheet in the classic layout, or centred
    ''' text with a framed picture or portrait in the Bradatro layout.
    ''' </summary>
    Sub ViewMessage()
        Dim a, b, i As Integer
        Dim butcount As Integer
        Dim guf As Graphics
        Dim h, j As Integer
        Dim k As Integer
        Dim n As Integer
        Dim coltext As Color
        Dim colbor1, colbor2, colbid1, colbid2, colshade As Color
        Dim textfont As Font
        Dim s, s2, s3 As String
        Dim stringa(999) As String
        If SaveId > 0 Then
            RemoveSubPart(SaveId)
        End If
        If HeadingText > 0 Then RemoveSubPart(HeadingText)
        If Heading2Text > 0 Then RemoveSubPart(Heading2Text)
        ' EnterTurnId and okid are zeroed, not just removed, so HandleKeyPress cannot press a
        ' button that no longer exists. okid stays 0 whenever a view adds no Acknowledge button.
        If EnterTurnId > 0 Then
            RemoveSubPart(EnterTurnId)
            EnterTurnId = 0
        End If
        If EnterTurnTextId > 0 Then RemoveSubPart(EnterTurnTextId)
        If Listid1 > 0 Then RemoveSubPart(Listid1)
        If listid2 > 0 Then RemoveSubPart(listid2)


        For b = 0 To 20
            If TextId(b) > 0 Then RemoveSubPart(TextId(b))
            If ButId(b) > 0 Then RemoveSubPart(ButId(b))
            ButEvent(b) = -1
        Next
        If Pic1Id > 0 Then RemoveSubPart(Pic1Id)

        If Pic2Id > 0 Then RemoveSubPart(Pic2Id)

        If okid > 0 Then
            RemoveSubPart(okid)
            okid = 0
        End If
        If oktextid > 0 Then RemoveSubPart(oktextid)
        If TAid > 0 Then RemoveSubPart(TAid)
        If cloudid > 0 Then
            RemoveSubPart(cloudid)
            cloudid = 0
        End If
        If noteid > 0 Then
            RemoveSubPart(noteid)
            noteid = 0
        End If
        If note2id > 0 Then
            RemoveSubPart(note2id)
            note2id = 0
        End If
        ' There is no upper-bound check here. Callers only call this while PhaseData is below
        ' MessCounter; see NextMessageOrStartTurn.
        PhaseData += 1
        game.FormRef.Cursor = Cursors.Default
        ' MessBackPic holds an event picture index. It is turned into a bitmap number through
        ' EventPicNr before use.
        If game.Data.RegimeObj(game.Data.Turn).MessBackPic(PhaseData) > -1 Then
            i = game.Data.RegimeObj(game.Data.Turn).MessBackPic(PhaseData)
            i = game.Data.EventPicNr(i)
            NewBackGroundAndClearAll(1024, 768, i)
        Else
            If game.Data.RuleVar(839) = 1 Then NewBackGroundAndClearAll(1024, 768, game.BACKGROUND1BRADATRO) Else NewBackGroundAndClearAll(1024, 768, TGame.BACKGROUND2BRADATRO)
        End If
        ' This test is "> 0", while the other layout checks use "= 1".
        If game.Data.RuleVar(839) > 0 Then DrawDateAndRegime()
        guf = Graphics.FromImage(OwnBitmap)
        ' update text if available
        If game.Data.RegimeObj(game.Data.Turn).MessBackPic(PhaseData) <> -2 Then
            k = -1
            s = game.Data.RegimeObj(game.Data.Turn).MessString(PhaseData)
            j = 0
            If Len(s) > 0 Then
                ' Splits the message on '#'. Example: "Title#Line A#Go *Attack@12" gives
                ' stringa(0)="Title", stringa(1)="Line A", stringa(2)="Go *Attack@12" and k = 2. A
                ' trailing '#' ends the loop without adding an empty entry, so "A#" gives only
                ' stringa(0)="A".
                Do
                    a = InStr(s, "#", CompareMethod.Text)

                    If a > 0 Then
                        s2 = Left(s, a)
                        s2 = Left(s2, Len(s2) - 1)
                        k += 1
                        stringa(k) = s2
                        If Len(s) > a Then
                            s = Mid(s, a + 1)
                        Else
                            j = 1
                        End If
                    Else
                        If Len(s) > 0 Then
                            k += 1
                            stringa(k) = s
                        End If
                        j = 1
                    End If
                Loop While j = 0
            End If

            ' draw main message text
            If k > -1 Then
                ' The first segment becomes the heading at y 55. All later segments are body lines
                ' placed below the optional picture.
                TextId(0) = AddSubPart(New TextPartClass(stringa(0), New Font("Times New Roman", 25, FontStyle.Bold, GraphicsUnit.Pixel), 800, 30, True), 100, 55, 800, 30)
            End If

            ' draw all buttons
            h = 95
            ' The picture starts at h = 95 and is capped at 300 pixels tall. h then moves below it
            ' plus a 10-pixel gap, so the body lines start under the picture.
            If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(PhaseData) > -1 Then
                i = game.Data.RegimeObj(game.Data.Turn).MessFrontPic(PhaseData)
                i = game.Data.EventPicNr(i)
                If BitmapStore.Getheight(i) <= 300 Then
                    Pic1Id = AddSubPart(New ButtonPartClass(i, 0, ""), 512.0 - BitmapStore.GetWidth(i) / 2, h, BitmapStore.GetWidth(i), BitmapStore.Getheight(i))
                    h = h + BitmapStore.Getheight(i) + 10
                Else
                    Pic1Id = AddSubPart(New ButtonPartClass(i, 0, "", BitmapStore.GetWidth(i), 300), 512.0 - BitmapStore.GetWidth(i) / 2, h, BitmapStore.GetWidth(i), 300)
                    h = h + 300 + 10
                End If
            End If

            butcount = 0
            If k > 0 Then
                ' Only the first 20 segments after the heading are laid out, because the TextId,
                ' ButId and ButEvent slots end at 20.
                For j = 1 To Math.Min(k, 20)
                    ' A choice line has the form "text *label@event". The label is what lies
                    ' between '*' and '@', and the number after '@' is the event. Example: "Go
                    ' *Attack@12" gives label "Attack" and ButEvent 12. A line without both
                    ' markers is drawn whole as plain text.
                    a = InStr(stringa(j), "*", CompareMethod.Text)
                    s = Mid(stringa(j), a + 1)
                    b = InStr(s, "@", CompareMethod.Text)
                    If a > 0 And b > 0 Then
                        s2 = Mid(s, b + 1)
                        s = Left(s, Len(s) - (1 + Len(s2)))
                        i = Val(s2)
                        ButEvent(j) = i
                        ' adjust for subpart drawing
                        h = h + 15
                        ' draw long buttons under the written texts
                        ButId(j) = AddSubPart(New ButtonPartClass(game.OKBALL, 0, ""), 500, h + (j - 1) * 25 + 5, 35, 35, 1)
                        ' Vertical positions grow in two ways: h gains 55 per choice, and each
                        ' line also adds (j-1)*25. Example from h = 95: choice 1 puts its button
                        ' at y 115 and text at y 150, and choice 2 puts its button at y 195 and
                        ' text at y 230.
                        h += 40
                        butcount += 1
                        TextId(j) = AddSubPart(New TextPartClass(s, New Font("Times New Roman", 16, FontStyle.Bold, GraphicsUnit.Pixel), 800, 25, True), 110, h + (j - 1) * 25, 800, 20)
                    Else
                        TextId(j) = AddSubPart(New TextPartClass(stringa(j), New Font("Times New Roman", 16, FontStyle.Bold, GraphicsUnit.Pixel), 800, 25, True), 110, h + (j - 1) * 25, 800, 20)
                    End If
                Next
            End If
            ' draw extra ok button
            If butcount = 0 Then
                ' Acknowledge appears only when there are no choice buttons. When choices exist,
                ' one of them must be clicked to move on, and okid stays 0 so Space and Enter do
                ' nothing.
                okid = AddSubPart(New TextButtonPartClass("Acknowledge", 100, "", OwnBitmap, 455, 690), 455, 690, 100, 35, 1)
            End If


        Else
            ' play a wav if given one (will stop when phasedata increases to next text & wav
            If Len(game.Data.RegimeObj(game.Data.Turn).MessWav(PhaseData)) > 0 Then
                STopEventWave()

                PlayEventWave(game.AppPath + "sound/" + game.Data.RegimeObj(game.Data.Turn).MessWav(PhaseData), game.EditObj)
            End If

            ' Classic prose layout. A front picture index of 10000 or more refers to a historical
            ' unit (index minus 10000), whose commander sprite sets the size. Lower values are
            ' event pictures found through EventPicNr.
            If game.Data.RuleVar(839) = 0 Then
                colbid1 = Color.FromArgb(255, 180, 200, 240)
                colbor1 = Color.FromArgb(255, 120, 120, 160)
                colbid2 = Color.FromArgb(255, 200, 200, 200)
                colbor2 = Color.FromArgb(255, 130, 130, 130)


                coltext = Color.White
                colshade = Color.Black

                textfont = game.PridaniaFont3
                h = 0
                If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(PhaseData) > -1 Then
                    i = game.Data.RegimeObj(game.Data.Turn).MessFrontPic(PhaseData)
                    If i >= 10000 Then
                        i = game.Data.HistoricalUnitObj(i - 10000).CommanderSpriteID
                    Else
                        i = game.Data.EventPicNr(i)
                    End If
                    If i > -1 Then
                        If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(PhaseData) >= 10000 Then
                            DrawOfficer(guf, game.Data.RegimeObj(game.Data.Turn).MessFrontPic(PhaseData) - 10000, 512 - BitmapStore.GetWidth(i) / 2, 70, BitmapStore.GetWidth(i), BitmapStore.Getheight(i))
                            h = BitmapStore.Getheight(i) + 20
                        ElseIf BitmapStore.Getheight(i) <= 200 Then
                            DrawScaled(guf, BitmapStore.GetBitmap(i), 512 - BitmapStore.GetWidth(i) / 2, 70, BitmapStore.GetWidth(i), BitmapStore.Getheight(i))
                            h = BitmapStore.Getheight(i) + 20
                            DrawRectangle(guf, 512 - BitmapStore.GetWidth(i) / 2, 70, BitmapStore.GetWidth(i), BitmapStore.Getheight(i), game.PridaniaColor3.R, game.PridaniaColor3.G, game.PridaniaColor3.B, game.PridaniaColor3.A, 1)
                        Else
                            ' Pictures taller than 200 pixels are scaled to exactly 200 high while
                            ' keeping their aspect ratio. Example: a 300x400 picture becomes
                            ' 150x200, centred at x 437. The border rectangle is 2 pixels larger
                            ' on each side.
                            DrawScaled(guf, BitmapStore.GetBitmap(i), 512 - BitmapStore.GetWidth(i) * (200 / BitmapStore.Getheight(i)) / 2, 70, BitmapStore.GetWidth(i) * (200 / BitmapStore.Getheight(i)), 200)
                            h = 220
                            DrawRectangle(guf, 510 - BitmapStore.GetWidth(i) * (200 / BitmapStore.Getheight(i)) / 2, 68, BitmapStore.GetWidth(i) * (200 / BitmapStore.Getheight(i)) + 4, 204, game.PridaniaColor3.R, game.PridaniaColor3.G, game.PridaniaColor3.B, game.PridaniaColor3.A, 1)

                        End If
                    End If
                End If
                ' The number of text rows shrinks as the picture grows, at 16 pixels per row, with
                ' a minimum of 7. Example: h = 220 gives 30 - 13.75, stored as 16, so the sheet
                ' holds 17 rows (272 pixels) starting at y 330. Without a picture there are 30
                ' rows and the area ends well above the Acknowledge button at y 690.
                b = 30 - (h / 16)
                If b < 7 Then b = 7
                j = 150
                k = 110 + h

                n = 760
                h = (b + 1) * 16
                DrawPaperSheet(guf, j - 20, k - 10, n + 40, h + 20)
                TAid = AddSubPart(New PaperAreaClass(game, n, b, Nothing, "Description", False, game.Data.RegimeObj(game.Data.Turn).MessString(PhaseData), game.PridaniaColor8, 0, 16, OwnBitmap, j, k, False, False, 2), j, k, n, 16 * (b + 1))
                okid = AddSubPart(New TextButtonPartClass("Acknowledge", 100, "", OwnBitmap, 455, 690), 455, 690, 100, 35, 1)

            Else

                ' Bradatro prose layout. MesStyle 2 fits the picture in 194x200, and other styles
                ' fit it in 515x250, first by width and then by height. Example: 600x300 becomes
                ' 515x258 after the width step, then about 499x250 after the height step.
                b = PhaseData
                Dim kr As Rectangle
                kr = New Rectangle
                If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(b) > -1 Then
                    i = game.Data.RegimeObj(game.Data.Turn).MessFrontPic(b)
                    If i >= 10000 Then
                        i = game.Data.HistoricalUnitObj(i - 10000).CommanderSpriteID
                    Else
                        i = game.Data.EventPicNr(i)
                    End If

                    If i > -1 Then
                        Dim Kw, Kh As Integer
                        Kw = BitmapStore.GetWidth(i)
                        Kh = BitmapStore.Getheight(i)

                        If game.Data.RegimeObj(game.Data.Turn).MesStyle(b) = 2 Then

                            If Kw > 194 Then
                                Kh = Kh * (194 / Kw)
                                Kw = Kw * (194 / Kw)
                            End If
                            If Kh > 200 Then
                                Kw = Kw * (200 / Kh)
                                Kh = Kh * (200 / Kh)
                            End If
                            kr = New Rectangle(500 - Kw / 2, 20, Kw, Kh)
                            h = Kh + 10
                        Else
                            If Kw > 515 Then
                                Kh = Kh * (515 / Kw)
                                Kw = Kw * (515 / Kw)
                            End If
                            If Kh > 250 Then
                                Kw = Kw * (250 / Kh)
                                Kh = Kh * (250 / Kh)

                            End If

                            kr = New Rectangle(512 - Kw / 2, 80, Kw, Kh)
                            h = Kh + 10
                        End If
                    End If
                Else
                    h = 0
                End If
                ' A first text area is added only to measure the text. Its HeightUsed is read, the
                ' area is removed, and it is added again at the final position with Int(i/24)
                ' rows.
                TAid = AddSubPart(New TextAreaClass2(game, 500, 15, game.BradatroFont3, game.Data.RegimeObj(game.Data.Turn).MessString(b), 24, BackBitmap, 175, 100, True, True), 260, 100, 500, 384)
                i = SubPartList(SubpartNr(TAid)).HeightUsed
                ' Centres the picture and text together in the space above the bottom 100 pixels.
                ' Example: a bitmap 768 high with h = 260 and text height 200 gives n = (668 -
                ' 460) / 2 = 104. The text starts at y 364.
                n = ((OwnBitmap.Height - 100) - (h + i)) / 2
                RemoveSubPart(TAid)
                TAid = AddSubPart(New TextAreaClass2(game, 500, Int(i / 24), game.BradatroFont3, game.Data.RegimeObj(game.Data.Turn).MessString(b), 24, BackBitmap, 260, n + h, True, True), 260, n + h, 500, 16 * (CInt(i / 36) + 1))
                okid = AddSubPart(New TextButtonPartClass("PRESS ANY KEY", 160, "Click button to continue", OwnBitmap, 420, 710, False, False, 20, 13, game.BradatroFont4, True, True), 420, 710, 160, 20, 1)
                ' The picture's top follows the centred block but never goes above y 80, which
                ' keeps it below the header area.
                kr.Y = n
                If kr.Y < 80 Then kr.Y = 80
                If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(b) > -1 Then
                    i = game.Data.RegimeObj(game.Data.Turn).MessFrontPic(b)
                    If i >= 10000 Then
                        ' Unlike the sizing step above, this path passes the historical unit index
                        ' itself (MessFrontPic minus 10000) to DrawOfficer, not the commander
                        ' sprite id.
                        i = i - 10000
                    Else
                        i = game.Data.EventPicNr(i)
                    End If

                    If i > -1 Then
                        If game.Data.RegimeObj(game.Data.Turn).MessFrontPic(b) >= 10000 Then
                            DrawOfficer(guf, i, kr.X, kr.Y, kr.Width, kr.Height)
                            ' A MesNote2 caption is centred under the portrait, 8 pixels above its
                            ' bottom edge, in BradatroFont7.
                            If game.Data.RegimeObj(game.Data.Turn).MesNote2(b).Length > 0 Then
                                Dim asd As SizeF
                                asd = New SizeF
                                asd = guf.MeasureString(game.Data.RegimeObj(game.Data.Turn).MesNote2(b), game.BradatroFont7)
                                DrawTextColouredBradatro(guf, game.Data.RegimeObj(game.Data.Turn).MesNote2(b), game.BradatroFont7, (kr.X + kr.Width / 2) - (asd.Width / 2), kr.Y + kr.Height - 8, Color.White)
                            End If

                        Else

                            DrawScaled(guf, BitmapStore.GetBitmap(i), kr.X, kr.Y, kr.Width, kr.Height)
                            DrawFrame(OwnBitmap, BackBitmap, guf, kr.X, kr.Y, kr.Width, kr.Height)
                        End If
                    End If
                End If
            End If
        End If

        If Not IsNothing(guf) Then
            guf.Dispose()
            guf = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Space (32) and Enter (13) act as a click on the first button present, checked in this order:
    ''' Login, Start Turn, then Acknowledge/OK. The click point is one pixel inside the part's
    ''' top-left corner, because HandleMouseClick uses strict bounds and would miss the exact
    ''' corner.
    ''' </summary>
    Public Overrides Function HandleKeyPress(nr As Integer, Optional fromTimer As Boolean = False) As WindowReturnClass

        Dim ReturnObject As New WindowReturnClass
        Try
            If nr = 32 Or nr = 13 Then
                If LoginId > 0 Then
                    ReturnObject = HandleMouseClick(SubPartX(SubpartNr(LoginId)) + 1, SubPartY(SubpartNr(LoginId)) + 1, 1)
                    ReturnObject.SetFlag(True)
                    Return ReturnObject
                End If
                If EnterTurnId > 0 Then
                    ReturnObject = HandleMouseClick(SubPartX(SubpartNr(EnterTurnId)) + 1, SubPartY(SubpartNr(EnterTurnId)) + 1, 1)
                    ReturnObject.SetFlag(True)
                    Return ReturnObject
                End If
                If okid > 0 Then
                    ReturnObject = HandleMouseClick(SubPartX(SubpartNr(okid)) + 1, SubPartY(SubpartNr(okid)) + 1, 1)
                    ReturnObject.SetFlag(True)
                    Return ReturnObject
                End If

            End If

        Catch

        End Try
        Return ReturnObject

    End Function


    ''' <summary>
    ''' Finds the first sub-part whose area strictly contains the point and dispatches on its id by
    ''' comparing it with the stored id fields. A hit on a part with no matching case, and no
    ''' matching choice button, returns an unflagged result.
    ''' </summary>
    Public Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As WindowReturnClass
        Dim i As Integer
        Dim a, c, d As Integer
        Dim s, s2 As String
        Dim FileObject As System.IO.DirectoryInfo
        Dim FileObject3 As System.IO.FileInfo
        Dim ReturnObject As New WindowReturnClass


        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        Select Case SubPartID(i)
                            Case Listid1
                                ' Clicks on the lists and the text area are passed on in
                                ' coordinates relative to the part. The part is flagged so it is
                                ' redrawn.
                                SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                SubPartFlag(i) = True
                                ReturnObject.SetFlag(True)
                                Return ReturnObject
                            Case TAid
                                SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                SubPartFlag(i) = True
                                ReturnObject.SetFlag(True)
                                Return ReturnObject


                            Case listid2
                                SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                SubPartFlag(i) = True
                                ReturnObject.SetFlag(True)
                                Return ReturnObject
                            ' After confirmation, DataClass and EditClass are replaced entirely.
                            ' Nothing of the current game is kept, and command (3, 1) is returned.
                            Case QuitId
                                If MsgBox("Are you Sure?", MsgBoxStyle.YesNo, "Decisive Campaigns : Ardennes") = MsgBoxResult.Yes Then
                                    game.Data = New DataClass(25, 25, False)
                                    game.EditObj = New EditClass(game.AppPath + "editobj.txt")
                                    If game.Data.UseAI = 1 Then
                                        game.NewAIObj.LastRegime = -1
                                    End If
                                    game.EditObj.ShowInitialMenu = True
                                    ReturnObject.AddCommand(3, 1)
                                    ReturnObject.SetFlag(True)
                                    Return ReturnObject
                                End If
                            Case LoginId
                                ' With passwords on, a regime that has no password yet sets one on
                                ' its first login. The screen is then rebuilt with loggedin still
                                ' false, so the player must click Login again and type that
                                ' password. The comparison ignores case.
                                If game.Data.PasswordsOn = True Then
                                    If Len(game.Data.RegimeObj(game.Data.Turn).PassWord) = 0 Then
                                        game.Data.RegimeObj(game.Data.Turn).PassWord = InputBox("First turn for this regime. Please give a password. DON''T FORGET IT!!", "Decisive Campaigns : Ardennes")
                                        EnterTurn()
                                        ReturnObject.SetFlag(True)
                                        Return ReturnObject
                                    Else
                                        s = InputBox("Please give your password...", "Decisive Campaigns : Ardennes")
                                        If UCase(s) = UCase(game.Data.RegimeObj(game.Data.Turn).PassWord) Then
                                            loggedin = True
                                            game.EditObj.TutStep += 1
                                            If game.EditObj.Screenshoton = True Then

                                                game.FormRef.Cursor = Cursors.WaitCursor
                                                game.HandyFunctionsObj.doscreenshot("a")
                                                game.FormRef.Cursor = Cursors.Default
                                            End If
                                        Else
                                            MsgBox("Wrong password.", , "Decisive Campaigns : Ardennes")
                                            loggedin = False
                                            EnterTurn()

                                            ReturnObject.SetFlag(True)
                                            Return ReturnObject
                                        End If
                                    End If
                                Else
                                    loggedin = True
                                    game.EditObj.TutStep += 1
                                    If game.EditObj.Screenshoton = True Then

                                        game.FormRef.Cursor = Cursors.WaitCursor
                                        game.HandyFunctionsObj.doscreenshot("a")
                                        game.FormRef.Cursor = Cursors.Default
                                    End If
                                End If

                                ' PBEM logbook check. The zipped masterlog.mlc is unzipped, read
                                ' and zipped again. The regime's first round is recorded, then the
                                ' log is compared with what this login expects. Each mismatch
                                ' either ends the login under Terror Mode or adds a warning
                                ' message to every regime's queue. Finally a new RandomCode is
                                ' written to the log, and a marker directory is recreated so its
                                ' creation time can be checked at the next login.
                                If game.Data.PBEM = True AndAlso game.Data.GameID > -1 Then
                                    Dim MasterLog As MasterLogClass
                                    MasterLog = New MasterLogClass
                                    s = game.AppPath + "masterlog.mlc"
                                    If IO.Directory.Exists(game.AppPath + "masterlogdir") Then
                                        IO.Directory.CreateDirectory(game.AppPath + "masterlogdir")
                                        FileObject = New System.IO.DirectoryInfo(game.AppPath + "masterlogdir")
                                    Else
                                        FileObject = Nothing
                                    End If

                                    If IO.File.Exists(s) Then


                                        game.HandyFunctionsObj.Unzip(s)
                                        MasterLog = MasterLogClass.deserialize(s)
                                        game.HandyFunctionsObj.ZipFile(s)

                                    End If
                                    If game.Data.RegimeObj(game.Data.Turn).FirstRound < 1 Then
                                        game.Data.RegimeObj(game.Data.Turn).FirstRound = game.Data.Round
                                    End If
                                    ' On the regime's first round there is nothing earlier to
                                    ' compare with. An entry is made only if this round has none
                                    ' yet.
                                    If game.Data.Round = 1 Or game.Data.RegimeObj(game.Data.Turn).FirstRound = game.Data.Round Then
                                        If MasterLog.ReturnQty(game.Data.GameID, game.Data.Round, game.Data.Turn) < 1 Then
                                            ' Rnd returns a value in [0, 1), so RandomCode lies
                                            ' between 0 and 9998.
                                            game.Data.RegimeObj(game.Data.Turn).RandomCode = Int(Rnd() * (9999))
                                            MasterLog.SetEntry(game.Data.GameID, game.Data.Round, game.Data.Turn, game.Data.RegimeObj(game.Data.Turn).RandomCode)
                                        End If
                                    Else

                                        ' ReturnQty is asked for the previous round's entry
                                        ' carrying this regime's current RandomCode, the code that
                                        ' was stored at the previous login. When there is none,
                                        ' the warning says the logbook was wiped.
                                        If MasterLog.ReturnQty(game.Data.GameID, game.Data.Round - 1, game.Data.Turn, game.Data.RegimeObj(game.Data.Turn).RandomCode) < 1 Then
                                            If game.Data.TerrorMode = True Then
                                                loggedin = False
                                                MsgBox("Wiped Logbook. Terror Mode aborts opening this turn.", , "Decisive Campaigns : Ardennes")
                                                ReturnObject.SetFlag(True)
                                                Return ReturnObject
                                            End If
                                            For a = 0 To game.Data.RegimeCounter
                                                game.Data.RegimeObj(a).MessCounter += 1
                                                b = game.Data.RegimeObj(a).MessCounter

                                                ' Every parallel message array is grown to the new
                                                ' MessCounter together, keeping all of them the same
                                                ' length. Leaving one out would make ViewMessage
                                                ' index past its end at this message.
                                                ReDim Preserve game.Data.RegimeObj(a).MessString(b), game.Data.RegimeObj(a).MessBackPic(b), game.Data.RegimeObj(a).MessFrontPic(b), game.Data.RegimeObj(a).MesStyle(b), game.Data.RegimeObj(a).MesNote(b), game.Data.RegimeObj(a).MesNote2(b), game.Data.RegimeObj(a).MessWav(b), game.Data.RegimeObj(a).MesGroup(b), game.Data.RegimeObj(a).MesName(b), game.Data.RegimeObj(a).MesChosen(b), game.Data.RegimeObj(a).MesHideFromStart(b), game.Data.RegimeObj(a).MesHideFromTab(b)
                                                ' maybe also display and choices to the message..later
                                                game.Data.RegimeObj(a).MesStyle(b) = 0
                                                game.Data.RegimeObj(a).MessString(b) = "Possible PBEM cheat" + vbCrLf + vbCrLf + game.Data.RegimeObj(game.Data.Turn).Name + " has wiped his pbem logbook."
                                                ' MessBackPic -2 sends the warning through
                                                ' ViewMessage's prose layout instead of the
                                                ' menu-style one.
                                                game.Data.RegimeObj(a).MessBackPic(b) = -2
                                                game.Data.RegimeObj(a).MessFrontPic(b) = -1


                                            Next
                                        ElseIf MasterLog.ReturnQty(game.Data.GameID, game.Data.Round, game.Data.Turn) > 0 Then
                                            ' turn already played
                                            b = MasterLog.ReturnQty(game.Data.GameID, game.Data.Round, game.Data.Turn) + 1
                                            If game.Data.TerrorMode = True Then
                                                loggedin = False
                                                MsgBox("Turn has already been opened before. Terror Mode aborts opening this turn.", , "Decisive Campaigns : Ardennes")
                                                ReturnObject.SetFlag(True)
                                                Return ReturnObject

                                            End If
                                            For a = 0 To game.Data.RegimeCounter
                                                game.Data.RegimeObj(a).MessCounter += 1
                                                c = game.Data.RegimeObj(a).MessCounter


                                                ReDim Preserve game.Data.RegimeObj(a).MessString(c), game.Data.RegimeObj(a).MessBackPic(c), game.Data.RegimeObj(a).MessFrontPic(c), game.Data.RegimeObj(a).MesStyle(c), game.Data.RegimeObj(a).MesNote(c), game.Data.RegimeObj(a).MesNote2(c), game.Data.RegimeObj(a).MessWav(c), game.Data.RegimeObj(a).MesGroup(c), game.Data.RegimeObj(a).MesName(c), game.Data.RegimeObj(a).MesChosen(c), game.Data.RegimeObj(a).MesHideFromStart(c), game.Data.RegimeObj(a).MesHideFromTab(c)

                                                game.Data.RegimeObj(a).MesStyle(c) = 0
                                                game.Data.RegimeObj(a).MessString(c) = "Possible PBEM cheat" + vbCrLf + vbCrLf + game.Data.RegimeObj(game.Data.Turn).Name + " has opened round " + Str(game.Data.Round) + " for the " + Str(b) + "th time."
                                                game.Data.RegimeObj(a).MessBackPic(c) = -2
                                                game.Data.RegimeObj(a).MessFrontPic(c) = -1
                                            Next
                                        Else
                                            ' save exists. get if file date differs from masterlog. but if masterlog doesnt exist then no check and just step on
                                            If FileObject Is Nothing Then
                                                b = MasterLog.ReturnQty(game.Data.GameID, game.Data.Round, game.Data.Turn) + 1
                                                If game.Data.TerrorMode = True Then
                                                    loggedin = False
                                                    MsgBox("Unknown operations done to logfiles by user. Terror Mode aborts opening this turn.", , "Decisive Campaigns : Ardennes")
                                                    ReturnObject.SetFlag(True)
                                                    Return ReturnObject

                                                End If
                                                For a = 0 To game.Data.RegimeCounter
                                                    game.Data.RegimeObj(a).MessCounter += 1

                                                    c = game.Data.RegimeObj(a).MessCounter

                                                    ReDim Preserve game.Data.RegimeObj(a).MessString(c), game.Data.RegimeObj(a).MessBackPic(c), game.Data.RegimeObj(a).MessFrontPic(c), game.Data.RegimeObj(a).MesStyle(c), game.Data.RegimeObj(a).MesNote(c), game.Data.RegimeObj(a).MesNote2(c), game.Data.RegimeObj(a).MessWav(c), game.Data.RegimeObj(a).MesGroup(c), game.Data.RegimeObj(a).MesName(c), game.Data.RegimeObj(a).MesChosen(c), game.Data.RegimeObj(a).MesHideFromStart(c), game.Data.RegimeObj(a).MesHideFromTab(c)
                                                    game.Data.RegimeObj(a).MesStyle(c) = 0
                                                    ' maybe also display and choices to the message..later
                                                    game.Data.RegimeObj(a).MessString(c) = "Possible PBEM cheat" + vbCrLf + vbCrLf + game.Data.RegimeObj(game.Data.Turn).Name + " has been making changes to log files. He has deleted a directory. "
                                                    game.Data.RegimeObj(a).MessBackPic(c) = -2
                                                    game.Data.RegimeObj(a).MessFrontPic(c) = -1

                                                Next
                                            Else

                                                ' The directory's creation time is checked against
                                                ' the value stored at the last save. A different
                                                ' time means the marker directory was recreated
                                                ' outside this code.
                                                If MasterLog.LastSave <> FileObject.CreationTime Then
                                                    b = MasterLog.ReturnQty(game.Data.GameID, game.Data.Round, game.Data.Turn) + 1
                                                    If game.Data.TerrorMode = True Then
                                                        loggedin = False
                                                        MsgBox("Unknown operations done to logfiles by user. Terror Mode aborts opening this turn.", , "Decisive Campaigns : Ardennes")
                                                        ReturnObject.SetFlag(True)
                                                        Return ReturnObject

                                                    End If
                                                    For a = 0 To game.Data.RegimeCounter
                                                        game.Data.RegimeObj(a).MessCounter += 1

                                                        c = game.Data.RegimeObj(a).MessCounter

                                                        ReDim Preserve game.Data.RegimeObj(a).MessString(c), game.Data.RegimeObj(a).MessBackPic(c), game.Data.RegimeObj(a).MessFrontPic(c), game.Data.RegimeObj(a).MesStyle(c), game.Data.RegimeObj(a).MesNote(c), game.Data.RegimeObj(a).MesNote2(c), game.Data.RegimeObj(a).MessWav(c), game.Data.RegimeObj(a).MesGroup(c), game.Data.RegimeObj(a).MesName(c), game.Data.RegimeObj(a).MesChosen(c), game.Data.RegimeObj(a).MesHideFromStart(c), game.Data.RegimeObj(a).MesHideFromTab(c)
                                                        game.Data.RegimeObj(a).MesStyle(c) = 0
                                                        ' maybe also display and choices to the message..later
                                                        game.Data.RegimeObj(a).MessString(c) = "Possible PBEM cheat" + vbCrLf + vbCrLf + game.Data.RegimeObj(game.Data.Turn).Name + " has been making changes to log files. He has been attempting to copy logs. "
                                                        game.Data.RegimeObj(a).MessBackPic(c) = -2
                                                        game.Data.RegimeObj(a).MessFrontPic(c) = -1

                                                    Next


                                                End If
                                            End If
                                        End If
                                        ' A new code is issued at every PBEM login, so the next
                                        ' round's check above looks for this exact code.
                                        game.Data.RegimeObj(game.Data.Turn).RandomCode = Int(Rnd() * (9999))
                                        MasterLog.SetEntry(game.Data.GameID, game.Data.Round, game.Data.Turn, game.Data.RegimeObj(game.Data.Turn).RandomCode)
                                    End If
                                    FileObject = Nothing
                                    ' Deleting and creating the directory again gives it a fresh
                                    ' CreationTime. That time is stored as LastSave before the log
                                    ' is written.
                                    If IO.Directory.Exists(game.AppPath + "masterlogdir") = True Then
                                        IO.Directory.Delete(game.AppPath + "masterlogdir")
                                    End If
                                    IO.Directory.CreateDirectory(game.AppPath + "masterlogdir")
                                    FileObject = New System.IO.DirectoryInfo(game.AppPath + "masterlogdir")
                                    MasterLog.LastSave = FileObject.CreationTime
                                    FileObject = Nothing
                                    ' The old log file is deleted before the new one is serialized
                                    ' and zipped in its place.
                                    If IO.File.Exists(s) = True Then
                                        IO.File.Delete(s)
                                    End If


                                    MasterLog.serialize(s)

                                    game.HandyFunctionsObj.ZipFile(s)

                                End If


                                ' After a successful login, events of check type 4 run. The screen
                                ' is then rebuilt, and now shows Start Turn because loggedin is
                                ' true.
                                game.EventRelatedObj.DoCheckEvents(4)
                                EnterTurn()
                                ReturnObject.SetFlag(True)
                                Return ReturnObject

                            Case EnterTurnId
                                ' A screenshot is taken here only in games without PBEM or
                                ' passwords. In those games the login step was skipped.
                                If loggedin = True And game.Data.PBEM = False And game.Data.PasswordsOn = False Then
                                    If game.EditObj.Screenshoton = True Then

                                        game.FormRef.Cursor = Cursors.WaitCursor
                                        game.HandyFunctionsObj.doscreenshot("a")
                                        game.FormRef.Cursor = Cursors.Default

                                    End If

                                End If
                                If loggedin = True Then

                                    Phase = 2
                                    game.EditObj.TutStep += 1

                                    ' Sets the regime's Version to 100 and subVersion to ".01"
                                    ' before the turn begins.
                                    game.Data.RegimeObj(game.Data.Turn).Version = 100
                                    game.Data.RegimeObj(game.Data.Turn).subVersion = ".01"

                                    ' Queued messages are shown first. The turn itself starts only
                                    ' when NextMessageOrStartTurn runs out of messages.
                                    If game.Data.RegimeObj(game.Data.Turn).MessCounter > -1 Then
                                        ViewMessage()
                                        ReturnObject.SetFlag(True)
                                    Else
                                        ' This start path matches NextMessageOrStartTurn, except
                                        ' that LocationProductionPrognosis runs before
                                        ' SetInitialXY here and after it there. A change to one
                                        ' path usually needs the same change in the other.
                                        game.Data.InTurn = True

                                        If Len(game.Data.LoadGame) > 0 Then
                                            game.FormRef.Cursor = Cursors.WaitCursor
                                            game.HandyFunctionsObj.LoadGameNow()
                                            game.FormRef.Cursor = Cursors.Default
                                            ReturnObject.AddCommand(3, 4)
                                            ReturnObject.SetFlag(True)
                                            Return ReturnObject

                                        End If
                                        If game.EditObj.StartWithHistory = True Then
                                            game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
                                            game.EditObj.OrderType = 26
                                            ReturnObject.AddCommand(3, 6)

                                        Else
                                            game.ProcessingObj.LocationProductionPrognosis()
                                            game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)

                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnObject.AddCommand(3, 3)
                                            Else
                                                ' In the Bradatro layout, RuleVar(971) chooses the
                                                ' command argument: 22 when it is positive, 11
                                                ' otherwise.
                                                ReturnObject.AddCommand(3, If(game.Data.RuleVar(971) > 0, 22, 11))
                                            End If
                                        End If
                                        ReturnObject.SetFlag(True)
                                    End If
                                End If
                                Return ReturnObject
                            Case okid
                                Return NextMessageOrStartTurn()
                            Case SaveId
                                ' A returned name shorter than two characters is treated as a
                                ' cancel. After a save, the game data is replaced and command (3,
                                ' 1) is returned.
                                s = game.HandyFunctionsObj.SaveSomething("DC4 Scenario file (*.dc4)|*.dc4", "Give save name...", game.AppPath_SAVEGAMES, False)
                                If Len(s) < 2 Then
                                    MsgBox("Operation is Cancelled", , "Decisive Campaigns : Ardennes")
                                Else
                                    game.Data.serialize(s)
                                    game.HandyFunctionsObj.ZipFile(s)
                                    saved = True
                                    game.Data = New DataClass(25, 25, False)
                                    game.EditObj.ShowInitialMenu = True
                                    ReturnObject.AddCommand(3, 1)
                                    ReturnObject.SetFlag(True)

                                End If
                                Return ReturnObject

                        End Select
                        ' Choice buttons are matched by id to their slot. The slot's event runs
                        ' before the next message or the turn start, so the event's effects can
                        ' show in what follows.
                        For d = 0 To 20
                            If SubPartID(i) = ButId(d) Then
                                game.EventRelatedObj.DoCheckSpecificEvent(ButEvent(d))
                                Return NextMessageOrStartTurn()
                            End If
                        Next
                        Return ReturnObject

                    End If
                End If
            Next
            ' The point hit no sub-part.
            ReturnObject.SetFlag(False)
            Return ReturnObject
        Else
            ReturnObject.SetFlag(False)
            Return ReturnObject
        End If
    End Function

    ''' <summary>
    ''' OK, or a message's choice button, after the last message: a pending game is loaded, else
    ''' the turn starts on the history or the play screen. Before the last, the next message shows.
    ''' </summary>
    Function NextMessageOrStartTurn() As WindowReturnClass
        Dim ReturnObject As New WindowReturnClass
        ' PhaseData is the index of the message just shown. Once it reaches MessCounter the queue
        ' is used up. Example: with MessCounter 2, messages 0, 1 and 2 are shown, and OK on
        ' message 2 starts the turn.
        If PhaseData >= game.Data.RegimeObj(game.Data.Turn).MessCounter Then
            ' InTurn is set before a pending game is loaded or the start command is returned, so
            ' whatever screen follows sees the turn as started.
            game.Data.InTurn = True
            If Len(game.Data.LoadGame) > 0 Then
                game.FormRef.Cursor = Cursors.WaitCursor
                game.HandyFunctionsObj.LoadGameNow()
                game.FormRef.Cursor = Cursors.Default
                ReturnObject.AddCommand(3, 4)
                ReturnObject.SetFlag(True)
                Return ReturnObject
            End If
            If game.EditObj.StartWithHistory = True Then
                game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)

                game.EditObj.OrderType = 26

                ReturnObject.AddCommand(3, 6)

            Else
                game.HandyFunctionsObj.SetInitialXY(game.Data.Turn)
                game.ProcessingObj.LocationProductionPrognosis()

                If game.Data.RuleVar(839) = 0 Then
                    ReturnObject.AddCommand(3, 3)
                Else
                    ReturnObject.AddCommand(3, If(game.Data.RuleVar(971) > 0, 22, 11))
                End If

            End If
            ReturnObject.SetFlag(True)
        Else
            ViewMessage()
            ReturnObject.SetFlag(True)
        End If
        Return ReturnObject
    End Function

    ''' <summary>
    ''' Rebuilds the SPresent counts for the current round: the total quantity of each SF type in
    ''' each regime's units. ReDim Preserve grows every regime's table to Round + 1 columns. Because
    ''' Preserve may change only the last dimension, the SF type count must match the one used when
    ''' the table was first sized.
    ''' </summary>
    Sub DoPresentStats()
        Dim a, c, d, e As Integer
        ' This may take a while.. 
        For d = 0 To game.Data.RegimeCounter
            ReDim Preserve game.Data.RegimeObj(d).SPresent(game.Data.SFTypeCounter, game.Data.Round + 1)
            For c = 0 To game.Data.SFTypeCounter
                ' Column 0 and the current round's column are cleared before counting, so running
                ' this twice in one round does not double the totals.
                game.Data.RegimeObj(d).SPresent(c, 0) = 0
                game.Data.RegimeObj(d).SPresent(c, game.Data.Round) = 0
            Next
        Next

        For a = 0 To game.Data.UnitCounter
            ' PREDEF IS NO EXTRA CHECK. AS ENEMIES MUST NECESSARY BE VISIBLE TOO
            If game.Data.UnitObj(a).PreDef = -1 Then
                d = game.Data.UnitObj(a).Regime
                For c = 0 To game.Data.UnitObj(a).SFCount
                    e = game.Data.UnitObj(a).SFList(c)
                    ' Example: a unit with two SFs of type 3 holding 5 and 2 adds 7 to SPresent(3,
                    ' Round) of the unit's regime.
                    game.Data.RegimeObj(d).SPresent(game.Data.SFObj(e).Type, game.Data.Round) += (game.Data.SFObj(e).Qty)
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sets the tooltip for the point. The first sub-part under the point with a non-empty Descript
    ''' wins. Otherwise the first mouse region under the point supplies title and text, even empty
    ''' ones. TipButton is raised only for regions whose MouseData is positive.
    ''' </summary>
    Public Overrides Sub HandleToolTip(x As Integer, y As Integer)
        Dim i As Integer
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        ' The string comparison with "" skips parts that have no description. A
                        ' covered part without one lets the search go on to the mouse regions.
                        If SubPartList(i).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(i).Descript
                            Exit Sub
                        End If
                    End If
                End If
            Next
        End If
        For i = 0 To MouseCounter

            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    If MouseData(i) > 0 Then
                        game.EditObj.TipButton = True
                    End If

                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)


                    Exit For

                End If

            End If
        Next
    End Sub
End Class
