''' <summary>
''' Shows a 600x580 map view beside the card being played and lets the player pick a hex whose
''' AreaCode at AreaSlot equals AreaValue, then plays the card there or backs out. The constructor
''' saves the current corner, selection and map. It moves the selection to a matching hex, scrolls
''' toward it, draws the fixed frame and calls ViewMessage. ViewMessage rebuilds the map, minimap
''' and buttons, and runs again after each map or minimap click, so SELECT is only clickable on a
''' matching hex. HandleMouseClick either restores the saved view on Cancel or plays the card, drops
''' production a location can no longer make, and returns a command that depends on new messages and
''' OrderType. handleTimer turns a pending ScrollDir into a HandleKeyPress call or repaints the
''' selected hex with CounterAlpha, and HandleKeyPress moves the corner, bounded on flat maps and
''' wrapped on looping ones.
''' </summary>
Public Class MapSelectWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Subpart ids returned by AddSubPart; okid and cancelid are reset to 0 in ViewMessage so a
    ''' zero okid means the live SELECT button was not added.
    ''' </summary>
    Dim okid As Integer
    Dim cancelid As Integer
    Dim oktextid As Integer
    Dim Pic1Id As Integer
    Dim mapid As Integer
    Dim FromMessage As Integer
    Dim UnitSelected As Integer

    ''' <summary>
    ''' Corner as it stood before the constructor moved it, put back when SELECT plays the card.
    ''' </summary>
    Dim tcx As Integer
    Dim tcy As Integer
    ''' <summary>
    ''' Selection, corner and map as they stood on entry, all restored by Cancel.
    ''' </summary>
    Dim tSelectX As Integer
    Dim tSelectY As Integer
    Dim tSelectMap As Integer
    Dim tCornerX As Integer
    Dim tCornerY As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768, -1, tGame.BACKGROUND2BRADATRO, False, 0, True, "", True, Nothing, -1, -1, False)

        ' The message count at entry is kept here; the OK path later writes a new count into
        ' EditObj.FromMessage when playing the card adds messages.
        FromMessage = tGame.EditObj.FromMessage

        tSelectX = game.SelectX
        tSelectY = game.SelectY
        tCornerX = game.CornerX
        tCornerY = game.CornerY
        tSelectMap = game.EditObj.MapSelected
        ' Scans map 0 for hexes with the wanted area value and keeps the one with the smallest x +
        ' y, but only if that sum is below the entry selection's sum; with entry selection (4,6)
        ' and matches at (2,3) and (1,1), the scan ends on (1,1), while with no match below 10 the
        ' selection stays put.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(x, y).AreaCode(game.EditObj.AreaSlot) = game.EditObj.AreaValue And x + y < game.SelectX + game.SelectY Then
                    game.SelectX = x
                    game.SelectY = y
                End If
            Next
        Next
        tcx = game.CornerX
        tcy = game.CornerY
        ' Puts the chosen hex about five columns and four rows in from the top-left; selecting
        ' (3,2) gives a corner of (-2,-2), which the next two lines clamp to (0,0).
        game.CornerX = game.SelectX - 5
        game.CornerY = game.SelectY - 4
        If 0 > game.CornerX Then game.CornerX = 0
        If 0 > game.CornerY Then game.CornerY = 0

        ' Kept for PlayCardByUnit when a hand card is confirmed.
        UnitSelected = game.EditObj.UnitSelected

        Dim G As Graphics = Graphics.FromImage(OwnBitmap)
        DrawTextVic2(G, "Select a highlighted hex", game.VicFont1, 50, 43, game.VicColor2, game.VicColor2Shade)
        Dim B As Bitmap
        ' A DoCardSlot of -1 means the card shown comes from EditObj.HandCard instead of the turn
        ' regime's ActionCard list.
        If game.EditObj.DoCardSlot > -1 Then
            B = game.CustomBitmapObj.DrawActionCard(game.Data.RegimeObj(game.Data.Turn).ActionCard(game.EditObj.DoCardSlot))
            DrawScaled(G, B, 685, 210, 267, 400)
        Else
            B = game.CustomBitmapObj.DrawActionCard(game.EditObj.HandCard)
            DrawScaled(G, B, 685, 210, 267, 400)
        End If
        ' One-pixel border just outside the map subpart placed at 50,80 with size 600x580.
        DrawRectangle(G, 49, 79, 602, 582, game.GameCol2.R, game.GameCol2.G, game.GameCol2.B, 255)

        If Not IsNothing(G) Then
            G.Dispose()
            G = Nothing
        End If
        ' G is disposed first because ViewMessage draws its subparts through its own calls.
        ViewMessage()

    End Sub

    Public Sub ViewMessage()
        Dim Adjust As Integer
        ' Every subpart is removed before being added again so repeated calls do not stack copies;
        ' only okid and cancelid are zeroed because okid = 0 decides which SELECT button gets
        ' added below.
        If Pic1Id > 0 Then RemoveSubPart(Pic1Id)
        If okid > 0 Then
            RemoveSubPart(okid)
            okid = 0
        End If
        If cancelid > 0 Then
            RemoveSubPart(cancelid)
            cancelid = 0
        End If
        If oktextid > 0 Then RemoveSubPart(oktextid)
        If mapid > 0 Then RemoveSubPart(mapid)
        ' Each rebuild starts with an empty temporary coordinate list.
        game.EditObj.TempCoordList = New CoordList

        Adjust = 40


        mapid = AddSubPart(New MapPartClass(600, 580, game), 50, 80, 600, 580)


        ' The live SELECT button (seventh argument False) is added only when the selected hex on
        ' the selected map carries the wanted area value.
        If game.SelectX > -1 And game.SelectY > -1 Then
            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(game.EditObj.AreaSlot) = game.EditObj.AreaValue Then
                okid = AddSubPart(New TextButtonPartClass("SELECT", 250, "", OwnBitmap, 695, 627, False, False, 50, 13), 695, 627, 250, 50, 1)
            End If
        End If
        If okid = 0 Then
            ' Otherwise a SELECT button with the seventh argument True is added under oktextid,
            ' which HandleMouseClick has no case for, so clicking it does nothing.
            oktextid = AddSubPart(New TextButtonPartClass("SELECT", 250, "", OwnBitmap, 695, 627, True, False, 50, 13), 695, 627, 250, 50, 1)
        End If
        cancelid = AddSubPart(New TextButtonPartClass("Cancel", 200, "", OwnBitmap, 720, 690, False, False, 35, 13), 720, 690, 200, 35, 1)
        Pic1Id = AddSubPart(New MiniMapPartClass(game, True, 200, 150, False, False, 600, 580), 720, 50, 200, 150)

    End Sub

    Public Overrides Function HandleMouseClick(x As Integer, y As Integer, b As Integer) As WindowReturnClass
        Dim Answer As New WindowReturnClass
        If SubPartCounter > -1 Then
            Dim i As Integer
            For i = 0 To SubPartCounter
                ' Hit test uses strict bounds, so a click exactly on a subpart's edge misses it.
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    Select Case SubPartID(i)
                        Case Pic1Id
                            Dim oldx As Integer = game.SelectX
                            Dim oldy As Integer = game.SelectY
                            ' The minimap's own Click handles the jump; the window then rebuilds
                            ' everything through ViewMessage.
                            Dim Changed As Integer = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i))
                            ViewMessage()
                            Answer.SetFlag(True)
                            Return Answer
                        Case mapid
                            Dim oldx As Integer = game.SelectX
                            Dim oldy As Integer = game.SelectY

                            ' ClickMap gets coordinates relative to the map subpart; only an
                            ' on-map result moves the selection.
                            Dim CL As Coordinate = SubPartList(i).ClickMap(x - SubPartX(i), y - SubPartY(i))

                            If CL.onmap = True Then
                                game.SelectX = CL.x
                                game.SelectY = CL.y
                                If oldx > -1 Then
                                    ' The old hex is repainted with alpha 255 so the per-tick
                                    ' CounterAlpha painting in handleTimer does not leave it
                                    ' looking selected.
                                    SubPartList(i).PaintCoordinate(Nothing, oldx, oldy, CL.map, 255)
                                End If
                            End If
                            ' Rebuilding re-runs the area check, so SELECT becomes live or inert
                            ' for the newly picked hex.
                            ViewMessage()
                            Answer.SetFlag(True)
                            Return Answer
                        Case cancelid
                            ' Cancel clears the area and card-slot fields and puts back the entry
                            ' view and map; it leaves HandCard untouched.
                            game.EditObj.AreaX = -1
                            game.EditObj.AreaY = -1
                            game.EditObj.DoCardSlot = -1
                            game.CornerX = tCornerX
                            game.CornerY = tCornerY
                            game.SelectX = tSelectX
                            game.SelectY = tSelectY
                            game.EditObj.AreaSlot = -1
                            game.EditObj.MapSelected = tSelectMap
                            game.EditObj.TempCoordList = New CoordList
                            game.HandyFunctionsObj.RedimTempValue(9999)
                            ' OrderType 23 returns command (5,10) with PopupValue 14; every other
                            ' order type returns (6,0).
                            If game.EditObj.OrderType = 23 Then
                                game.EditObj.PopupValue = 14
                                Answer.AddCommand(5, 10)
                                Answer.SetFlag(True)
                                Return Answer
                            End If
                            Answer.AddCommand(6, 0)
                            Answer.SetFlag(True)
                            Return Answer
                        Case okid
                            ' The chosen hex is copied into AreaX/AreaY before the card is played,
                            ' so the play calls below can read it.
                            game.EditObj.AreaX = game.SelectX
                            game.EditObj.AreaY = game.SelectY
                            ' With neither a card slot nor a hand card set, nothing is played and
                            ' the Return after the If hands back an Answer with no flag set.
                            If game.EditObj.DoCardSlot > -1 Or game.EditObj.HandCard > -1 Then
                                game.CornerX = tcx
                                game.CornerY = tcy

                                ' An AreaX of -1 (no selected hex) clears the card fields and
                                ' leaves by the same two exits as Cancel.
                                If game.EditObj.AreaX = -1 Then
                                    game.EditObj.DoCardSlot = -1
                                    game.EditObj.AreaX = -1
                                    game.EditObj.HandCard = -1
                                    game.EditObj.AreaY = -1
                                    If game.EditObj.OrderType = 23 Then
                                        game.EditObj.PopupValue = 14
                                        Answer.AddCommand(5, 10)
                                        Answer.SetFlag(True)
                                        Return Answer
                                    End If
                                    Answer.AddCommand(6, 0)
                                    Answer.SetFlag(True)
                                    Return Answer
                                Else
                                    ' Message count before playing, compared afterwards to tell
                                    ' whether the card produced new messages.
                                    Dim MCounter As Integer = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                    ' Hand cards are played by the unit captured in the
                                    ' constructor; the two other branches pass DoCardSlot to
                                    ' different PlayCard overloads.
                                    If game.EditObj.HandCard > -1 Then
                                        Dim ok As TryActionCardUnitClass = game.ProcessingObj.PlayCardByUnit(UnitSelected, game.EditObj.HandCard)
                                    ElseIf game.EditObj.OrderType = 23 Or game.EditObj.AreaMap = -1 Then
                                        ' A card from the hand holds its hand slot in DoCardSlot (its
                                        ' caller clears AreaMap); a conquest card holds its id and
                                        ' names its hex in AreaMap.
                                        game.ProcessingObj.PlayCard(game.Data.Turn, game.EditObj.DoCardSlot, False)
                                    Else
                                        game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)
                                    End If
                                    ' Area and hand-card fields are cleared once the card has been
                                    ' played, whichever branch ran.
                                    game.EditObj.AreaX = -1
                                    game.EditObj.AreaSlot = -1
                                    game.EditObj.HandCard = -1

                                    ' When a play leaves LoadGame set, the game is loaded at once
                                    ' and command (3,4) returns without the redraw flag.
                                    If Len(game.Data.LoadGame) > 0 Then
                                        game.FormRef.Cursor = Cursors.WaitCursor
                                        ' FormRef is kept across LoadGameNow and put back, so the
                                        ' cursor reset below reaches the same form.
                                        Dim savefrom As Form1 = game.FormRef
                                        game.HandyFunctionsObj.LoadGameNow()
                                        game.FormRef = savefrom
                                        game.FormRef.Cursor = Cursors.Default
                                        Answer.AddCommand(3, 4)
                                        Return Answer
                                    End If
                                    ' For each location whose hex on the selected map belongs to
                                    ' the turn regime, each of its four production slots is
                                    ' checked again now that the card has taken effect.
                                    For z = 0 To game.Data.LocCounter
                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(z).X, game.Data.LocObj(z).Y).Regime = game.Data.Turn Then
                                            'check if the location can still produce its items
                                            For i2 = 0 To 3
                                                If game.Data.LocObj(z).Production(i2) > -1 Then
                                                    Dim CC As CanProduceItemClass = game.HandyFunctionsObj.CanProduceItem(z, game.Data.Turn, game.Data.LocObj(z).Production(i2))
                                                    ' A slot whose item CanProduceItem rejects is
                                                    ' emptied, with its leftover points and percent set
                                                    ' to 0, so no partial progress carries into a later
                                                    ' item.
                                                    If CC.result = False Then
                                                        Dim Counter As Integer = 0
                                                        Counter += 1
                                                        game.Data.LocObj(z).Production(i2) = -1
                                                        game.Data.LocObj(z).ProdPointRemainder(i2) = 0
                                                        game.Data.LocObj(z).ProdPercent(i2) = 0
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next
                                    ' New messages take priority: FromMessage moves to the new
                                    ' count, PopupValue 0 is set and command (5,10) is returned.
                                    If game.Data.RegimeObj(game.Data.Turn).MessCounter > MCounter Then
                                        game.EditObj.PopupValue = 0
                                        game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                        Answer.AddCommand(5, 10)
                                        Answer.SetFlag(True)
                                        Return Answer
                                    Else
                                        If game.EditObj.OrderType = 23 Then
                                            game.EditObj.PopupValue = 14
                                            Answer.AddCommand(5, 10)
                                            Answer.SetFlag(True)
                                            Return Answer
                                        End If
                                        Answer.AddCommand(6, 0)
                                        Answer.SetFlag(True)
                                        ' DoCardSlot is reset only on this exit; the message and
                                        ' OrderType 23 exits return with it unchanged.
                                        game.EditObj.DoCardSlot = -1
                                        Return Answer
                                    End If
                                End If
                            End If
                            Return Answer
                    End Select
                End If
            Next
            Answer.SetFlag(False)
            Return Answer
        Else
            Answer.SetFlag(False)
            Return Answer
        End If
    End Function

    Public Overrides Function handleTimer() As WindowReturnClass
        Dim Answer As New WindowReturnClass

        ' Nothing is done while the form is minimised, and the Answer goes back unflagged.
        If game.FormRef.WindowState = FormWindowState.Minimized Then Return Answer
        ' ScrollDir 1 to 4 becomes one key press each (up 38, right 39, down 40, left 37) and is
        ' reset to 0, so each tick scrolls at most one step.
        If game.EditObj.ScrollDir = 1 Then
            game.EditObj.ScrollDir = 0
            Answer = HandleKeyPress(38, False)
            Return Answer
        ElseIf game.EditObj.ScrollDir = 2 Then
            game.EditObj.ScrollDir = 0
            Answer = HandleKeyPress(39, False)
            Return Answer
        ElseIf game.EditObj.ScrollDir = 3 Then
            game.EditObj.ScrollDir = 0
            Answer = HandleKeyPress(40, False)
            Return Answer
        ElseIf game.EditObj.ScrollDir = 4 Then
            game.EditObj.ScrollDir = 0
            Answer = HandleKeyPress(37, False)
            Return Answer
        ElseIf game.Data.Round > 0 Then
            ' With no scroll pending and Round above 0, the selected hex is repainted each tick at
            ' the current CounterAlpha and only the map subpart is recopied.
            SubPartList(SubpartNr(mapid)).PaintCoordinate(Nothing, game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.CounterAlpha)
            PaintCurrentBitmap(mapid)
            Answer.SetFlag(True)
            Return Answer
        Else
            Answer.SetFlag(False)
            Return Answer
        End If
    End Function

    Public Overrides Function HandleKeyPress(nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim Answer As New WindowReturnClass
        Dim Redraw As Boolean = False

        Dim OldCornerX As Integer = game.CornerX
        Dim OldCornerY As Integer = game.CornerY

        ' Right and down always step by one here; the visible-area check further down undoes a
        ' step that would show past the map edge.
        If nr = 39 Then
            game.CornerX = game.CornerX + 1
            Redraw = True
        End If
        ' Left is allowed past column 0 only on a looping map; on a flat map the corner is clamped
        ' back to 0.
        If nr = 37 And (game.CornerX > 0 Or game.Data.MapObj(game.EditObj.MapSelected).MapLoop = True) Then
            game.CornerX = game.CornerX - 1
            If 0 > game.CornerX And game.Data.MapObj(game.EditObj.MapSelected).MapLoop = False Then game.CornerX = 0
            Redraw = True
        End If

        If nr = 40 Then ' down
            game.CornerY = game.CornerY + 1
            Redraw = True
        End If
        ' Up needs CornerY above 0, so the row never goes negative.
        If nr = 38 And game.CornerY > 0 Then
            game.CornerY = game.CornerY - 1
            If game.CornerY < 0 Then game.CornerY = 0
            Redraw = True
        End If

        ' Vertical space taken by other screen parts; Round 0 reserves 100 more pixels, leaving
        ' fewer rows.
        Dim BSY As Integer = 230

        If game.Data.Round = 0 Then
            BSY = BSY + 100
        End If
        ' Columns and rows that fit at the current zoom: a 1024x768 bitmap at Zoom 0 with Round
        ' above 0 gives Int(774 / 53) = 14 columns and Int(538 / 48) = 11 rows.
        Dim Showx As Integer = Int((OwnBitmap.Width - 250) / (53 * (game.EditObj.Zoom + 1)))
        Dim Showy As Integer = Int((OwnBitmap.Height - BSY) / (48 * (game.EditObj.Zoom + 1)))

        ' Columns and rows from the corner to the far edge; with MapWidth 19 and Showx 14, a
        ' corner of 6 leaves 14 and is kept, but 7 leaves 13 and the corner reverts.
        Dim WSX As Integer = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - game.CornerX + 1
        Dim WSY As Integer = game.Data.MapObj(game.EditObj.MapSelected).MapHeight - game.CornerY + 1
        If Showx > WSX And game.Data.MapObj(game.EditObj.MapSelected).MapLoop = False Then
            Redraw = True
            game.CornerX = OldCornerX
        End If
        ' Looping maps wrap the corner: with MapWidth 49, -1 becomes 49 + (-1) + 1 = 49, and 50
        ' becomes 50 - 50 = 0.
        If game.Data.MapObj(game.EditObj.MapSelected).MapLoop = True And 0 > game.CornerX Then
            game.CornerX = game.Data.MapObj(game.EditObj.MapSelected).MapWidth + game.CornerX + 1
        End If
        If game.Data.MapObj(game.EditObj.MapSelected).MapLoop = True And game.CornerX > game.Data.MapObj(game.EditObj.MapSelected).MapWidth Then
            game.CornerX = game.CornerX - (game.Data.MapObj(game.EditObj.MapSelected).MapWidth + 1)
        End If

        ' Rows are bounded the same way, with no wrap.
        If Showy > WSY Then
            Redraw = True
            game.CornerY = OldCornerY
        End If

        ' A key that ended with the corner unchanged, such as one undone by the edge checks, skips
        ' the repaint and returns an unflagged Answer.
        If game.CornerX = OldCornerX And game.CornerY = OldCornerY Then Redraw = False

        If Redraw = True Then
            ' The map subpart shifts its drawn content opposite to the corner move before the
            ' window recopies it.
            If nr = 39 Then SubPartList(SubpartNr(mapid)).ShiftLeft()
            If nr = 37 Then SubPartList(SubpartNr(mapid)).ShiftRight()
            If nr = 40 Then SubPartList(SubpartNr(mapid)).ShiftUp()
            If nr = 38 Then SubPartList(SubpartNr(mapid)).ShiftDown()
            PaintCurrentBitmap(mapid)
            Answer.SetFlag(True)
            Return Answer
        Else
            Return Answer
        End If

    End Function

End Class
