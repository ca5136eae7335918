''' <summary>
''' Shows the attack-preparation window for the hex at the current selection and lets the player
''' choose which of their units attack it, either as a regular attack from adjacent hexes or as a
''' ranged attack. Setup builds the eligible-unit list EL and trims the shared attacker list
''' (game.EditObj.TempUnitList) to it. View then redraws everything from EL, the attacker list and
''' the target hex. View also starts a background thread running Go, which computes combat preview
''' statistics into preview; handleTimer redraws once that thread reports it is finished. The
''' oddsThreadBlock flag guards preview between the thread and View, and BreakOff must stop the
''' thread before the attacker list is changed or the window closes. Key and click handlers toggle
''' attackers, switch order type, or close the window after restoring the edit state saved in the
''' constructor.
''' </summary>
Public Class CombatSelectWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Ids of the sub-part buttons created by View; 0 means no such button exists, so View removes
    ''' only the ones that are non-zero before recreating them.
    ''' </summary>
    Dim okid, cancelid, switchId, oktextid, ok1id, ok2id, ok3id, ok4id, mapButId As Integer
    Dim UL, DL As UnitList
    ''' <summary>
    ''' Selection state captured in the constructor so Cancel can put the map selection back.
    ''' </summary>
    Dim oldUnitSelected, oldSelectx, oldSelecty As Integer
    ''' <summary>
    ''' HideUnit and SpreadUnit values from before the window opened; every exit path writes them
    ''' back.
    ''' </summary>
    Dim oldMode1 As Integer
    Dim oldMode2 As Boolean
    Dim oldTempCoordList, oldTempCoordLastMoveList As CoordList

    Dim rlistobj, rlist2obj As ListClass
    Dim rlistid, rlist2id As Integer

    ''' <summary>
    ''' Background thread that runs Go; View creates it and handleTimer or BreakOff joins it.
    ''' </summary>
    Dim oddsThread As System.Threading.Thread
    ''' <summary>
    ''' Acts as a busy flag around preview: whoever sets it to True (through TakeOddsBlock or
    ''' BreakOff) owns preview until it resets it to False.
    ''' </summary>
    Public oddsThreadBlock As Boolean

    ''' <summary>
    ''' Only serialises the test-and-set in TakeOddsBlock; the flag is cleared elsewhere without
    ''' taking this lock.
    ''' </summary>
    Private oddsBlockLock As New Object

    ''' <summary>
    ''' Spins until it can switch oddsThreadBlock from False to True inside the lock, so the
    ''' background thread and View never both handle preview at once.
    ''' </summary>
    Private Sub TakeOddsBlock()
        Do
            SyncLock oddsBlockLock
                If Not oddsThreadBlock Then
                    oddsThreadBlock = True
                    Return
                End If
            End SyncLock
            ' Sleeps outside the lock so the current holder can clear the flag meanwhile.
            System.Threading.Thread.Sleep(1)
        Loop
    End Sub

    ''' <summary>
    ''' Preview rows shown by View; Go replaces this reference only while holding the block.
    ''' </summary>
    Public preview As SimpleStringList
    ''' <summary>
    ''' Result of the background computation before it is cloned into preview.
    ''' </summary>
    Public previewTemp As SimpleStringList

#Region "subclasses"

#End Region

    ''' <summary>
    ''' Saves the current edit state, resets the odds flags, builds the eligible list and draws the
    ''' window for the first time.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1280, 768, 8)
        oldMode1 = game.EditObj.HideUnit
        oldMode2 = game.EditObj.SpreadUnit
        ' Forces SpreadUnit on while the window is open; the old value is kept in oldMode2.
        game.EditObj.SpreadUnit = True
        oldUnitSelected = game.EditObj.UnitSelected
        oldSelectx = game.SelectX
        oldSelecty = game.SelectY
        ' When udsUnitOrderMode is below 1 the target hex is taken from OrderX/OrderY instead of
        ' the existing selection.
        If game.EditObj.udsUnitOrderMode < 1 Then
            game.SelectX = game.EditObj.OrderX
            game.SelectY = game.EditObj.OrderY
        End If
        oldTempCoordList = game.EditObj.TempCoordList
        oldTempCoordLastMoveList = game.EditObj.TempCoordListLastMove

        preview = New SimpleStringList
        ' Clearing OddsCalcStarted lets the first View call start a preview thread.
        game.EditObj.OddsCalcFinished = False
        game.EditObj.OddsCalcStarted = False

        ' Setup has to run before View, because View reads EL and the trimmed TempUnitList.
        Setup()

        View()

    End Sub

    ''' <summary>
    ''' Units that may take part in the current attack, rebuilt by each Setup call; for regular
    ''' attacks its data field holds the value returned by CanDoLandAttack2, for ranged attacks it
    ''' is -1.
    ''' </summary>
    Dim EL As UnitList

    ''' <summary>
    ''' Rebuilds EL for the current order type, marks each eligible unit with tempCanAttack, drops
    ''' attackers that are no longer eligible, and publishes EL as TempPossibleUnitList.
    ''' </summary>
    Public Sub Setup()
        'construct the eligible list in EL !
        EL = New UnitList
        Dim u, u2, x2, y2, startX, startY, bx, by, i, i2, r, c As Integer
        Dim currentHex, nextHex As Coordinate
        Dim b1, b2, moveOK As Boolean
        Dim distance, mdist, mr2 As Integer
        Dim pt, tot As Integer
        Dim tempOR As OrderResult

        ' Clears tempCanAttack on every unit first, so the flag ends up True only for units added
        ' to EL in this call.
        For i2 = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i2).tempCanAttack = False
        Next i2


        currentHex.x = game.SelectX
        currentHex.y = game.SelectY

        ' Regular attack: a candidate must stand in one of the six neighbour hexes, pass the power
        ' threshold at rule index 307, and get an OK result from CanDoLandAttack2 against the
        ' target hex.
        If game.EditObj.OrderType = 2 Then
            'set up the possible-list
            For i = 1 To 6
                nextHex = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, i)
                If nextHex.onmap Then

                    For u = 0 To game.Data.MapObj(0).HexObj(nextHex.x, nextHex.y).UnitCounter
                        u2 = game.Data.MapObj(0).HexObj(nextHex.x, nextHex.y).UnitList(u)


                        If game.Data.RuleVar(307) <= game.HandyFunctionsObj.GetPowerPtsAbsolute(u2, False, True) Then 'enough power to enter defenders hex...
                            tempOR = game.HandyFunctionsObj.CanDoLandAttack2(u2, currentHex)
                            If tempOR.OK Then
                                ' tempOR.Data is stored as the list data; View later shows values
                                ' from 1 to 99 as a partial-attack percentage.
                                EL.add(u2, tempOR.Data, -1, -1)
                                game.Data.UnitObj(u2).tempCanAttack = True
                            End If
                        End If

                    Next u

                End If
            Next i
        End If

        ' Ranged attack: scans a 33 by 33 box of hexes around the target (16 on each side) for
        ' own-regime hexes that hold units.
        If game.EditObj.OrderType = 11 Then
            '...loop all targets, inc those too far away...
            startX = currentHex.x
            startY = currentHex.y
            For bx = startX - 16 To startX + 16
                For by = startY - 16 To startY + 16
                    b1 = False : b2 = False
                    x2 = bx : y2 = by
                    ' The x coordinate wraps around the map edge: with MapWidth 99 (columns 0 to
                    ' 99), bx = 102 becomes 2 and bx = -3 becomes 99 - 2 = 97; y is not wrapped,
                    ' so rows off the map are skipped by the next test.
                    If x2 > game.Data.MapObj(0).MapWidth Then x2 = x2 - (game.Data.MapObj(0).MapWidth + 1)
                    If x2 < 0 Then x2 = game.Data.MapObj(0).MapWidth - (Math.Abs(x2) - 1)
                    If x2 >= 0 And y2 >= 0 And x2 <= game.Data.MapObj(0).MapWidth And y2 <= game.Data.MapObj(0).MapHeight Then
                        'x ladder with rows...
                        If game.Data.MapObj(0).HexObj(x2, y2).Regime = game.Data.Turn And game.Data.MapObj(0).HexObj(x2, y2).UnitCounter > -1 Then
                            For i = 0 To game.Data.MapObj(0).HexObj(x2, y2).UnitCounter
                                u = game.Data.MapObj(0).HexObj(x2, y2).UnitList(i)
                                If InStr(game.Data.UnitObj(u).Name.ToLower, "stug") > 0 Then
                                    u = u
                                End If
                                ' A unit qualifies only if it belongs to the player whose turn it
                                ' is, has PreDef -1 and is not already in EL, which also stops
                                ' duplicates across overlapping scans.
                                If game.Data.UnitObj(u).Regime = game.Data.Turn And game.Data.UnitObj(u).PreDef = -1 And EL.CheckIfPresent(u) = False Then
                                    ' A unit also needs a lowest AP of at least 10 to be
                                    ' considered.
                                    If game.HandyFunctionsObj.GetLowestAp(u, False) >= 10 Then
                                        distance = game.HandyFunctionsObj.Distance(startX, startY, 0, x2, y2, 0, 9)
                                        mdist = game.HandyFunctionsObj.GetMaxArtRange(u, 0)
                                        ' The direct-fire range counts only if the target hex is
                                        ' visible in the line-of-sight map computed from the
                                        ' unit's own position with that range; otherwise mr2 drops
                                        ' to 0.
                                        mr2 = game.HandyFunctionsObj.GetMaxDirectRange(u, 0)
                                        If mr2 > 0 Then
                                            game.HandyFunctionsObj.SetTempLos(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, mr2, False, True)
                                            If game.EditObj.TempLos(0).Value(startX, startY) <= 0 Then mr2 = 0
                                        End If
                                        ' The reach is the larger of artillery and usable direct
                                        ' range; e.g. artillery range 3 with direct range 2 still
                                        ' reaches a target at distance 3.
                                        mdist = Math.Max(mdist, mr2)
                                        If distance <= mdist Then
                                            'eligible !
                                            EL.add(u, -1, -1, -1)
                                            game.Data.UnitObj(u).tempCanAttack = True
                                        End If
                                    End If
                                End If
                            Next i
                        End If
                    End If
                Next by
            Next bx
        End If


        'cut the temp-list...
        For i = game.EditObj.TempUnitList.counter To 0 Step -1
            ' Walks the attacker list backwards because remove shifts the later entries down;
            ' attackers chosen earlier that are no longer eligible under the current order type
            ' are dropped.
            If game.Data.UnitObj(game.EditObj.TempUnitList.unr(i)).tempCanAttack = False Then
                game.EditObj.TempUnitList.remove(game.EditObj.TempUnitList.unr(i))
            End If
        Next i

        ' Other code (the Map button flow) reads the eligible units through TempPossibleUnitList.
        game.EditObj.TempPossibleUnitList = EL

    End Sub

    ''' <summary>
    ''' Calls the base handler first, then lets a sub-part with a non-empty description override the
    ''' tooltip; otherwise the first mouse region under the cursor supplies title and text.
    ''' </summary>
    Public Overrides Sub HandleToolTip(x As Integer, y As Integer)
        MyBase.HandleToolTip(x, y)
        Dim i As Integer
        Dim i2 As Integer

        ' Sub-part descriptions are checked first and end the method at the first hit, so buttons
        ' take priority over unit and preview regions.
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                    If SubPartList(i).Descript > "" Then
                        game.EditObj.TipButton = True
                        game.EditObj.TipTitle = ""
                        game.EditObj.TipText = SubPartList(i).Descript
                        Exit Sub
                    End If
                End If
            Next i
        End If

        For i2 = 0 To MouseCounter
            If x > MouseRect(i2).X And x < MouseRect(i2).X + MouseRect(i2).Width And y > MouseRect(i2).Y And y < MouseRect(i2).Y + MouseRect(i2).Height Then
                ' The tip is marked as a button tip only for regions whose data is positive, i.e.
                ' the unit regions with their 10000-based ids.
                If MouseData(i2) > 0 Then game.EditObj.TipButton = True
                game.EditObj.TipTitle = MouseTitle(i2)
                game.EditObj.TipText = MouseText(i2)
                Exit For
            End If
        Next i2
    End Sub

    ''' <summary>
    ''' Polls for the end of the background odds computation; once finished it joins the thread,
    ''' clears the finished flag and redraws without starting a new calculation.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        Dim returnValue As New WindowReturnClass

        If game.EditObj.OddsCalcFinished Then
            oddsThread.Join()
            oddsThread.Abort()
            game.EditObj.OddsCalcFinished = False
            ' Passing False keeps View from launching another preview thread, which would
            ' otherwise loop forever.
            View(False)
            returnValue.SetFlag(True)
            Return returnValue
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Runs on oddsThread: computes preview statistics for the target hex without holding the
    ''' block, then takes the block only to swap in a clone and set the finished flags.
    ''' </summary>
    Public Sub Go()
        ' The slow calculation runs before TakeOddsBlock, so View can keep drawing the old preview
        ' while it runs.
        previewTemp = game.HandyFunctionsObj.CombatPreviewStats(game.SelectX, game.SelectY)
        TakeOddsBlock()
        preview = previewTemp.Clone()
        DrawMod.TGame.EditObj.OddsCalcFinished = True
        DrawMod.TGame.EditObj.OddsCalcStarted = False
        ' Releasing the block last means View cannot read preview between the swap and the flag
        ' updates.
        oddsThreadBlock = False

    End Sub

    ''' <summary>
    ''' Stops any running preview computation and resets the odds flags; every path that changes the
    ''' attacker list or leaves the window calls this first.
    ''' </summary>
    Public Sub BreakOff()
        ' Waits until no one holds the block, so the thread is not interrupted in the middle of
        ' swapping preview.
        Do While oddsThreadBlock
            System.Threading.Thread.Sleep(1)
        Loop
        If game.EditObj.OddsCalcStarted Then
            Try
                oddsThread.Abort()
            Catch ex As Exception

            End Try

        End If
        ' Holds the block while joining, so a thread that is still running cannot take it and
        ' change preview meanwhile.
        oddsThreadBlock = True

        oddsThread.Join()

        ' With both flags cleared, the next View call with restartPreview True starts a fresh
        ' calculation.
        DrawMod.TGame.EditObj.OddsCalcFinished = False
        DrawMod.TGame.EditObj.OddsCalcStarted = False
        oddsThreadBlock = False
    End Sub


    ''' <summary>
    ''' Redraws the whole window into OwnBitmap: heading, mini-map of the target and its neighbours,
    ''' enemy, eligible and attacking unit panels, the preview modifiers with an odds summary, a
    ''' combat totals table, and the buttons. With restartPreview True and no calculation running,
    ''' it also starts a new preview thread.
    ''' </summary>
    Public Sub View(Optional ByVal restartPreview As Boolean = True)
        Dim i, x, y, i2, c, r As Integer
        Dim x2, y2 As Integer
        Dim mo As Boolean
        Dim o As Bitmap
        Dim odds As String

        ' Buttons are recreated on each redraw, so the old sub-parts are removed first to avoid
        ' stacking duplicates.
        If cancelid > 0 Then RemoveSubPart(cancelid) : cancelid = 0
        If mapButId > 0 Then RemoveSubPart(mapButId) : mapButId = 0
        If okid > 0 Then RemoveSubPart(okid) : okid = 0
        If ok1id > 0 Then RemoveSubPart(ok1id) : ok1id = 0
        If ok2id > 0 Then RemoveSubPart(ok2id) : ok2id = 0
        If ok3id > 0 Then RemoveSubPart(ok3id) : ok3id = 0
        If ok4id > 0 Then RemoveSubPart(ok4id) : ok4id = 0


        If switchId > 0 Then RemoveSubPart(switchId) : switchId = 0

        ' Mouse regions are cleared too and then re-added as each unit and preview icon is drawn.
        ClearMouse()
        NewBackGroundAndClearAll(1280, 768, 8)

        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.Transparent)


        ' A new preview thread is started only if none is running; the preview drawn below may
        ' still come from the previous calculation until handleTimer redraws.
        If game.EditObj.OddsCalcStarted = False And restartPreview Then
            game.EditObj.OddsCalcStarted = True
            oddsThread = New System.Threading.Thread(AddressOf Go)

            oddsThread.Start()
        End If

        Dim fo As Color

        DrawMod.DrawMessFrame(OwnBitmap, g, 40, 60, 1200, 688, -1)

        DrawMod.DrawBlock(g, 45, 66, 1180, 209, 0, 0, 0, 128)
        DrawMod.DrawBlock(g, 45, 66, 1180, 188, 0, 0, 0, 128)
        DrawMod.DrawBlock(g, 45, 499, 1180, 234, 0, 0, 0, 128)

        'line out defender and attacker windows and put black backgrounds..
        DrawMod.DrawBlock(g, 443, 195, 410, 320, 0, 0, 0, 255)

        DrawMod.DrawBlock(g, 408, 180, 463, 364, 0, 0, 0, 255)

        DrawMod.DrawRectangle(g, 408, 180, 463, 364, 255, 255, 255, 1, 1)


        Dim g2, g3 As Graphics
        Dim defX, defY, nx, ny, tx, ty, hx, hy, r2, c2, mx, my, mnx, mny As Integer
        Dim units As Boolean
        Dim mapID As Integer
        Dim UL As ListClass
        Dim LSP As ListSubPartClass
        Dim startX, startY As Integer
        Dim lsB() As Integer


        Dim bs() As Integer
        Dim seID, facing, seQty, fr, u, a, b, aU, diff, totalRows, uc, sf As Integer
        Dim attPow, defPow, defEv, attEv, attGroup, defGroup, as2, attDiv, defDiv As Integer
        Dim hd As Integer
        Dim col As Color
        Dim sb As Brush
        Dim text As String
        Dim col1, col2 As String
        Dim colv, colv2, hpts, ohits, dhits As Integer
        Dim readOut As String
        Dim textSize As SizeF
        Dim diffD, diffA, attFlat, defFlat As Integer
        Dim ghAttacker, ghDefender, ghLeft1, ghLeft2, ghLeft3, ghLeft4, ghMid As Integer
        Dim aD, dR As Integer
        Dim aName, d1, d2 As String
        Dim mx1, my1 As Integer

        Dim forText As String


        Dim attackerX, attackerY As Integer
        Dim ea As Boolean
        Dim flag As Boolean
        Dim ah As Integer


        Dim artord As Boolean
        Dim listItem As ListSubPartClass
        Dim rowsJustAtt, rowsJustDef, rowsMax As Integer
        Dim STF, DTF As Integer
        Dim tMod As Single
        Dim dontShow As Boolean

        Dim alternative1, alternative2 As Integer

        Dim total, side, dist, totalattFace, defQty As Integer
        Dim totalDefPower, totalDefPop As Integer
        Dim aUU As Coordinate
        Dim onmap As Boolean
        Dim div, span, randu As Single

        Dim forceIcons As Boolean = False

        ' rowsJustAtt counts units in the target hex and rowsJustDef counts eligible units; both
        ' are list counters plus one.
        rowsJustAtt = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter + 1
        rowsJustDef = EL.counter + 1
        rowsMax = Math.Max(rowsJustAtt, rowsJustDef)

        ' Large 76-pixel icons are used when neither count exceeds 8, since the large layout holds
        ' 4 per row in 2 rows; above that, small 37-pixel icons are used.
        If rowsMax > 8 Then forceIcons = False Else forceIcons = True

        'heading..
        textSize = New SizeF
        forText = "???"
        If game.EditObj.OrderType = 2 Then
            forText = "Regular Attack"
        End If
        If game.EditObj.OrderType = 11 Then
            forText = "Ranged Attack"
        End If

        textSize = g.MeasureString(forText, game.BradatroFont1)
        DrawMod.DrawBlock(g, 450, 30, 376, 70, 0, 0, 0, 255)
        DrawMod.DrawRectangle(g, 450, 30, 376, 70, 255, 255, 255, 255, 2)
        DrawMod.DrawTextColouredBradatro(g, forText, game.BradatroFont1, 640 - textSize.Width / 2, 50, Color.White)


        'and mini hexes..
        DrawMod.TGame.EditObj.MapPopupMode = True

        ' Centre of the target hex inside the 400 by 400 buffer; the buffer is drawn at (438,150),
        ' so the hex lands at (574,302) on screen, the origin HandleMouseClick uses for hit tests.
        attackerX = 136 : attackerY = 152

        x2 = attackerX : y2 = attackerY

        Dim buffer As New Bitmap(400, 400, Imaging.PixelFormat.Format32bppPArgb)
        buffer.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g3 = Graphics.FromImage(buffer)
        g3.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        g3.Clear(Color.Transparent)
        g3.CompositingMode = Drawing2D.CompositingMode.SourceOver

        'and original draw of mini-map to tiny2 ...
        Dim tiny2 As New Bitmap(128, 96, Imaging.PixelFormat.Format32bppPArgb)
        tiny2.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        g2 = Graphics.FromImage(tiny2)
        ' Each hex is rendered into the 128 by 96 tiny2 bitmap and then copied into the buffer, so
        ' the same bitmap is reused for all seven hexes.
        game.CustomBitmapObj.DrawHex(game.SelectX, game.SelectY, 0, False, False, False, g2, 0, 0, 0, 1, False, True, True)
        DrawMod.DrawSimple(g3, tiny2, x2, y2)

        For i = 1 To 6
            Dim defHex As Coordinate
            defHex = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, i)
            If defHex.onmap = True Then
                ' Offsets for directions 1 to 6: 96 pixels straight up or down, or 106 across with
                ' 48 up or down; HandleMouseClick repeats exactly these offsets.
                x2 = attackerX : y2 = attackerY
                If i = 1 Then y2 = y2 - 96
                If i = 2 Then x2 = x2 + 106 : y2 = y2 - 48
                If i = 3 Then x2 = x2 + 106 : y2 = y2 + 48
                If i = 4 Then y2 = y2 + 96
                If i = 5 Then x2 = x2 - 106 : y2 = y2 + 48
                If i = 6 Then x2 = x2 - 106 : y2 = y2 - 48

                '...draw minimap to buffer...
                game.CustomBitmapObj.DrawHex(defHex.x, defHex.y, 0, False, False, False, g2, 0, 0, 0, 1, False, True, True)
                '...and copy it over to bitmap
                DrawMod.DrawSimple(g3, tiny2, x2, y2)
            End If
        Next i

        'and copy to bitmapo..
        g.DrawImage(buffer, 438, 150)

        ' The temporary bitmaps and graphics are disposed once the buffer has been copied onto
        ' OwnBitmap.
        buffer.Dispose() : buffer = Nothing
        g3.Dispose() : g3 = Nothing
        tiny2.Dispose() : tiny2 = Nothing
        g2.Dispose() : g2 = Nothing
        ' MapPopupMode is on only while the mini hexes are drawn.
        DrawMod.TGame.EditObj.MapPopupMode = False

        i2 = 0

        x = 842 : y = 534
        ' A selection x of -1 means there is no target hex, so the rest of the window is not
        ' drawn.
        If game.SelectX = -1 Then Exit Sub

        Dim fa As Integer
        Dim sid As Integer = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
        Dim nr As Integer = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
        total = -1

        uc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
        ' At most 16 units of the target hex (indices 0 to 15) are considered; this first pass
        ' only counts the visible ones.
        If uc > 15 Then uc = 15
        For i = 0 To uc
            u = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(i)
            If game.HandyFunctionsObj.CanWeSeeUnit(u, game.Data.Turn) > 0 Then
                total = total + 1
            End If
        Next i

        ' The enemy panel is drawn only if the hex has a landscape type and sprite and at least
        ' one unit is visible to the current player.
        If sid > -1 And nr > -1 And total > -1 Then

            DrawMod.DrawBlock(g, x, y, 371, 212, 0, 0, 0, 255)
            DrawMod.DrawRectangle(g, x, y, 371, 212, 255, 255, 255, 255, 1)
            DrawMod.DrawBlock(g, x + 120, y - 20, 137, 39, 0, 0, 0, 255)
            DrawMod.DrawRectangle(g, x + 120, y - 20, 137, 39, 255, 255, 255, 255, 1)

            forText = "Enemy Forces"
            textSize = g.MeasureString(forText, game.BradatroFont4)
            DrawMod.DrawTextColouredBradatro(g, forText, game.BradatroFont4, x + 120 + 70 - textSize.Width / 2, y - 10, Color.White)


            Dim defCount As Integer = total

            ' The second pass repeats the same visibility test, this time placing each visible
            ' unit; total is the running slot index.
            total = -1
            uc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
            If uc > 15 Then uc = 15
            For i = 0 To uc
                u = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(i)
                If game.HandyFunctionsObj.CanWeSeeUnit(u, game.Data.Turn) > 0 Then

                    total = total + 1

                    If forceIcons Then
                        If total <= 3 Then
                            ' Large layout: slots 0 to 3 fill the first row at 84-pixel steps and
                            ' slots 4 and up go to a second row 84 pixels lower, e.g. slot 5 lands
                            ' at x+22+84, y+109.
                            mx = x + 22 + (total * 84)
                            my = y + 25
                        Else
                            mx = x + 22 + ((total - 4) * 84)
                            my = y + 25 + 84
                        End If

                        flag = False : If game.EditObj.UnitSelected = u Then flag = True
                        game.CustomBitmapObj.DrawUnitBig(u, flag, g, mx, my, True, -1, -1, -1, False)
                        text = game.Data.UnitObj(u).Name
                        ' The unit name is hidden as "Unknown Unit" when the recon-minus-hide
                        ' level is below 2.
                        If game.HandyFunctionsObj.GetReconMinusHide(u, game.Data.Turn, False).x < 2 Then
                            text = "Unknown Unit"
                        End If

                        ' Mouse data is 10000 plus the unit index; HandleMouseClick subtracts
                        ' 10000 again and ignores these entries unless the unit belongs to the
                        ' current player.
                        AddMouse(New Rectangle(mx, my, 76, 76), "ENEMY UNIT: " & text & " (" & game.Data.UnitObj(u).X.ToString & "," & game.Data.UnitObj(u).Y.ToString & ")", "Left click to select / de-select in attack participation.", 10000 + u)
                    Else
                        ' Small layout: 6 icons per row at 48-pixel steps, with a new row every 45
                        ' pixels, e.g. slot 13 lands at x+22+48, y+115.
                        If total <= 5 Then
                            mx = x + 22 + (total * 48)
                            my = y + 25
                        ElseIf total <= 11 Then
                            mx = x + 22 + ((total - 6) * 48)
                            my = y + 25 + 45
                        ElseIf total <= 17 Then
                            mx = x + 22 + ((total - 12) * 48)
                            my = y + 25 + 90
                        Else
                            mx = x + 22 + ((total - 18) * 48)
                            my = y + 25 + 135
                        End If

                        flag = False : If game.EditObj.UnitSelected = u Then flag = True
                        game.CustomBitmapObj.DrawUnit(u, flag, g, mx, my, True, -1, -1, -1, False, -1)
                        AddMouse(New Rectangle(mx, my, 37, 37), "ENEMY UNIT", "Click to see its troop details.", 10000 + u)
                    End If

                End If
            Next i
        End If


        i2 = 0
        x = 64 : y = 30
        If game.SelectX = -1 Then Exit Sub

        DrawMod.DrawBlock(g, x, y, 371, 212, 0, 0, 0, 255)
        DrawMod.DrawRectangle(g, x, y, 371, 212, 255, 255, 255, 255, 1)
        DrawMod.DrawBlock(g, x + 120, y - 20, 137, 39, 0, 0, 0, 255)
        DrawMod.DrawRectangle(g, x + 120, y - 20, 137, 39, 255, 255, 255, 255, 1)

        forText = "Eligible Forces"
        textSize = g.MeasureString(forText, game.BradatroFont4)
        DrawMod.DrawTextColouredBradatro(g, forText, game.BradatroFont4, x + 120 + 70 - textSize.Width / 2, y - 10, Color.White)


        total = -1

        ' Lists the eligible units that are not already attackers, so each unit appears in either
        ' the eligible panel or the attacking panel, not both.
        For i = 0 To EL.counter
            u = EL.unr(i)
            If game.EditObj.TempUnitList.CheckIfPresent(u) = False Then
                total = total + 1

                If forceIcons Then
                    If total <= 3 Then
                        mx = x + 22 + (total * 84)
                        my = y + 25
                    Else
                        mx = x + 22 + ((total - 4) * 84)
                        my = y + 25 + 84
                    End If

                    flag = False : If game.EditObj.UnitSelected = u Then flag = True

                    game.CustomBitmapObj.DrawUnitBig(u, flag, g, mx, my, True, -1, -1, -1, False)
                    readOut = "Left click to select / de-select in attack participation."

                    ' A data value strictly between 0 and 100 marks a partial attack: the
                    ' percentage badge is drawn in the middle of the icon and added to the
                    ' tooltip. Ranged entries hold -1 and get no badge.
                    If EL.data(i) > 0 And EL.data(i) < 100 Then
                        DrawMod.DrawRectangle(g, mx, my, 75, 75, 0, 0, 0, 200, 1)
                        DrawMod.DrawBlock(g, mx + 36 - 19, my + 36 - 8, 38, 16, 0, 188, 200, 255)
                        DrawMod.DrawRectangle(g, mx + 36 - 19, my + 36 - 8, 38, 16, 0, 0, 0, 200, 1)
                        DrawMod.DrawTextColouredConsoleCenter(g, EL.data(i).ToString & "%", game.BradatroFont4, mx + 36, my + 27, Color.WhiteSmoke)
                        readOut = readOut & vbNewLine & "This Unit will only be able to do a partial attack with " & EL.data(i).ToString & "% of its troops."
                    End If

                    AddMouse(New Rectangle(mx, my, 76, 76), "FRIENDLY UNIT: " & game.Data.UnitObj(u).Name & " (" & game.Data.UnitObj(u).X.ToString & "," & game.Data.UnitObj(u).Y.ToString & ")", readOut, 10000 + u)
                Else
                    If total <= 5 Then
                        mx = x + 22 + (total * 48)
                        my = y + 25
                    ElseIf total <= 11 Then
                        mx = x + 22 + ((total - 6) * 48)
                        my = y + 25 + 45
                    ElseIf total <= 17 Then
                        mx = x + 22 + ((total - 12) * 48)
                        my = y + 25 + 90
                    Else
                        mx = x + 22 + ((total - 18) * 48)
                        my = y + 25 + 135
                    End If

                    flag = False : If game.EditObj.UnitSelected = u Then flag = True
                    game.CustomBitmapObj.DrawUnit(u, flag, g, mx, my, True, -1, -1, -1, False, -1)
                    AddMouse(New Rectangle(mx, my, 37, 37), "FRIENDLY UNIT: " & game.Data.UnitObj(u).Name & " (" & game.Data.UnitObj(u).X.ToString & "," & game.Data.UnitObj(u).Y.ToString & ")", "Left click to select / de-select in attack participation.", 10000 + u)
                End If

            End If
        Next i

        ' Takes the block before reading preview, so the background thread cannot replace it while
        ' these rows are drawn; it is released once the odds text is done.
        TakeOddsBlock()

        Dim atro, datro, lowtro As Integer
        Dim addx As Integer
        Dim adda, atta As Single

        ' atro and datro come from the preview rows with icon ids 26 and 28; they stay 0 if those
        ' rows are absent or hidden.
        atro = 0 : datro = 0 : lowtro = 0

        'odds
        For side = 1 To 0 Step -1
            ' Side 1 (offensive modifiers) is drawn first in the left column at x 63, side 0
            ' (defensive) in the right column at x 876.
            i2 = 0

            x = 63
            If side = 0 Then x = 876

            y = 255
            If side = 1 Then
                forText = "Estimation of offensive mods"
            End If
            If side = 0 Then
                forText = "Estimation of defensive mods"
            End If
            DrawMod.DrawTextColouredBradatro(g, forText, game.BradatroFont4, x, y, Color.White)


            y = y + 25

            addx = 1

            For f = 0 To preview.Counter
                ' Data3 holds the side a preview row belongs to; only rows for the current side
                ' are drawn here.
                If preview.Data3(f) = side Then

                    ' Rows with a zero value or a Data4 that is not positive are skipped.
                    If preview.Data2(f) <> 0 And preview.Data4(f) > 0 Then

                        Dim aid = preview.Data1(f)

                        ' Id holds a title and a tooltip text separated by the first '#'; the
                        ' title is upper-cased for the tooltip heading.
                        Dim start As Integer = InStr(preview.Id(f), "#")
                        Dim ida = Microsoft.VisualBasic.Left(preview.Id(f), start - 1)
                        Dim mo1 = Microsoft.VisualBasic.Mid(preview.Id(f), start + 1)

                        Dim sm As Bitmap
                        sm = BitmapStore.GetBitmap(game.COMBATICONS, 0)
                        ' Data1 selects a 32 by 32 icon from a horizontal strip, so id n is taken
                        ' from x = 32 * (n - 1).
                        DrawMod.DrawSimplePart2(g, sm, New Rectangle(32 * (aid - 1), 0, 32, 32), New Rectangle(x, y, 32, 32))

                        ' Icon ids 25 to 28 are shown as plain amounts rather than percentages;
                        ' 10000 or more is shortened to thousands with one decimal, e.g. 12345
                        ' shows as 12.3K.
                        If aid >= 25 And aid <= 28 Then
                            text = preview.Data2(f).ToString

                            If preview.Data2(f) >= 10000 Then text = Math.Round(preview.Data2(f) / 1000, 1).ToString & "K"

                            If aid = 26 Then
                                atro = preview.Data2(f)
                            End If
                            If aid = 28 Then
                                datro = preview.Data2(f)
                            End If
                            DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont4, x + 29, y + 6, Color.White)
                        Else

                            ' Other rows are percentages: positive values get a plus sign and
                            ' green text, negative ones red, zero white.
                            text = preview.Data2(f).ToString & "%"
                            If preview.Data2(f) > 0 Then text = "+" & text

                            If preview.Data4(f) = 0 Then
                                DrawMod.DrawTextColouredBradatro(g, "?", game.BradatroFont4, x + 29, y + 6, Color.LightGray)
                            Else
                                If preview.Data2(f) > 0 Then
                                    DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont4, x + 29, y + 6, Color.PaleGreen)
                                ElseIf preview.Data2(f) < 0 Then
                                    DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont4, x + 29, y + 6, Color.PaleVioletRed)
                                Else
                                    DrawMod.DrawTextColouredBradatro(g, text, game.BradatroFont4, x + 29, y + 6, Color.White)
                                End If
                            End If

                        End If
                        ' Preview regions carry mouse data -1, so they give tooltips but
                        ' HandleMouseClick ignores them.
                        AddMouse(New Rectangle(x, y, 70, 32), ida.ToUpper, mo1, -1)

                        ' addx counts the icons in the current row: after the fourth it returns to
                        ' the left edge and moves 32 pixels down, giving 4 entries per row.
                        If addx = 1 Then
                            x = x + 85 : addx = 2
                        ElseIf addx = 2 Then
                            x = x + 85 : addx = 3
                        ElseIf addx = 3 Then
                            x = x + 85 : addx = 4
                        Else
                            addx = 1
                            x = 63
                            If side = 0 Then x = 881
                            y = y + 32
                        End If

                    End If

                End If
            Next f
        Next side
        ' While a calculation is still running the odds box says "calculating..." in grey instead
        ' of using possibly stale numbers.
        If game.EditObj.OddsCalcStarted Then
            odds = "calculating..."
            col = Color.FromArgb(255, 120, 120, 120)
        Else
            odds = "odds " & atro.ToString & " : " & datro.ToString


            ' With attack strength but no defender strength there is no return fire; if either
            ' side is below 1 otherwise, the odds are unknown. When both are equal, neither
            ' comparison below matches, so the text stays "odds a : b" and col keeps its default
            ' with zero colour components.
            If atro > 0 And datro < 1 Then
                odds = "No return fire expected"
            ElseIf atro < 1 Or datro < 1 Then
                odds = "unknown odds"
            Else
                If atro > datro Then
                    ' Because atro > datro, the ratio is below 1 and is inverted into an attacker
                    ' advantage, e.g. atro 300 and datro 100 give 0.333, rounded 1/0.333 = 3,
                    ' shown as "odds 3 : 1" in the green used for values below 5.
                    atta = Math.Round(datro / atro, 3)
                    If atta > 5 Then
                        atta = Math.Round(atta, 0)
                    End If

                    ' If the ratio rounds to 0 at three decimals (defender below 1/2000 of
                    ' attacker, e.g. 3000 against 1), the text becomes "Overwhelming".
                    If atta < 1 And atta > 0 Then
                        atta = CInt(Math.Round(1 / atta))


                        If atta < 1.5 Then
                            col = Color.FromArgb(255, 210, 200, 50)
                        ElseIf atta < 2 Then
                            col = Color.FromArgb(255, 170, 200, 50)
                        ElseIf atta < 3 Then
                            col = Color.FromArgb(255, 130, 200, 50)
                        ElseIf atta < 5 Then
                            col = Color.FromArgb(255, 90, 200, 50)
                        ElseIf atta < 10 Then
                            col = Color.FromArgb(255, 50, 200, 50)
                        Else
                            col = Color.FromArgb(255, 0, 210, 50)
                        End If

                        odds = "odds  " & atta.ToString & " : 1"

                    ElseIf atta = 0 Then

                        odds = "Overwhelming"
                        col = Color.FromArgb(255, 0, 210, 50)

                    Else
                        If atta < 1.5 Then
                            col = Color.FromArgb(255, 220, 210, 50)
                        ElseIf atta < 2 Then
                            col = Color.FromArgb(255, 220, 170, 50)
                        ElseIf atta < 3 Then
                            col = Color.FromArgb(255, 220, 130, 50)
                        ElseIf atta < 5 Then
                            col = Color.FromArgb(255, 220, 90, 50)
                        ElseIf atta < 10 Then
                            col = Color.FromArgb(255, 220, 50, 50)
                        Else
                            col = Color.FromArgb(255, 220, 10, 50)
                        End If

                        odds = "odds  1 : " & atta.ToString

                    End If
                ElseIf datro > atro Then
                    ' Mirror case with the defender stronger: the rounded inverted ratio is shown
                    ' as "odds 1 : N" with colours from yellow towards red as N grows.
                    atta = Math.Round(atro / datro, 3)
                    If atta > 5 Then
                        atta = Math.Round(atta, 0)
                    End If

                    If atta < 1 And atta > 0 Then
                        atta = CInt(Math.Round(1 / atta))


                        If atta < 1.5 Then
                            col = Color.FromArgb(255, 220, 210, 50)
                        ElseIf atta < 2 Then
                            col = Color.FromArgb(255, 220, 170, 50)
                        ElseIf atta < 3 Then
                            col = Color.FromArgb(255, 220, 130, 50)
                        ElseIf atta < 5 Then
                            col = Color.FromArgb(255, 220, 90, 50)
                        ElseIf atta < 10 Then
                            col = Color.FromArgb(255, 220, 50, 50)
                        Else
                            col = Color.FromArgb(255, 220, 10, 50)
                        End If

                        odds = "odds  1 : " & atta.ToString

                    ElseIf atta = 0 Then

                        odds = "Overwhelming"
                        col = Color.FromArgb(255, 220, 10, 50)

                    Else
                        If atta < 1.5 Then
                            col = Color.FromArgb(255, 210, 200, 50)
                        ElseIf atta < 2 Then
                            col = Color.FromArgb(255, 170, 200, 50)
                        ElseIf atta < 3 Then
                            col = Color.FromArgb(255, 130, 200, 50)
                        ElseIf atta < 5 Then
                            col = Color.FromArgb(255, 90, 200, 50)
                        ElseIf atta < 10 Then
                            col = Color.FromArgb(255, 50, 200, 50)
                        Else
                            col = Color.FromArgb(255, 0, 210, 50)
                        End If

                        odds = "odds  " & atta.ToString & " : 1"

                    End If
                End If
            End If
        End If


        'And write it out..

        DrawMod.DrawBlock(g, 468, 556, 344, 80, 0, 0, 0, 255)
        ' The chosen colour is laid translucently over an opaque black block, so the tint shows
        ' against the dark frame.
        DrawMod.DrawBlock(g, 468, 556, 344, 80, col.R, col.G, col.B, 155)

        DrawMod.DrawRectangle(g, 468, 556, 344, 80, 255, 255, 255, 255, 2)

        textSize = g.MeasureString(odds, game.introFont2)

        ' If the odds text is wider than 300 pixels in introFont2, it is drawn with introFont1
        ' instead, with a slightly different vertical position.
        If textSize.Width > 300 Then
            DrawMod.DrawTextColouredBradatroCenter(g, odds, game.introFont1, 640, 578, Color.White)
        Else
            DrawMod.DrawTextColouredBradatroCenter(g, odds, game.introFont2, 640, 571, Color.White)
        End If

        ' Releases the block taken before the preview rows were read.
        oddsThreadBlock = False


        i2 = 0

        x = 64 : y = 534
        If game.SelectX = -1 Then Exit Sub


        DrawMod.DrawBlock(g, x, y, 371, 212, 0, 0, 0, 255)
        DrawMod.DrawRectangle(g, x, y, 371, 212, 255, 255, 255, 255, 1)
        DrawMod.DrawBlock(g, x + 120, y - 20, 137, 39, 0, 0, 0, 255)
        DrawMod.DrawRectangle(g, x + 120, y - 20, 137, 39, 255, 255, 255, 255, 1)

        forText = "Attacking Forces"
        textSize = g.MeasureString(forText, game.BradatroFont4)
        DrawMod.DrawTextColouredBradatro(g, forText, game.BradatroFont4, x + 120 + 70 - textSize.Width / 2, y - 10, Color.White)


        total = -1
        ' The attacking panel lists every unit in TempUnitList, in list order, using the same slot
        ' layout as the other panels.
        For i = 0 To game.EditObj.TempUnitList.counter
            u = game.EditObj.TempUnitList.unr(i)
            total = total + 1

            If forceIcons Then
                If total <= 3 Then
                    mx = x + 22 + (total * 84)
                    my = y + 25
                Else
                    mx = x + 22 + ((total - 4) * 84)
                    my = y + 25 + 84
                End If

                flag = False : If game.EditObj.UnitSelected = u Then flag = True


                readOut = "Left click to select / de-select in attack participation."

                ' Finds this attacker's position in EL to get its partial-attack percentage.
                r = -1

                For r2 = 0 To EL.counter
                    If EL.unr(r2) = u Then r = r2
                Next r2

                ' Partial attackers get a cyan block 4 pixels around the icon; the icon is then
                ' drawn with its fifth argument False instead of True.
                If EL.data(r) > 0 And EL.data(r) < 100 Then
                    DrawMod.DrawBlock(g, mx - 4, my - 4, 83, 83, 0, 188, 200, 255)
                    game.CustomBitmapObj.DrawUnitBig(u, flag, g, mx, my, False, -1, -1, -1, False)
                Else
                    game.CustomBitmapObj.DrawUnitBig(u, flag, g, mx, my, True, -1, -1, -1, False)
                End If

                ' The percentage badge and the tooltip line are added only when the attacker was
                ' found in EL and its value is between 1 and 99.
                If r > -1 Then
                    If EL.data(r) > 0 And EL.data(r) < 100 Then

                        DrawMod.DrawRectangle(g, mx, my, 75, 75, 0, 0, 0, 200, 1)
                        DrawMod.DrawBlock(g, mx + 36 - 19, my + 36 - 8, 38, 16, 0, 188, 200, 255)
                        DrawMod.DrawRectangle(g, mx + 36 - 19, my + 36 - 8, 38, 16, 0, 0, 0, 200, 1)
                        DrawMod.DrawTextColouredConsoleCenter(g, EL.data(r).ToString & "%", game.BradatroFont4, mx + 36, my + 27, Color.WhiteSmoke)
                        readOut = readOut & vbNewLine & "This Unit will only be able to do a partial attack with " & EL.data(r).ToString & "% of its troops."
                    End If
                End If

                AddMouse(New Rectangle(mx, my, 76, 76), "FRIENDLY UNIT: " & game.Data.UnitObj(u).Name & " (" & game.Data.UnitObj(u).X.ToString & "," & game.Data.UnitObj(u).Y.ToString & ")", readOut, 10000 + u)
            Else
                If total <= 5 Then
                    mx = x + 22 + (total * 48)
                    my = y + 25
                ElseIf total <= 11 Then
                    mx = x + 22 + ((total - 6) * 48)
                    my = y + 25 + 45
                ElseIf total <= 17 Then
                    mx = x + 22 + ((total - 12) * 48)
                    my = y + 25 + 90
                Else
                    mx = x + 22 + ((total - 18) * 48)
                    my = y + 25 + 135
                End If

                flag = False : If game.EditObj.UnitSelected = u Then flag = True

                game.CustomBitmapObj.DrawUnit(u, flag, g, mx, my, True, -1, -1, -1, False, -1)
            End If
            AddMouse(New Rectangle(mx, my, 37, 37), "FRIENDLY UNIT: " & game.Data.UnitObj(u).Name & " (" & game.Data.UnitObj(u).X.ToString & "," & game.Data.UnitObj(u).Y.ToString & ")", "Left click to select / de-select in attack participation.", 10000 + u)


        Next i

        i2 = 0

        x = 842 : y = 30

        ' ml collects the rows of the Combat Totals table: a header, one row per unit group, then
        ' stack and recon rows.
        Dim ml As New ListClass
        Dim aa(99), dd(99) As Integer
        Dim listData As String
        ml.add("UNITGROUP", -1, "ATTACKER", "DEFENDER", "", "", -1, Nothing, -1)

        Dim DFRONTTOT, AFRONTTOT As Integer
        DFRONTTOT = 0 : AFRONTTOT = 0

        Dim DirOpen(6) As Integer

        side = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime
        ' side is the regime holding the target hex, or -1 if the current player holds it; only an
        ' enemy-held hex adds to the recon totals below.
        If side = game.Data.Turn Then side = -1

        For i = 0 To game.EditObj.TempUnitList.counter
            u = game.EditObj.TempUnitList.unr(i)

            'start and direction...
            dist = game.HandyFunctionsObj.Distance(game.SelectX, game.SelectY, 0, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0, 9)

            ' For each attacking subformation the strength is quantity times its type's Ratio,
            ' summed per unit group in aa, and frontage times quantity is summed into AFRONTTOT.
            For sf = 0 To game.Data.UnitObj(u).SFCount
                seID = game.Data.UnitObj(u).SFList(sf)


                ' totalDefPower sums quantities and totalDefPop sums quantity times the recon
                ' points the enemy regime has on the attacker's hex; the two are averaged after
                ' the loop.
                If side > -1 Then
                    totalDefPower = totalDefPower + game.Data.SFObj(seID).Qty
                    totalDefPop = totalDefPop + (game.Data.SFObj(seID).Qty * game.Data.MapObj(0).HexObj(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y).ReconPts(side))
                End If

                facing = game.Data.SFObj(seID).Type
                seQty = game.Data.SFObj(seID).Qty * game.Data.SFTypeObj(facing).Ratio
                attGroup = game.Data.SFTypeObj(facing).UnitGroup

                flag = True

                ' In a ranged attack a subformation whose artillery range is shorter than its
                ' unit's distance to the target adds nothing.
                If game.EditObj.OrderType = 11 Then
                    If game.Data.SFTypeObj(facing).ArtRange < dist Then flag = False
                End If

                If flag Then
                    aa(attGroup) = aa(attGroup) + seQty
                    AFRONTTOT = AFRONTTOT + (game.Data.SFTypeObj(facing).Frontage * game.Data.SFObj(seID).Qty)
                End If

                'now do facings...
                facing = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, 0, game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y, 0)
                ' Records which of the six sides of the target hex the attacker stands on, read
                ' from HexFacing for that unit; the count of open sides later scales the
                ' attacker's stack limit.
                If facing >= 1 And facing <= 6 Then
                    DirOpen(facing) = 1

                End If

            Next sf

        Next i

        ' Quantity-weighted average recon, e.g. 10 troops on recon 20 and 30 on recon 40 give (200
        ' + 1200) / 40 = 35; with no quantity the value is 0.
        If totalDefPower > 0 Then
            totalDefPop = totalDefPop / totalDefPower
        Else
            totalDefPop = 0
        End If

        If game.Data.UnitObj(u).Regime = game.Data.Turn Or game.Data.FOWOn = False Or game.Data.Round = 0 Then
            aUU.x = 3
        Else
            aUU = game.HandyFunctionsObj.GetReconMinusHide(u, game.Data.Turn, False)
        End If

        If game.EditObj.OrderType = 11 Then
            ' Stack points already spent on the target hex this turn are added to the attacker's
            ' frontage, using the artillery stack for ranged attacks and the normal one otherwise.
            AFRONTTOT = AFRONTTOT + game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattleStackArt(game.Data.Turn)
        Else
            AFRONTTOT = AFRONTTOT + game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).BattleStack(game.Data.Turn)
        End If
        ' onmap becomes True when any visible defender is not known well enough, and then the
        ' defender column shows "?" where it has no number.
        onmap = False

        'add level data to output
        For i = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
            u = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(i)
            ' Only defenders visible to the current player are counted in the totals.
            If game.HandyFunctionsObj.CanWeSeeUnit(u, game.Data.Turn) > 0 Then

                For sf = 0 To game.Data.UnitObj(u).SFCount
                    seID = game.Data.UnitObj(u).SFList(sf)
                    facing = game.Data.SFObj(seID).Type
                    attPow = game.Data.SFObj(seID).Qty * game.Data.SFTypeObj(facing).Ratio
                    attGroup = game.Data.SFTypeObj(facing).UnitGroup
                    defQty = game.Data.SFObj(seID).Qty

                    aUU = game.HandyFunctionsObj.GetReconMinusHide(u, game.Data.Turn, False)
                    ' A recon-minus-hide level of 2 or more lets a subformation count toward the
                    ' defender totals; a lower level only sets onmap.
                    If aUU.x > 1 Then

                        If aUU.x < 3 Then
                            ' At level exactly 2, with fog of war on and an enemy unit, the
                            ' quantity is an estimate rather than the true number.
                            If game.Data.FOWOn = True And game.Data.UnitObj(u).Regime <> game.Data.Turn Then
                                If aUU.x = 2 Then
                                    defQty = game.Data.SFObj(seID).Qty

                                    game.HandyFunctionsObj.RandomizeForUnit(u, sf)

                                    ' div is aUU.y as a fraction of the gap between rule values 56
                                    ' and 55, and the random factor falls in [div, 2 - div): with
                                    ' div 0.5, a true quantity of 10 shows as 5 up to just under
                                    ' 15.
                                    div = aUU.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                                    span = (1 - div) * 2

                                    randu = Rnd() * span + div
                                    defQty = randu * defQty

                                    ' The estimate never drops below 1, and the group strength is
                                    ' recomputed from the estimated quantity.
                                    If defQty < 1 Then defQty = 1
                                    attPow = defQty * game.Data.SFTypeObj(facing).Ratio

                                    ' Randomize with no argument reseeds Rnd from the system timer
                                    ' once the estimate has been drawn.
                                    Randomize()

                                End If
                            End If
                        End If


                        dd(attGroup) = dd(attGroup) + attPow

                        DFRONTTOT = DFRONTTOT + (game.Data.SFTypeObj(facing).Frontage * defQty)
                    Else
                        onmap = True
                    End If
                Next sf
            End If
        Next i


        total = 0
        ' Groups 0 to 99 appear only if either side has strength in them; names come from
        ' TempString at 400 plus the group number.
        For i = 0 To 99
            If aa(i) > 0 Or dd(i) > 0 Then
                total = total + 1
                ' With unseen defenders present, a group with no counted defender strength shows
                ' "?" rather than 0.
                If dd(i) = 0 And onmap = True Then
                    ml.add(game.Data.TempString(400 + i), -1, Trim(Str(aa(i))), "?", "", "", -1, Nothing, -1)
                Else
                    ml.add(game.Data.TempString(400 + i), -1, Trim(Str(aa(i))), Trim(Str(dd(i))), "", "", -1, Nothing, -1)
                End If
            End If
        Next i
        ' If no group had any strength, a single row for group 0 with "?" is added so the table is
        ' never just a header.
        If total = 0 Then
            i = 0
            ml.add(game.Data.TempString(400 + i), -1, Trim(Str(aa(i))), "?", "", "", -1, Nothing, -1)
        End If

        totalattFace = 0
        For i = 1 To 6
            If DirOpen(i) > 0 Then totalattFace = totalattFace + 1

        Next i
        ' The attacker's stack limit is rule value 31 times the number of sides attacked from, so
        ' attacking from two sides doubles it; the defender limit is rule value 30.
        attPow = game.Data.RuleVar(31) * totalattFace : defPow = game.Data.RuleVar(30)
        If game.EditObj.OrderType = 11 Then
            ' Ranged attacks use rule value 834 as the limit, whatever the number of sides.
            attPow = game.Data.RuleVar(834)
        End If

        If onmap = True Then
            ml.add("Stack Points", -1, Trim(Str(AFRONTTOT)) & " / " & Trim(Str(attPow)), "? / " & Trim(Str(defPow)), "", "", -1, Nothing, -1)
        Else
            ml.add("Stack Points", -1, Trim(Str(AFRONTTOT)) & " / " & Trim(Str(attPow)), Trim(Str(DFRONTTOT)) & " / " & Trim(Str(defPow)), "", "", -1, Nothing, -1)
        End If

        ' Recon row: the hex's maximum recon and the averaged recon on the attackers' hexes, each
        ' passed through GetEffectiveRecon and shown against rule value 56.
        ml.add("Recon Points", -1, Trim(Str(game.HandyFunctionsObj.GetEffectiveRecon(game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).MaxRecon))) & " / " & Trim(Str(game.Data.RuleVar(56))), Trim(Str(game.HandyFunctionsObj.GetEffectiveRecon(totalDefPop))) & " / " & Trim(Str(game.Data.RuleVar(56))), "", "", -1, Nothing, -1)


        DrawMod.DrawBlock(g, x, y, 371, 212, 0, 0, 0, 255)
        DrawMod.DrawRectangle(g, x, y, 371, 212, 255, 255, 255, 255, 1)
        DrawMod.DrawBlock(g, x + 120, y - 20, 137, 39, 0, 0, 0, 255)
        DrawMod.DrawRectangle(g, x + 120, y - 20, 137, 39, 255, 255, 255, 255, 1)

        forText = "Combat Totals"
        textSize = g.MeasureString(forText, game.BradatroFont4)
        DrawMod.DrawTextColouredBradatro(g, forText, game.BradatroFont4, x + 120 + 70 - textSize.Width / 2, y - 10, Color.White)


        total = -1
        ' The table is given 8 rows (total + 1) whatever the number of rows in ml.
        total = 7

        LSP = New ListSubPartClass(ml, total + 1, 330, -1, game, False, "", False, False, 0, True, 200, False, OwnBitmap, x + 20, y + 25, True, game.BradatroFont4, 20)
        o = LSP.Paint()
        DrawMod.DrawSimple(g, o, x + 20, y + 25)

        'buttons..

        If game.Data.RuleVar(482) > 0 And game.EditObj.TempUnitList.counter > -1 And (game.EditObj.OrderType <> 11 And game.EditObj.OrderType <> 13) Then

            ' The four attack-style buttons appear only when rule value 482 is positive, at least
            ' one attacker is chosen, and the order type is neither 11 nor 13; their click sets
            ' attackTypeOption to 1 through 4.
            ok1id = AddSubPart(New TextButtonPartClass("Probe", 70, "Probe option. Hitpoints +150%, Att -66%, Max combat rounds = 2, Retreat always at 10% loss.", OwnBitmap, 468, 656, False, True, 65, 13, game.BradatroFont4, True, True, ""), 468, 656, 70, 65, 1)
            ok2id = AddSubPart(New TextButtonPartClass("Recon", 70, "Recon-In-Force option. Hitpoints +66%, Att -50%, Max combat rounds = 4, Retreat always at 25% losses.", OwnBitmap, 548, 656, False, True, 65, 13, game.BradatroFont4, True, True, "In Force", game.BradatroFont4), 548, 656, 70, 65, 1)
            ok3id = AddSubPart(New TextButtonPartClass("Attack", 110, "Regular Attack. Retreat always at 50% losses. No combat round maximum. Click to start an attack [Space]", OwnBitmap, 628, 656, False, True, 65, 13, game.BradatroFont2, True, True), 628, 656, 110, 65, 1)
            ok4id = AddSubPart(New TextButtonPartClass("All-Out", 70, "All-Out Attack option. Hitpoints -50%, Attack + 66%, Retreat only at 75% or more.", OwnBitmap, 748, 656, False, True, 65, 13, game.BradatroFont4, True, True, "Attack", game.BradatroFont4), 748, 656, 70, 65, 1)

        ElseIf game.EditObj.TempUnitList.counter > -1 Then
            ' Otherwise a single ATTACK button is shown when there are attackers; its click sets
            ' attackTypeOption to 0.
            okid = AddSubPart(New TextButtonPartClass("ATTACK", 350, "Click to start the attack [Space]", OwnBitmap, 468, 656, False, True, 65, 13, game.BradatroFont1, True, True), 468, 656, 350, 65, 1)
        Else
            ' With no attackers the ATTACK button is created with its seventh argument True, and
            ' its tooltip asks for attackers to be selected first.
            okid = AddSubPart(New TextButtonPartClass("ATTACK", 350, "Select some attackers in order to be able to attack [Space]", OwnBitmap, 468, 656, True, True, 65, 13, game.BradatroFont4, True, True), 468, 656, 350, 65, 1)
        End If

        ' Cancel, Switch and Map are added on every redraw, whatever the attacker list holds.
        cancelid = AddSubPart(New TextButtonPartClass("Cancel", 160, "Click to return to main screen [Esc]", OwnBitmap, 670, 112, False, False, 65, 13, game.BradatroFont4, True, True), 670, 112, 160, 65, 1)
        switchId = AddSubPart(New TextButtonPartClass("Switch", 160, "Switch between Regular Attack and Ranged Attack preperation", OwnBitmap, 450, 112, False, False, 65, 13, game.BradatroFont4, True, True), 450, 112, 160, 65, 1)
        mapButId = AddSubPart(New TextButtonPartClass("Map", 80, "Select elgible Units on the Map instead.", OwnBitmap, 450, 182, False, False, 55, 13, game.BradatroFont4, True, True), 450, 182, 80, 55, 1)

        g.Dispose()


    End Sub

    ''' <summary>
    ''' Escape closes the window and restores the previous order mode; Space launches a regular
    ''' attack when there is at least one attacker. Any exception is swallowed and an empty result
    ''' returned.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional fromTimer As Boolean = False) As WindowReturnClass
        Dim returnValue As New WindowReturnClass
        Dim u, p As Integer
        Try
            ' Key code 27 is Escape: the background thread is stopped, tempCanAttack is cleared,
            ' the hide and spread settings are restored, and the eligible list is released before
            ' returning command 6.
            If nr = 27 Then
                BreakOff()
                game.EditObj.OrderType = game.EditObj.udsUnitOrderMode

                For u = 0 To game.Data.UnitCounter
                    game.Data.UnitObj(u).tempCanAttack = False
                Next u

                game.EditObj.HideUnit = oldMode1
                game.EditObj.SpreadUnit = oldMode2

                game.EditObj.TempPossibleUnitList = Nothing
                returnValue.AddCommand(6, 0)
                returnValue.SetFlag(True)
                Return returnValue
            End If
            ' Space stops the preview thread even when no attackers are chosen; in that case the
            ' window stays open.
            If nr = Asc(" ") Then
                BreakOff()

                game.EditObj.attackTypeOption = 0 'regular attack..

                ' The attack is launched only with at least one attacker; the target hex is
                ' written to both TargetX/Y and OrderX/Y.
                If game.EditObj.TempUnitList.counter > -1 Then

                    For u = 0 To game.Data.UnitCounter
                        game.Data.UnitObj(u).tempCanAttack = False
                    Next u

                    game.EditObj.HideUnit = oldMode1
                    game.EditObj.SpreadUnit = oldMode2

                    game.EditObj.TempPossibleUnitList = Nothing
                    game.EditObj.TargetX = game.SelectX : game.EditObj.TargetY = game.SelectY
                    game.EditObj.OrderX = game.SelectX : game.EditObj.OrderY = game.SelectY

                    returnValue.AddCommand(6, 0)
                    returnValue.SetFlag(True)
                    Return returnValue
                End If
            End If
        Catch

        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Handles clicks in three stages: a unit clicked on the mini-map toggles as attacker, a
    ''' clicked own unit icon toggles, then buttons launch, switch, open the map or cancel. Each
    ''' change stops the preview thread before it touches the attacker list.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim returnValue As New WindowReturnClass
        Dim i, x1, y1 As Integer
        Dim fr As Integer
        Dim uID As Integer = -1
        Dim t As String
        Dim mode As Integer
        Dim u, u2, u3 As Integer
        Dim ok, ok2 As Boolean
        Dim defHex As Coordinate
        Dim tempHex As Coordinate
        Dim mx, my, mode1, mode2 As Integer

        uID = -1

        ' Screen position of the target hex's mini-map image: buffer origin (438,150) plus the
        ' drawing origin (136,152) used in View.
        x1 = 574
        y1 = 302

        tempHex.x = game.SelectX : tempHex.y = game.SelectY : tempHex.onmap = True

        ' Only the six neighbour images are hit-tested, with the same offsets View uses; a click
        ' on the target hex itself is not handled here.
        For i = 1 To 6
            defHex = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, i)
            If defHex.onmap = True Then
                mx = x1 : my = y1
                If i = 1 Then my = my - 96
                If i = 2 Then mx = mx + 106 : my = my - 48
                If i = 3 Then mx = mx + 106 : my = my + 48
                If i = 4 Then my = my + 96
                If i = 5 Then mx = mx - 106 : my = my + 48
                If i = 6 Then mx = mx - 106 : my = my - 48


                If x >= mx And x < mx + 128 And y >= my And y < my + 96 Then
                    ' Zoom is set to 1 just for the ClickOnHexGivesUnit call, because the mini-map
                    ' hexes are drawn unscaled, and is restored right after.
                    mode1 = game.EditObj.Zoom
                    game.EditObj.Zoom = 1
                    uID = game.HandyFunctionsObj.ClickOnHexGivesUnit(defHex.x, defHex.y, game.EditObj.MapSelected, False, b, x - (mx), y - (my))
                    game.EditObj.Zoom = mode1
                    If uID > -1 Then
                        ' Clicking a unit that is already an attacker removes it, whether or not
                        ' it is still eligible.
                        If game.EditObj.TempUnitList.CheckIfPresent(uID) = True Then
                            BreakOff()
                            game.EditObj.TempUnitList.remove(uID)
                            View()
                            returnValue.SetFlag(True)
                            Return returnValue
                        End If
                        If uID > -1 Then
                            ' A new attacker must pass the same power threshold as in Setup and
                            ' already be in EL; otherwise uID is reset and nothing is added.
                            If game.Data.RuleVar(307) <= game.HandyFunctionsObj.GetPowerPtsAbsolute(uID, False, True) Then
                                If EL.CheckIfPresent(uID) Then

                                Else
                                    uID = -1
                                End If
                            Else
                                uID = -1
                            End If
                        End If


                        ' Adding goes through BreakOff and then View, so the preview is
                        ' recalculated for the new attacker set.
                        If uID > -1 Then
                            'ok..
                            BreakOff()
                            game.EditObj.TempUnitList.add(uID, -1, -1, -1)
                            View()
                            returnValue.SetFlag(True)
                            Return returnValue
                        End If

                    End If
                End If

            End If
        Next i

        ' Only regions with positive data are unit icons; preview rows carry -1 and are skipped.
        For p = 0 To MouseCounter
            If MouseData(p) > 0 Then
                If x > MouseRect(p).X And x < MouseRect(p).X + MouseRect(p).Width And y > MouseRect(p).Y And y < MouseRect(p).Y + MouseRect(p).Height Then
                    If MouseData(p) >= 0 Then
                        ' Recovers the unit index from the 10000-based mouse data.
                        mode1 = MouseData(p) - 10000
                        ' Enemy units from the top-right panel fail this regime check, so clicking
                        ' them changes nothing.
                        If game.Data.UnitObj(mode1).Regime = game.Data.Turn Then
                            BreakOff()
                            ' Toggles membership: an own unit not yet attacking is added, one
                            ' already attacking is removed.
                            If game.EditObj.TempUnitList.CheckIfPresent(mode1) = False Then
                                game.EditObj.TempUnitList.add(mode1, -1, -1, -1)
                            Else
                                game.EditObj.TempUnitList.remove(mode1)
                            End If
                            View()
                            returnValue.SetFlag(True)
                            Return returnValue
                        End If

                    End If

                End If
            End If
        Next p


        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then

                    Select Case SubPartID(i)
                        ' All attack buttons share this branch; nothing happens unless at least
                        ' one attacker is chosen, and attackTypeOption stays 0 for the plain
                        ' ATTACK button.
                        Case okid, ok1id, ok2id, ok3id, ok4id

                            game.EditObj.attackTypeOption = 0
                            If game.EditObj.TempUnitList.counter > -1 Then
                                For u = 0 To game.Data.UnitCounter
                                    game.Data.UnitObj(u).tempCanAttack = False
                                Next u

                                game.EditObj.HideUnit = oldMode1
                                game.EditObj.SpreadUnit = oldMode2

                                game.EditObj.TargetX = game.SelectX : game.EditObj.TargetY = game.SelectY
                                game.EditObj.OrderX = game.SelectX : game.EditObj.OrderY = game.SelectY

                                ' Probe, Recon-in-force, Attack and All-Out map to
                                ' attackTypeOption 1, 2, 3 and 4.
                                If SubPartID(i) = ok1id Then
                                    game.EditObj.attackTypeOption = 1
                                End If
                                If SubPartID(i) = ok2id Then
                                    game.EditObj.attackTypeOption = 2
                                End If
                                If SubPartID(i) = ok3id Then
                                    game.EditObj.attackTypeOption = 3
                                End If
                                If SubPartID(i) = ok4id Then
                                    game.EditObj.attackTypeOption = 4
                                End If

                                game.EditObj.TempPossibleUnitList = Nothing
                                returnValue.AddCommand(6, 0)
                                returnValue.SetFlag(True)
                                Return returnValue
                            End If

                        Case switchId

                            BreakOff()
                            ' Switch flips between order types 2 and 11; any other order type is
                            ' left unchanged but the lists are still rebuilt.
                            If game.EditObj.OrderType = 2 Then
                                game.EditObj.OrderType = 11
                            ElseIf game.EditObj.OrderType = 11 Then
                                game.EditObj.OrderType = 2
                            End If

                            ' Setup has to run before View so the eligible list and the trimmed
                            ' attacker list match the new order type.
                            Setup()
                            View()
                            returnValue.SetFlag(True)
                            Return returnValue
                        Case mapButId
                            ' The Map button sets PopupValue 30, restores the hide and spread
                            ' settings, and marks only the units in EL as TempUnitSelectable
                            ' before returning command 5 with 14.
                            game.EditObj.PopupValue = 30
                            game.EditObj.HideUnit = oldMode1
                            game.EditObj.SpreadUnit = oldMode2

                            For u = 0 To game.Data.UnitCounter
                                game.Data.UnitObj(u).TempUnitSelectable = False
                            Next u

                            For u = 0 To EL.counter
                                game.Data.UnitObj(EL.unr(u)).TempUnitSelectable = True
                            Next u

                            returnValue.AddCommand(5, 14)
                            returnValue.SetFlag(True)
                            Return returnValue
                        Case cancelid

                            ' With udsUnitOrderMode above 0 the previous order type is restored;
                            ' otherwise the selection saved in the constructor is put back.
                            If game.EditObj.udsUnitOrderMode > 0 Then
                                game.EditObj.OrderType = game.EditObj.udsUnitOrderMode
                            Else
                                game.SelectX = oldSelectx
                                game.SelectY = oldSelecty
                            End If

                            For u = 0 To game.Data.UnitCounter
                                game.Data.UnitObj(u).tempCanAttack = False
                            Next u

                            game.EditObj.HideUnit = oldMode1
                            game.EditObj.SpreadUnit = oldMode2
                            BreakOff()
                            ' Cancel discards the chosen attackers by replacing the shared list
                            ' with a new empty one, unlike an attack launch, which keeps it.
                            game.EditObj.TempUnitList = New UnitList
                            game.EditObj.TempPossibleUnitList = Nothing

                            returnValue.AddCommand(6, 0)
                            returnValue.SetFlag(True)
                            Return returnValue

                    End Select

                End If
            Next i
            ' Returning with the flag False tells the caller the click changed nothing.
            returnValue.SetFlag(False)
            Return returnValue
        End If

        returnValue.SetFlag(False)
        Return returnValue

    End Function

End Class
