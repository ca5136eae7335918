''' <summary>
''' Draws the current regime's action cards grouped by category, and lets the player inspect and
''' play them. Calculations caches, per hand index, a target count and feedback strings by running
''' each card's pre-event. Because those pre-events can overwrite the shared temp map matrices,
''' Calculations clones the matrices first and puts them back afterwards. dostuff then rebuilds the
''' bitmap and all mouse regions from that cache plus the window's selection state: currentCat,
''' detailnr and hovernr. Mouse code 100 plus a hand index picks a card, 1000 plus a category picks
''' a category, and 999 closes the tab. Playing a card either hands off to a popup with PopUpRefresh
''' as callback, or plays it directly and then reruns Calculations and DoRefresh so the cache
''' matches the changed hand.
''' </summary>
Public Class TabCardsWindowClass2
    Inherits WindowClass
    '= Player Cards Window

    '  mouse   100 up to (100 + X) = Select a regimecard
    '  mouse 999 = close window 

    Private Info1Id As Integer
    ''' <summary>
    ''' Sub-part id of the PLAY CARD button added when PP are short. Like Info1Id, 0 means no button
    ''' exists, and dostuff removes any live one before drawing again.
    ''' </summary>
    Private info2id As Integer
    Private ShowString As String 'string or time used to determin redraw.
    Private ShowTime As Date 'Filetdatetime of source file used to determin redraw.
    ''' <summary>
    ''' Window size in pixels, taken from the constructor's rectangle; the card grid and the detail
    ''' panel are laid out from these.
    ''' </summary>
    Private w As Integer
    Private h As Integer
    ''' <summary>
    ''' Hand index (position in the regime's ActionCard list, not a card id) of the card clicked for
    ''' a close-up, or -1. The PLAY CARD button exists only while this is above -1.
    ''' </summary>
    Private detailnr As Integer
    ''' <summary>
    ''' Hand index under the pointer, or -1; it is previewed in the detail panel only while detailnr
    ''' is -1.
    ''' </summary>
    Private hovernr As Integer
    Private CurrentView As Integer
    ''' <summary>
    ''' Snapshot of the game's map selection and scroll corner, refreshed each time dostuff runs.
    ''' </summary>
    Private tSelectX As Integer
    Private tSelectY As Integer
    Private tSelectMap As Integer
    Private tCornerX As Integer
    Private tCornerY As Integer

    ''' <summary>
    ''' Category whose cards are listed. Below 1 means none is chosen yet; dostuff then picks the
    ''' first named category with cards, or 1 if none has any.
    ''' </summary>
    Private currentCat As Integer

    ''' <summary>
    ''' Card id (not hand index) last sent through PLAY CARD. DoRefresh compares it with the card
    ''' now at detailnr to drop a close-up whose slot holds a different card, then resets it to -1.
    ''' </summary>
    Private lastActualCard As Integer

    ''' <summary>
    ''' Gates only the highlighted drawing of the hovered card in the grid. It is cleared when
    ''' DoRefresh drops a stale close-up and set again when a category is clicked.
    ''' </summary>
    Private allowAutoCardSelect As Boolean

    ''' <summary>
    ''' Per hand index: the number of targets found by Calculations, 0 for a targeted card with
    ''' none, or -1 for a card without a pre-event or target kind. Hand indices must stay below
    ''' 4000.
    ''' </summary>
    Private cardTargetNumber(3999) As Integer
    ''' <summary>
    ''' Long feedback left by the card's pre-event, shown in tooltips; empty when none.
    ''' </summary>
    Private cardFeedback(3999) As String
    ''' <summary>
    ''' Short feedback stamped across the card; empty when none.
    ''' </summary>
    Private cardFeedbackShort(3999) As String
    ''' <summary>
    ''' Banner colour for the short feedback; alpha 0 means no banner is drawn.
    ''' </summary>
    Private cardFeedbackColor(3999) As Color

    ''' <summary>
    ''' detailnr, hovernr and lastActualCard are set to -1 before the first dostuff, because dostuff
    ''' indexes the hand with any value above -1.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle, ByVal trect As Rectangle)
        MyBase.New(tGame, trect.Width, trect.Height, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)

        Me.w = trect.Width
        Me.h = trect.Height

        Me.detailnr = -1
        Me.lastActualCard = -1
        Me.hovernr = -1
        Me.LowerWindow = tLowerWindow
        Me.LowerRect = tLowerRect
        Calculations()
        dostuff()

        ' Set after the first dostuff, so any category chosen during that draw is discarded and
        ' the next draw picks one again. Hover highlighting is also off during the constructor's
        ' draw.
        currentCat = -1
        allowAutoCardSelect = True
    End Sub

    ''' <summary>
    ''' Fills the four per-card arrays for every card in the current regime's hand. A card with a
    ''' pre-event runs PlayCardPreEvent, and the feedback that event leaves in EditObj is copied. An
    ''' area card then counts map 0 hexes with a positive AreaCode in its AreaSlot; a unit card
    ''' counts units flagged TempUnitSelectable. dostuff only reads these arrays, so this must run
    ''' again whenever the hand or the map changes.
    ''' </summary>
    Public Sub Calculations()
        Dim s As Integer
        Dim m As Integer
        Dim i As Integer
        Dim p As Integer
        Dim t1 As Integer
        Dim t2 As Integer

        ' Ensures each shared temp matrix exists before it is cloned below; cloning a missing one
        ' would fail.
        If IsNothing(game.EditObj.TempValue(0)) Then game.HandyFunctionsObj.RedimTempValue(9999)
        If IsNothing(game.EditObj.TempValueSpecial(0)) Then game.HandyFunctionsObj.RedimTempValueSpecial(0)
        If IsNothing(game.EditObj.TempValueSpecial2(0)) Then game.HandyFunctionsObj.RedimTempValueSpecial2(0)
        If IsNothing(game.EditObj.TempValue2(0)) Then game.HandyFunctionsObj.RedimTempValue2(9999)
        If IsNothing(game.EditObj.TempCameFrom(0)) Then game.HandyFunctionsObj.RedimTempCameFrom()
        If IsNothing(game.EditObj.TempAttack(0)) Then game.HandyFunctionsObj.RedimTempAttack(True)

        ' Clones taken before any pre-event runs, so whatever these matrices held before the tab
        ' opened is restored at the end.
        Dim t_tempvalue As MapMatrix2 = game.EditObj.TempValue(0).Clone
        Dim t_temporigin As MapMatrix2Coordinate = game.EditObj.TempCameFrom(0).Clone
        Dim t_temporiginmap As MapMatrix2 = game.EditObj.TempValueSpecial(0).Clone
        Dim t_temporiginmap2 As MapMatrix2 = game.EditObj.TempValueSpecial2(0).Clone
        Dim t_tempvalue2 As MapMatrix2 = game.EditObj.TempValue2(0).Clone
        Dim t_tempattack As MapMatrix2Plus6 = game.EditObj.TempAttack(0).Clone

        ' Cleared both before the loop and after it, so the flag ends up False whatever the
        ' pre-events set.
        game.EditObj.Dc4_temp_cardtab_cache = False
        ' Runs to ActionCardCounter inclusive, reading the same hand indices that dostuff and the
        ' mouse codes use.
        For s = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
            cardTargetNumber(s) = 0
            ' Every slot is reset first, so a card without a pre-event shows no stale feedback
            ' from a card that held this index earlier.
            cardFeedbackColor(s) = Color.FromArgb(0, 0, 0, 0)
            cardFeedback(s) = ""
            cardFeedbackShort(s) = ""


            If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(s)).PreExecuteEvent > -1 Then

                'must check if possible target available now:
                ' Area Select 
                '  = count hexes on map
                ' Unit Select
                '  = count hexes on map containing the units that can be selected.


                t1 = game.Data.RegimeObj(game.Data.Turn).ActionCard(s)
                t2 = 0
                p = 0
                ' Feedback is cleared before each pre-event, so a card whose event writes none
                ' gets empty strings rather than the previous card's.
                game.EditObj.Dc4_Card_Select_Feedback = ""
                game.EditObj.dc4_card_select_feedback_Color = Color.FromArgb(0, 0, 0, 0)
                game.EditObj.dc4_card_select_feedback_short = ""

                ' Area cards take precedence: a card with an AreaSlot and UnitSelect True is
                ' counted as an area card.
                If game.Data.ActionCardObj(t1).AreaSlot > -1 Then
                    'Handle AreaSlot
                    'calculate targets
                    game.ProcessingObj.PlayCardPreEvent(game.Data.Turn, s)
                    cardFeedback(s) = game.EditObj.Dc4_Card_Select_Feedback
                    cardFeedbackShort(s) = game.EditObj.dc4_card_select_feedback_short
                    cardFeedbackColor(s) = game.EditObj.dc4_card_select_feedback_Color
                    ' Both bounds are inclusive. Example: 3 hexes with a positive code give
                    ' cardTargetNumber 3, while 0 makes dostuff treat the card as having no
                    ' target.
                    For m = 0 To game.Data.MapObj(0).MapWidth
                        For i = 0 To game.Data.MapObj(0).MapHeight
                            If game.Data.MapObj(0).HexObj(m, i).AreaCode(game.Data.ActionCardObj(t1).AreaSlot) > 0 Then
                                p += 1
                            End If
                        Next
                    Next
                    t2 = 1
                ElseIf game.Data.ActionCardObj(t1).UnitSelect = True Then
                    ' The pre-event is expected to mark selectable units through
                    ' TempUnitSelectable, which the loop below counts.
                    game.ProcessingObj.PlayCardPreEvent(game.Data.Turn, s)
                    cardFeedback(s) = game.EditObj.Dc4_Card_Select_Feedback
                    cardFeedbackShort(s) = game.EditObj.dc4_card_select_feedback_short
                    cardFeedbackColor(s) = game.EditObj.dc4_card_select_feedback_Color
                    For i = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(i).TempUnitSelectable = True Then
                            p += 1
                        End If
                    Next
                    t2 = 1
                End If
                ' t2 stays 0 when the card has a pre-event but neither target kind, giving -1,
                ' which dostuff treats like an untargeted card.
                If t2 > 0 Then
                    'got a possible selection
                    cardTargetNumber(s) = p
                Else
                    cardTargetNumber(s) = -1
                End If
            Else
                cardTargetNumber(s) = -1
            End If
        Next
        game.EditObj.Dc4_temp_cardtab_cache = False
        ' Puts the saved clones back, discarding whatever the pre-events wrote.
        game.EditObj.TempValue(0) = t_tempvalue
        game.EditObj.TempCameFrom(0) = t_temporigin
        game.EditObj.TempValueSpecial(0) = t_temporiginmap
        game.EditObj.TempValueSpecial2(0) = t_temporiginmap2
        game.EditObj.TempValue2(0) = t_tempvalue2
        game.EditObj.TempAttack(0) = t_tempattack
    End Sub

    ''' <summary>
    ''' Drops a close-up that no longer matches the hand, then redraws. The check runs only when
    ''' lastActualCard is set after a play. If detailnr is now past the end of the hand, or its slot
    ''' holds another card id, the close-up is cleared and hover highlighting turned off. Example:
    ''' card 40 at index 1 is played and the hand is left with one card; ActionCardCounter 0 is
    ''' below detailnr 1, so the close-up is reset.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        If detailnr > -1 Then
            ' lastActualCard -1 means no play since the last check, so detailnr is kept.
            If lastActualCard = -1 Then
                'old way 
            Else
                'new way
                If detailnr > game.Data.RegimeObj(game.Data.Turn).ActionCardCounter Then
                    detailnr = -1
                    allowAutoCardSelect = False
                Else
                    If game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr) <> lastActualCard Then
                        detailnr = -1
                        allowAutoCardSelect = False
                    End If
                End If
            End If
            ' Reset so the check applies once per play.
            lastActualCard = -1

        End If

        dostuff()
    End Sub


    ''' <summary>
    ''' Rebuilds the tab from scratch. It removes the old play button, clears mouse regions and
    ''' redraws the background, the category column, the grid of cards in currentCat, and the detail
    ''' panel on the right with PLAY CARD. It reads the cached arrays from Calculations and never
    ''' reruns pre-events, so a caller that changed the hand must call Calculations first.
    ''' </summary>
    Public Sub dostuff()
        Dim r As Integer
        Dim c As Integer
        Dim i As Integer
        Dim j As Integer
        Dim m As Integer
        Dim n As Integer
        Dim o As Integer
        Dim sx1 As Integer
        Dim sy1 As Integer
        Dim sx2 As Integer
        Dim t As Integer 'tempvar for temp dim's
        Dim tx As Integer
        Dim ty As Integer


        Dim stopp As Integer
        Dim s As Integer
        Dim menusize As Integer

        ' A sub-part id above 0 marks a button from the previous draw; removing it keeps at most
        ' one play button.
        If Info1Id > 0 Then
            Me.RemoveSubPart(Info1Id)
            Info1Id = 0
        End If
        If info2id > 0 Then
            RemoveSubPart(info2id)
            info2id = 0
        End If

        tSelectX = game.SelectX
        tSelectY = game.SelectY
        tCornerX = game.CornerX
        tCornerY = game.CornerY

        ' Every redraw resets AreaX/AreaY to -1; the area-card branch of HandleMouseClick requires
        ' AreaX to be -1.
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1

        ClearMouse()
        NewBackGroundAndClearAll(w, h, -1)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        Dim rectback As Rectangle
        rectback = DrawMod.DrawBackTab(g, w, h, "CARDS", 5)
        Me.AddMouse(rectback, "CLOSE TAB", "Click here to close this tab. [ESC/F6]", 999, -1)
        ' Copy of the tab with only the background and the close region, taken before any cards
        ' are drawn.
        BackBitmap = OwnBitmap.Clone()

        Dim tactionlist As New SimpleList

        Dim line1 As Integer = 5

        ' b holds per-category counts, with a slot for every category below 99 and every listed category.
        ' Cards with quickButton 2 or higher, or category 99 or above, are not listed in this tab.
        Dim b(Math.Max(98, CInt(game.Data.RuleVar(905)))) As Integer
        For o = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
            s = game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(o)).ColorScheme * 1000
            s += game.Data.RegimeObj(game.Data.Turn).ActionCard(o)
            ' Only categories 1 to 98 are counted, and any card with quickButton 2 or more is
            ' skipped.
            If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(o)).Category > 0 AndAlso game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(o)).quickButton < 2 AndAlso game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(o)).Category < 99 Then
                b(game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(o)).Category) += 1
            End If
        Next

        'Action Cards
        If game.Data.RuleVar(905) > Nothing Then
            g.SmoothingMode = Drawing2D.SmoothingMode.None
            DrawMod.drawLineDot(g, 135, 0, 135, 340, Color.White, 1)
            i = 0
            DrawMod.drawLineDot(g, 15, 20 + (i * 60), 135, 20 + (i * 60), Color.White, 1)
            ' Category i gets a 60-pixel row from y = 60*i - 40; e.g. category 2 spans y 80 to 140
            ' with its divider at y 140. A category with an empty name in TempString(704 + i) gets
            ' no row, no region and no count.
            For i = 1 To game.Data.RuleVar(905)
                If game.Data.TempString(704 + i).Length > 0 Then
                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    Dim nr2 As Integer = b(i)
                    ' At most six thumbnails per row, spaced 14 pixels apart starting at x = 70 -
                    ' 7*nr2. Example: 4 cards give x 42, 56, 70 and 84.
                    If nr2 > 6 Then nr2 = 6
                    j = 0
                    ' The first category with at least one counted card becomes currentCat when
                    ' none is chosen.
                    If nr2 > Nothing And currentCat < 1 Then
                        currentCat = i
                    End If
                    If i = currentCat Then
                        DrawMod.DrawBlockGradient(g, 35, -40 + (60 * i), 100, 60, Color.FromArgb(0, 0, 0, 0), Color.FromArgb(96, 255, 255, 255))
                    End If
                    For n = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
                        If game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(n)).Category = i AndAlso game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(n)).quickButton < 2 Then
                            j += 1
                            If j <= nr2 Then
                                m = 70 - (nr2 * 7) + (j * 14) - 14
                                t = (60 * i) - 25
                                Dim tempbitmap As Bitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, game.Data.RegimeObj(game.Data.Turn).ActionCard(n), -1, 3, False, 0)
                                DrawMod.DrawScaled(g, tempbitmap, m, t, 17, 23, False)
                            End If
                        End If
                    Next
                    ' Code 1000 + i selects this category in HandleMouseClick.
                    AddMouse(New Rectangle(15, -40 + (60 * i), 120, 60), "Action Card Category " & game.Data.TempString(704 + i), "Click to see all action cards in this category", 1000 + i, -1)
                    t = (60 * i) + 1
                    ' An empty category draws its label 16 pixels higher, into the space the
                    ' thumbnails would use.
                    If b(i) < 1 Then
                        t = (60 * i) - 15
                    End If
                    DrawMod.DrawTextColouredBradatroCenter(g, game.Data.TempString(704 + i) + " ( " + b(i).ToString + " )", game.BradatroFont5, 75, t, Color.White, False)
                    g.SmoothingMode = Drawing2D.SmoothingMode.None
                    DrawMod.drawLineDot(g, 15, 20 + (i * 60), 135, 20 + (i * 60), Color.White, 1)
                End If
            Next
            ' If no named category has cards, category 1 is shown.
            If currentCat < 1 Then
                currentCat = 1
            End If
        End If
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        'latest and new way of listing cards. based on type 
        For i = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
            ' Entries are added by hand index i; currentCat below 1 lists every card with
            ' quickButton below 2.
            If (game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i)).Category = currentCat OrElse currentCat < 1) AndAlso game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i)).quickButton < 2 Then
                s = game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(i)).ColorScheme * 1000
                s += game.Data.RegimeObj(game.Data.Turn).ActionCard(i)
                ' Each entry stores the hand index as its id and ColorScheme * 1000 + card id as
                ' the value used by Sort; e.g. scheme 2 and card 37 give 2037.
                tactionlist.Add(i, s, Nothing, Nothing, Nothing, Nothing, Nothing, True, False)
            End If
        Next
        tactionlist.Sort()

        ' Indices can be stale if the hand shrank since they were set, so they are reset before
        ' indexing the hand.
        If detailnr > game.Data.RegimeObj(game.Data.Turn).ActionCardCounter Then
            detailnr = -1
        End If

        If hovernr > game.Data.RegimeObj(game.Data.Turn).ActionCardCounter Then
            hovernr = -1
        End If


        ' Cards fill columns between x 150 and w - 250. The first pass assumes large cards (190
        ' wide, 266 tall) and finds a vertical step s so each column fits between y 5 and h - 40.
        ' Example: w 1200 and h 800 give tx = 4; 10 cards give ty = 3 and s = (760 - 266) / 2 - 6
        ' = 241.
        sx1 = 150
        sx2 = 250
        sy1 = h - 40
        tx = Math.Floor((w - (sx1 + sx2)) / 190)
        ty = Math.Ceiling((tactionlist.Counter + 1) / tx)
        If ty > 1 Then
            s = (sy1 - (37 + 229)) / (ty - 1)
            s = s - 6
        Else
            s = 37 + 229
        End If
        ' The step is capped at one full card height, so cards never spread apart.
        If s > 266 Then s = 266
        stopp = 37 + 153
        menusize = 37 + 229

        ' A step under 100 pixels would overlap cards too much. In that case the layout switches
        ' to small cards (105 wide, 147 tall) and recomputes tx, ty and s the same way. stopp is
        ' the column width and menusize the card height used for hit boxes.
        If s < 100 Then
            tx = Math.Floor((w - (sx1 + sx2)) / 105)
            ty = Math.Ceiling((tactionlist.Counter + 1) / tx)
            If ty > 1 Then
                s = (sy1 - (37 + 110)) / (ty - 1)
                s = s - 6
            Else
                s = (37 + 110)
            End If
            If s > 147 Then s = 147
            stopp = 105
            menusize = 37 + 110
        End If


        ' Below 1600 pixels of screen width, small cards are always drawn; s keeps whatever value
        ' the passes above gave.
        If game.ScreenWidth < 1600 Then
            stopp = 105
            menusize = 37 + 110
        End If


        ' r starts one step above line1, so the first increment puts the first card at y 5. When a
        ' card's top would pass sy1 - menusize, the position wraps to a new column stopp pixels to
        ' the right.
        c = 3 + sx1
        r = line1 - s
        For i = 0 To tactionlist.Counter

            r += s
            If r > sy1 - menusize Then
                c += stopp
                r = line1
            End If

            t = game.Data.RegimeObj(game.Data.Turn).ActionCard(tactionlist.Id(i))

            ' stopp is above 105 only in the large layout, so it doubles as the card size switch.
            If stopp > 105 Then
                ' The close-up card is drawn through DrawMod.Draw with 0.2 factors instead of
                ' DrawSimple. So is the hovered card, but only when nothing is selected and
                ' allowAutoCardSelect is on.
                If tactionlist.Id(i) = detailnr Or (tactionlist.Id(i) = hovernr And detailnr = -1 And allowAutoCardSelect = True) Then
                    Dim tempbitmap As Bitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, t, -1, 1, False, 0)
                    DrawMod.Draw(g, tempbitmap, c, r, 0.2, 0.2, 0.2, 1)
                Else
                    Dim tempbitmap As Bitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, t, -1, 1, False, 0)
                    DrawMod.DrawSimple(g, tempbitmap, c, r)
                End If
            Else
                If tactionlist.Id(i) = detailnr Or (tactionlist.Id(i) = hovernr And detailnr = -1 And allowAutoCardSelect = True) Then
                    Dim tempbitmap As Bitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, t, -1, 2, False, 0)
                    DrawMod.Draw(g, tempbitmap, c, r, 0.2, 0.2, 0.2, 1)
                Else
                    Dim tempbitmap As Bitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, t, -1, 2, False, 0)
                    DrawMod.DrawSimple(g, tempbitmap, c, r)
                End If
            End If

            ' MouseOver is turned from Nothing into an empty string so the Length checks below
            ' can't fail.
            If IsNothing(game.Data.ActionCardObj(t).MouseOver) Then
                game.Data.ActionCardObj(t).MouseOver = ""
            End If
            ' A stamp is drawn when the card has zero targets or has short feedback. Short
            ' feedback wins over the NO TARGET default, and a colour with alpha 0 draws nothing.
            If cardTargetNumber(tactionlist.Id(i)) = 0 Or cardFeedbackShort(tactionlist.Id(i)).Length > 0 Then
                Dim useColor As Color = cardFeedbackColor(tactionlist.Id(i))
                Dim txt As String
                If cardFeedbackShort(tactionlist.Id(i)).Length > 0 Then
                    txt = cardFeedbackShort(tactionlist.Id(i))
                Else
                    txt = "NO TARGET"
                    useColor = Color.FromArgb(172, 0, 0, 0)
                End If
                ' The banner is a slanted quadrilateral across the card, with text rotated -15
                ' degrees about its centre point. ResetTransform restores the graphics so later
                ' cards are drawn straight.
                If useColor.A > 0 Then
                    Dim ds As Integer = -60
                    If stopp > 105 Then
                        DrawMod.DrawFilledPolygon(g, c, r + 150 + ds, c, r + 200 + ds, c + 184, r + 150 + ds, c + 184, r + 100 + ds, useColor.R, useColor.G, useColor.B, useColor.A)
                    Else
                        ds = -20
                        DrawMod.DrawFilledPolygon(g, c, r + 75 + ds, c, r + 100 + ds, c + 101, r + 75 + ds, c + 101, r + 50 + ds, useColor.R, useColor.G, useColor.B, useColor.A)
                    End If
                    Dim sz As SizeF
                    sz = g.MeasureString(txt, game.BradatroFont1)
                    Dim markX As Integer
                    Dim markY As Integer
                    If stopp > 105 Then
                        markX = c + (184 \ 2)
                        markY = r + 153 + ds
                    Else
                        markX = c + (101 \ 2)
                        markY = r + 76 + ds
                    End If
                    g.TranslateTransform(markX, markY)
                    g.RotateTransform(-15)
                    g.TranslateTransform(-markX, -markY)
                    If stopp > 105 Then
                        sz = g.MeasureString(txt, game.BradatroFont1)
                        DrawMod.DrawTextColouredConsole(g, txt, game.BradatroFont1, markX - (sz.Width / 2), markY - (sz.Height / 2), Color.WhiteSmoke)
                    Else
                        sz = g.MeasureString(txt, game.BradatroFont4)
                        DrawMod.DrawTextColouredConsole(g, txt, game.BradatroFont4, markX - (sz.Width / 2), markY - (sz.Height / 2), Color.WhiteSmoke)
                    End If
                    g.ResetTransform()
                End If
            End If


            ' With zero targets, the tooltip says the card can't be played and uses the pre-event
            ' feedback if any. The region still carries 100 + hand index, so clicking still opens
            ' the close-up.
            If cardTargetNumber(tactionlist.Id(i)) = 0 Then
                Dim feedback As String
                If cardFeedback(tactionlist.Id(i)).Length > 0 Then
                    feedback = cardFeedback(tactionlist.Id(i))
                Else
                    feedback = "Card cannot be played at the moment because no target can be found."
                End If
                ' Hit boxes are stopp wide and menusize tall, matching the current card size.
                Me.AddMouse(New Rectangle(c, r, stopp, menusize), "REGIME CARD cannot be played at the moment", feedback, tactionlist.Id(i) + 100, -1)

            Else
                Dim feedback As String = ""
                If cardFeedback(tactionlist.Id(i)).Length > 0 Then
                    feedback = cardFeedback(tactionlist.Id(i)) + vbNewLine + vbNewLine
                End If
                If game.Data.ActionCardObj(t).MouseOver.Length > 0 Then
                    Me.AddMouse(New Rectangle(c, r, stopp, menusize), "REGIME CARD", game.Data.ActionCardObj(t).MouseOver & vbNewLine & vbNewLine & feedback & "Click for close up and play option", tactionlist.Id(i) + 100, -1)
                Else
                    Me.AddMouse(New Rectangle(c, r, stopp, menusize), "REGIME CARD", feedback & "Click for close up and play option", tactionlist.Id(i) + 100, -1)
                End If
            End If
        Next

        Dim tx2 As Integer
        tx2 = w - 240
        ' Detail panel from x w - 240, 200 wide and 335 tall, always drawn even when empty.
        DrawMod.DrawBlockGradient2(g, tx2, 0, 200, 335, game.BradatroCol1, game.BradatroCol2)

        Dim infodetail As Integer = -1

        ' A clicked card takes the panel and gets a play button; otherwise the hovered card is
        ' only previewed.
        If detailnr > -1 Then
            Dim t1 As Integer
            t1 = game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)
            Dim tempbitmap As Bitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, t1, -1, 1, False, 0)
            DrawMod.DrawSimple(g, tempbitmap, tx2 + 10, 10)
            infodetail = detailnr
            If IsNothing(game.Data.ActionCardObj(t1).MouseOver) Then
                game.Data.ActionCardObj(t1).MouseOver = ""
            End If
            If game.Data.ActionCardObj(t1).MouseOver.Length > 0 Then
                Me.AddMouse(New Rectangle(tx2 + 10, 10, 190, 266), "REGIMECARD", game.Data.ActionCardObj(t1).MouseOver, -1, -1)
            End If

            ' Playable when the regime's ResPts cover PPCost or the cost is 0. Otherwise the
            ' button is built with its seventh argument True and a missing-PP tooltip, and stored
            ' in info2id; HandleMouseClick starts a play only from the Info1Id button.
            If game.Data.RegimeObj(game.Data.Turn).ResPts >= game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)).PPCost Or game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)).PPCost = Nothing Then
                Me.Info1Id = Me.AddSubPart(New TextButtonPartClass("PLAY CARD", 105, "Click to play this actioncard", OwnBitmap, tx2 + 50, 280, False, False, 40, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), tx2 + 50, 280, 105, 40, 1)
            Else
                Me.info2id = Me.AddSubPart(New TextButtonPartClass("PLAY CARD", 105, "You dont have the PP to play this card.", OwnBitmap, tx2 + 50, 280, True, False, 40, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0), tx2 + 50, 280, 105, 40, 1)
            End If
        Else
            If hovernr > -1 Then
                infodetail = hovernr
                t = game.Data.RegimeObj(game.Data.Turn).ActionCard(hovernr)
                Dim tempbitmap As Bitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.Turn, t, -1, 1, False, 0)
                DrawMod.DrawSimple(g, tempbitmap, tx2 + 10, 10)
                If game.Data.ActionCardObj(t).MouseOver.Length > 0 Then
                    Me.AddMouse(New Rectangle(tx2 + 10, 10, 190, 266), "REGIMECARD", game.Data.ActionCardObj(t).MouseOver, -1, -1)
                End If
            End If
        End If
        ' The short feedback banner is repeated on the large card in the panel, rotated -16.5
        ' degrees.
        If infodetail > -1 Then
            If cardFeedbackShort(infodetail).Length > 0 Then
                Dim feedback As String = cardFeedbackShort(infodetail)
                Dim useColor As Color = cardFeedbackColor(infodetail)
                If useColor.A > 0 Then
                    Dim ds As Integer = -60
                    c = tx2 + 10
                    r = 10
                    DrawMod.DrawFilledPolygon(g, c, r + 150 + ds, c, r + 200 + ds, c + 184, r + 150 + ds, c + 184, r + 100 + ds, useColor.R, useColor.G, useColor.B, useColor.A)

                    Dim sz As SizeF
                    sz = g.MeasureString(feedback, game.BradatroFont1)
                    Dim tx3 As Integer = c + (184 \ 2)
                    Dim ty3 As Integer = r + 153 + ds
                    g.TranslateTransform(tx3, ty3)
                    g.RotateTransform(-16.5)
                    g.TranslateTransform(-tx3, -ty3)
                    sz = g.MeasureString(feedback, game.BradatroFont1)
                    DrawMod.DrawTextColouredConsole(g, feedback, game.BradatroFont1, tx3 - (sz.Width / 2), ty3 - (sz.Height / 2), Color.WhiteSmoke)
                    g.ResetTransform()
                End If
            End If
        End If
        ' Frames the detail panel against the saved background copy.
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, tx2, 0, 201, 336, -1, -1)

    End Sub

    ''' <summary>
    ''' Sub-part buttons are checked first, in order, and the first with a description wins, so the
    ''' play button's text shows instead of the card region beneath it.
    ''' </summary>
    Public Overrides Sub HandleToolTip(x As Integer, y As Integer)
        Dim i As Integer

        'given functionality to sub part buttons so users dont mistaken it for regime cards and vice versa.
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        If SubPartList(i).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(i).Descript
                            Return
                        End If
                    End If
                End If
            Next
        End If
        ' Regions are scanned from the last added back, so regions drawn later take priority;
        ' TipButton is set only for regions whose code is above -1.
        For i = MouseCounter To 0 Step -1
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    If MouseData(i) > -1 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)
                    Exit For
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Tracks the card under the pointer, scanning regions newest first. Only a change of hovered
    ''' card triggers dostuff and a redraw flag, so moving inside one card does no work. Leaving all
    ''' card regions resets hovernr to -1 once.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass

        Dim returnvalue As New WindowReturnClass
        returnvalue = MyBase.HandleMouseMove(x, y)

        Dim i As Integer
        Dim found As Boolean = False
        For i = MouseCounter To 0 Step -1
            ' Only positive codes are considered, so preview regions with code -1 are ignored.
            If MouseData(i) > Nothing Then
                If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                    If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                        ' Card codes run from 100 to 200 + ActionCardCounter; with a counter of 5,
                        ' codes 100 to 205 count as cards.
                        If MouseData(i) >= 100 And MouseData(i) <= 100 + game.Data.RegimeObj(game.Data.Turn).ActionCardCounter + 100 Then
                            If hovernr = MouseData(i) - 100 Then
                                found = True
                                Exit For
                            End If
                            found = True
                            hovernr = MouseData(i) - 100
                            dostuff()
                            returnvalue.SetFlag(True)
                            Exit For
                        End If
                    End If
                End If
            End If
        Next
        If found = False And hovernr > -1 Then
            hovernr = -1
            dostuff()
            returnvalue.SetFlag(True)
        End If
        Return returnvalue


    End Function


    ''' <summary>
    ''' Set as MyDelegate whenever a play hands off to a popup. It reruns Calculations before
    ''' DoRefresh because the play can change the hand and its targets.
    ''' </summary>
    Public Sub PopUpRefresh()

        Calculations()
        DoRefresh()
    End Sub

    ''' <summary>
    ''' Card, category and close regions are checked first, newest first, and each returns at once.
    ''' Clicks elsewhere in the window body are kept from reaching the window below. The PLAY CARD
    ''' button is handled last: it runs the pre-event checks, any selection popup, the play itself,
    ''' and cleanup of production lines.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass

        Dim returnvalue As New WindowReturnClass
        Dim popupbox As Integer

        Dim i As Integer
        Dim r As Integer


        For r = MouseCounter To 0 Step -1
            If MouseData(r) > Nothing Then
                If x > MouseRect(r).X And x < MouseRect(r).X + MouseRect(r).Width Then
                    If y > MouseRect(r).Y And y < MouseRect(r).Y + MouseRect(r).Height Then


                        If MouseData(r) >= 100 And MouseData(r) <= 100 + game.Data.RegimeObj(game.Data.Turn).ActionCardCounter + 100 Then
                            ' Clicking the card already in close-up closes it.
                            If MouseData(r) - 100 = detailnr Then
                                detailnr = -1
                                dostuff()
                                returnvalue.SetFlag(True)
                                Return returnvalue
                            Else
                                detailnr = MouseData(r) - 100
                                dostuff()
                                returnvalue.SetFlag(True)
                                Return returnvalue
                            End If
                        ElseIf MouseData(r) > 1000 Then
                            detailnr = -1
                            currentCat = MouseData(r) - 1000
                            allowAutoCardSelect = True
                            dostuff()
                            returnvalue.SetFlag(True)
                            Return returnvalue
                        Else
                            Select Case MouseData(r)
                                ' Resets SetViewMode2 and returns the command pairs that close
                                ' this tab.
                                Case 999
                                    game.EditObj.SetViewMode2 = 0
                                    returnvalue.AddCommand(1, 9)
                                    returnvalue.AddCommand(7, 12)
                                    returnvalue.AddCommand(4, 67)
                                    returnvalue.SetFlag(True)
                                    Return returnvalue
                            End Select

                        End If

                    End If
                End If
            End If
        Next
        ' Inside the 8-pixel side margins and above the bottom 24 pixels, the click is marked as
        ' used even though nothing here was hit.
        If x > 8 And x < w - 8 Then
            If y < h - 24 Then
                returnvalue.NoMouseClickBelow = True
            End If
        End If

        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then

                        Select Case SubPartID(i)

                            ' Matches the live PLAY CARD button, which dostuff adds only while
                            ' detailnr is above -1.
                            Case Info1Id
                                ' The card id is saved so DoRefresh can tell afterwards whether
                                ' this slot now holds a different card.
                                lastActualCard = game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)
                                Dim cardID As Integer
                                cardID = game.Data.RegimeObj(game.Data.Turn).ActionCard(detailnr)
                                game.EditObj.SkippedPreSelectPopup = False
                                ' The pre-event runs again, with the temp matrices saved and
                                ' restored as in Calculations. If CardSelectHexTestPossible finds
                                ' a hex, EditObj gets the card's slot and value and a selection
                                ' popup is requested with PopUpRefresh as callback. Otherwise
                                ' SkippedPreSelectPopup is set and the card is played directly
                                ' below.
                                If game.Data.ActionCardObj(cardID).AreaSlot > -1 Then
                                    'Handle AreaSlot
                                    If game.EditObj.AreaX = -1 Then

                                        game.FormRef.Cursor = Cursors.WaitCursor
                                        game.EditObj.DoCardSlot = detailnr
                                        Dim t_tempvalue As MapMatrix2 = game.EditObj.TempValue(0).Clone
                                        Dim t_temporigin As MapMatrix2Coordinate = game.EditObj.TempCameFrom(0).Clone
                                        Dim t_temporiginmap As MapMatrix2 = game.EditObj.TempValueSpecial(0).Clone
                                        Dim t_temporiginmap2 As MapMatrix2 = game.EditObj.TempValueSpecial2(0).Clone
                                        Dim t_tempvalue2 As MapMatrix2 = game.EditObj.TempValue2(0).Clone
                                        Dim t_tempattack As MapMatrix2Plus6 = game.EditObj.TempAttack(0).Clone

                                        game.ProcessingObj.PlayCardPreEvent(game.Data.Turn, detailnr)
                                        game.EditObj.TempValue(0) = t_tempvalue
                                        game.EditObj.TempCameFrom(0) = t_temporigin
                                        game.EditObj.TempValueSpecial(0) = t_temporiginmap
                                        game.EditObj.TempValueSpecial2(0) = t_temporiginmap2
                                        game.EditObj.TempValue2(0) = t_tempvalue2
                                        game.EditObj.TempAttack(0) = t_tempattack


                                        If game.HandyFunctionsObj.CardSelectHexTestPossible(cardID, game.Data.ActionCardObj(cardID).AreaSlot, game.Data.ActionCardObj(cardID).AreaValue) = True Then
                                            game.FormRef.Cursor = Cursors.Default
                                            game.EditObj.DoCardSlot = detailnr
                                            game.EditObj.HandCard = -1
                                            game.EditObj.AreaSlot = -1
                                            game.EditObj.AreaValue = -1
                                            game.EditObj.AreaX = -1
                                            game.EditObj.AreaY = -1
                                            game.EditObj.AreaMap = -1

                                            game.EditObj.AreaSlot = game.Data.ActionCardObj(cardID).AreaSlot
                                            game.EditObj.AreaValue = game.Data.ActionCardObj(cardID).AreaValue
                                            game.EditObj.PopupValue = 1
                                            returnvalue.AddCommand(5, 14)
                                            game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                            returnvalue.SetFlag(True)
                                            Return returnvalue
                                        End If

                                        game.EditObj.SkippedPreSelectPopup = True
                                    Else
                                        ' AreaX must still be -1, as every dostuff leaves it; any
                                        ' other value aborts with a message box.
                                        MsgBox("Error. Cant have selected an Area X,Y already.")
                                        returnvalue.SetFlag(True)
                                        Return returnvalue
                                    End If
                                ElseIf game.Data.ActionCardObj(cardID).UnitSelect = True Then
                                    Dim t_tempvalue As MapMatrix2 = game.EditObj.TempValue(0).Clone
                                    Dim t_temporigin As MapMatrix2Coordinate = game.EditObj.TempCameFrom(0).Clone
                                    Dim t_temporiginmap As MapMatrix2 = game.EditObj.TempValueSpecial(0).Clone
                                    Dim t_temporiginmap2 As MapMatrix2 = game.EditObj.TempValueSpecial2(0).Clone
                                    Dim t_tempvalue2 As MapMatrix2 = game.EditObj.TempValue2(0).Clone
                                    Dim t_tempattack As MapMatrix2Plus6 = game.EditObj.TempAttack(0).Clone

                                    game.ProcessingObj.PlayCardPreEvent(game.Data.Turn, detailnr)
                                    game.EditObj.TempValue(0) = t_tempvalue
                                    game.EditObj.TempCameFrom(0) = t_temporigin
                                    game.EditObj.TempValueSpecial(0) = t_temporiginmap
                                    game.EditObj.TempValueSpecial2(0) = t_temporiginmap2
                                    game.EditObj.TempValue2(0) = t_tempvalue2
                                    game.EditObj.TempAttack(0) = t_tempattack
                                    If game.HandyFunctionsObj.CardSelectUnitTestPossible(cardID) = True Then
                                        game.EditObj.DoCardSlot = detailnr
                                        game.EditObj.HandCard = -1
                                        game.EditObj.AreaSlot = -1
                                        game.EditObj.AreaValue = -1
                                        game.EditObj.AreaX = -1
                                        game.EditObj.AreaY = -1
                                        game.EditObj.AreaMap = -1

                                        game.EditObj.PopupValue = 3
                                        returnvalue.AddCommand(5, 14)
                                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                        returnvalue.SetFlag(True)
                                        Return returnvalue
                                    End If
                                    game.EditObj.SkippedPreSelectPopup = True
                                End If
                                ' When RuleVar(408) is positive, the card is played at once and
                                ' its result shown through a popup. DoCardSlot is set only for the
                                ' duration of PlayCard.
                                If game.Data.RuleVar(408) > Nothing Then

                                    game.EditObj.DoCardSlot = detailnr
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    game.ProcessingObj.PlayCard(game.Data.Turn, detailnr, False)
                                    game.EditObj.DoCardSlot = -1
                                    returnvalue.SetFlag(True)
                                    game.EditObj.PopupValue = 21
                                    returnvalue.AddCommand(5, 14)
                                    returnvalue.SetFlag(True)
                                    Return returnvalue
                                End If
                                ' The message count before playing lets the code detect messages
                                ' the card adds.
                                popupbox = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                game.ProcessingObj.PlayCard(game.Data.Turn, detailnr, False)
                                game.EditObj.HandCard = -1
                                game.EditObj.DoCardSlot = -1
                                If game.Data.RuleVar(701) > Nothing And game.Data.Product >= 6 Then
                                    game.EditObj.udsReturnFromPopup = True
                                End If

                                ' If the play set DoQuit, game data and edit state are replaced
                                ' with fresh objects and the initial menu is requested; nothing
                                ' else here runs.
                                If game.EditObj.DoQuit = True Then
                                    game.Data = New DataClass(25, 25, False)
                                    game.EditObj.DoQuit = False
                                    game.EditObj = New EditClass(game.AppPath & "editobj.txt")
                                    If game.Data.UseAI = 1 Then game.NewAIObj.LastRegime = -1
                                    game.EditObj.ShowInitialMenu = True
                                    returnvalue.AddCommand(3, 12)
                                    returnvalue.SetFlag(True)
                                    Return returnvalue
                                End If

                                ' A pending LoadGame is loaded only when the card added no
                                ' messages. FormRef is kept around LoadGameNow and set back
                                ' afterwards.
                                If Len(game.Data.LoadGame) > 0 And game.Data.RegimeObj(game.Data.Turn).MessCounter <= popupbox Then

                                    game.FormRef.Cursor = Cursors.WaitCursor
                                    Dim kr As Form = game.FormRef
                                    game.HandyFunctionsObj.LoadGameNow()
                                    game.FormRef = CType(kr, Form1)
                                    game.FormRef.Cursor = Cursors.Default
                                    returnvalue.AddCommand(3, 13)
                                    Return returnvalue
                                End If


                                ' Each of the four production slots at locations of the current
                                ' regime on the selected map is rechecked with CanProduceItem. A
                                ' line that can no longer be produced is cleared: item, remainder
                                ' and percent. r, reused from the mouse loop, counts cleared lines
                                ' for one summary message; the local h hides the height field
                                ' within this case.
                                r = 0
                                Dim h As Integer
                                Dim cr As Integer

                                For h = 0 To game.Data.LocCounter
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(h).X, game.Data.LocObj(h).Y).Regime = game.Data.Turn Then

                                        For cr = 0 To 3
                                            If game.Data.LocObj(h).Production(cr) > -1 Then
                                                If game.HandyFunctionsObj.CanProduceItem(h, game.Data.Turn, game.Data.LocObj(h).Production(cr), -1, False, True).result = False Then
                                                    r += 1
                                                    game.Data.LocObj(h).Production(cr) = -1
                                                    game.Data.LocObj(h).ProdPointRemainder(cr) = 0
                                                    game.Data.LocObj(h).ProdPercent(cr) = 0
                                                End If
                                            End If
                                        Next
                                    End If
                                Next h
                                If r > Nothing Then MsgBox(Str(r) + " production lines have been cancelled due to this action card being played.", , "Decisive Campaigns : Ardennes")
                                ' If the card added messages, the first new one (index popupbox +
                                ' 1) is shown in a popup after the area selection is reset.
                                If game.Data.RegimeObj(game.Data.Turn).MessCounter > popupbox Then
                                    game.EditObj.AreaSlot = -1
                                    game.EditObj.AreaValue = -1
                                    game.EditObj.AreaX = -1
                                    game.EditObj.AreaY = -1
                                    game.EditObj.AreaMap = -1
                                    game.EditObj.PopupValue = 0
                                    game.EditObj.FromMessage = popupbox + 1
                                    returnvalue.AddCommand(5, 14)
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    returnvalue.SetFlag(True)
                                    Return returnvalue
                                End If
                                ' With no new messages, the cache and view are rebuilt here;
                                ' DoRefresh uses lastActualCard to drop the close-up if its slot
                                ' changed.
                                Calculations()
                                DoRefresh()
                                returnvalue.SetFlag(True)
                                Return returnvalue
                        End Select
                        ' A click on any other sub-part returns without calling SetFlag.
                        Return returnvalue
                    End If


                End If
            Next

        End If

        ' Nothing in this window handled the click.
        returnvalue.SetFlag(False)
        Return returnvalue


    End Function


End Class
