Public Class RightSideBar
    Inherits WindowClass


    ''' <summary>
    ''' Sub-part IDs of the attack buttons; the fields ending in 2 hold the greyed, disabled
    ''' variant. In mode 2 the unit-button fields are first set to 1 as an "enable" flag and then
    ''' replaced by the ID that AddSubPart returns. 0 means no sub-part exists, which is why dostuff
    ''' only removes fields above 0.
    ''' </summary>
    Dim attackButtonId As Int32
    Dim artAttackButtonId As Int32
    Dim attackButtonId2 As Int32
    Dim artAttackButtonId2 As Int32
    ''' <summary>
    ''' Sub-part IDs of the expand/collapse toggles for the collapsible sections: 1 to 3 are the hex
    ''' sections of mode 3, 4 to 7 the unit sections of mode 2. HandleMouseClick matches them to
    ''' flip the matching Dc4_RightWindow_Expand flag.
    ''' </summary>
    Dim expand1id As Int32
    Dim expand2id As Int32
    Dim expand3id As Int32
    Dim expand4id As Int32
    Dim expand5id As Int32
    Dim expand6id As Int32
    Dim expand7id As Int32
    Dim expand1id2 As Int32
    Dim expand2id2 As Int32
    Dim expand3id2 As Int32
    Dim expand4id2 As Int32
    Dim expand5id2 As Int32
    Dim expand6id2 As Int32
    Dim expand7id2 As Int32
    Dim expand8id As Int32
    Dim expand8id2 As Int32
    ''' <summary>
    ''' Same flag-then-ID pattern as the attack fields, for the mode 2 unit buttons (transport,
    ''' battle group, blow bridge, HQ switch, road/bridge building and auto movement); the fields
    ''' ending in 2 hold the disabled variants, which never react to clicks.
    ''' </summary>
    Dim TransportButtonId As Int32
    Dim TransportButtonId2 As Int32
    Dim BattleGroupButtonId As Int32
    Dim BattleGroupButtonId2 As Int32
    Dim BlowBridgeButtonId As Int32
    Dim BlowBridgeButtonId2 As Int32
    Dim HqUnitButtonId As Int32
    Dim HqUnitButtonId2 As Int32
    Dim infraButtonId As Int32
    Dim infraButtonId2 As Int32
    Dim autoMoveButtonId As Int32
    Dim autoMoveButtonId2 As Int32

    ''' <summary>
    ''' Sub-part IDs of the standing-order option buttons (replacement, supply, intercept, retreat)
    ''' and of the supply base mode buttons in SOmode. They are indexed from 1 by option number, and
    ''' HandleMouseClick turns that index back into the value to store, so the index order in
    ''' dostuff and in the click handler must match.
    ''' </summary>
    Dim SOretr(9) As Int32
    Dim SOsup(9) As Int32
    Dim SOrepl(9) As Int32
    Dim SOintercept(9) As Int32
    Dim SOmode(9) As Int32
    ''' <summary>
    ''' Size of the panel bitmap, passed to NewBackGroundAndClearAll on every rebuild; the width is
    ''' fixed at 320 and the height comes from the constructor.
    ''' </summary>
    Dim w As Int32
    Dim h As Int32
    ''' <summary>
    ''' Number (1 to 7) of the section that was last opened by a click, or -1 before any; the
    ''' open-section limit in dostuff never closes this one.
    ''' </summary>
    Dim lastOpened As Int32 = -1
    ''' <summary>
    ''' MouseData value (5000 plus hand index) of the last hand card that was clicked in left/right
    ''' click mode.
    ''' </summary>
    Dim cardsel As Int32
    ''' <summary>
    ''' MouseData value of the card under the mouse: 5000 plus the hand index, 7000 plus the deck
    ''' index, or -1 for none. dostuff draws the matching card highlighted.
    ''' </summary>
    Dim cardhover As Int32

    ''' <summary>
    ''' Unit that was selected before a click switched the selection to its HQ for a popup;
    ''' PopUpRefresh puts it back and resets this field to -1.
    ''' </summary>
    Dim cacheUnitSelected As Int32 = -1


    ''' <summary>
    ''' Creates the window 320 pixels wide at the given height and builds its content at once with
    ''' dostuff, so the bitmap and the mouse areas already exist before the first mouse or timer
    ''' event.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal theight As Int32, ByRef tLowerWindow As WindowClass, ByRef tLowerRect As Rectangle)
        MyBase.New(tGame, 320, theight, 8)
        NewGfx = True
        LowerWindow = tLowerWindow
        LowerRect = tLowerRect
        w = 320
        h = theight
        Me.BlockBlit = True
        cardsel = -1
        cardhover = -1
        dostuff()
    End Sub


    ''' <summary>
    ''' Tracks which action card the mouse is over. The base handler runs first and its result is
    ''' extended. A rebuild is only triggered when the hovered card changes, so moving inside one
    ''' card costs nothing. For example, moving from hand card 5002 onto 5003 sets cardhover to
    ''' 5003, calls dostuff to redraw that card highlighted and flags rc so the window is repainted.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Int32, ByVal y As Int32) As WindowReturnClass

        Dim rc As WindowReturnClass = MyBase.HandleMouseMove(x, y)
        Dim n As Int32 = -1
        Dim hit As Boolean, i As Int32
        hit = False
        ' Hit tests use strict comparisons, so a point exactly on a rectangle's edge does not
        ' count. Only areas with MouseData above 0 take part, which leaves out plain tooltip areas
        ' such as the stat boxes.
        For i = 0 To MouseCounter
            If MouseData(i) > 0 Then
                If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                    If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                        n = MouseData(i)
                        If MouseData(i) >= 7000 And MouseData(i) < 9000 Then '7000 = action card deck
                            ' Hovering the same card again only records the hit; nothing is
                            ' redrawn.
                            If cardhover = MouseData(i) Then
                                hit = True
                            Else
                                cardhover = MouseData(i)
                                dostuff()
                                rc.SetFlag(True)
                                hit = True
                            End If
                        ElseIf MouseData(i) >= 5000 And MouseData(i) < 7000 Then '5000 = action card hand
                            If cardhover = MouseData(i) Then
                                hit = True
                            Else
                                cardhover = MouseData(i)
                                dostuff()
                                rc.SetFlag(True)
                                hit = True
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Once the mouse has left the window, the hover highlight is dropped and the panel is
        ' rebuilt without it.
        If MouseInThisWindow = False And cardhover > -1 Then
            cardhover = -1
            dostuff()
            rc.SetFlag(True)
        End If

        ' In mode 0 or below dostuff draws no content, so other windows are allowed to react to
        ' the mouse over this area.
        If game.EditObj.rightSideBarMode < 1 Then
            rc.allowOtherMouseOverWindow = True
        End If

        Return rc

    End Function


    ''' <summary>
    ''' Rebuilds the whole panel from current game state; PopUpRefresh ends with this call after a
    ''' popup closes.
    ''' </summary>
    Public Overrides Sub DoRefresh()

        dostuff()

    End Sub

    ''' <summary>
    ''' Runs on the timer. It first consumes a pending order result that came back through the form3
    ''' fields; HandleMouseClick registers this window as form3windowClass for the blow-bridge and
    ''' road-building popups. The flag is cleared before the result is handled, so each result is
    ''' processed once.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass

        Dim rc As New WindowReturnClass

        If form3_returnInstruction = True Then
            form3_returnInstruction = False

            If form3_data1 = 35 Then 'blow bridge
                ' On a successful blow-bridge order, the result popup is opened with PopupValue 5
                ' and the map selection switches to the order's map. The temporary coordinate list
                ' is replaced by an empty one. On failure the same popup opens, but the map and
                ' the list are left as they are.
                If form3_orderResult.OK = True Then
                    PlayAWave(game.AppPath & "sound/blow.wav", game.EditObj)
                    DrawMod.TGame.EditObj.PopupValue = 5
                    rc.AddCommand(5, 14)
                    game.EditObj.MyDelegate = AddressOf PopUpRefresh 'When popup is closed, these window need refresh
                    game.EditObj.MapSelected = game.EditObj.OrderMap
                    game.EditObj.TempCoordList = New CoordList
                Else
                    DrawMod.TGame.EditObj.PopupValue = 5
                    rc.AddCommand(5, 14)
                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                End If
                rc.SetFlag(True)
                Return rc
            ElseIf form3_data1 = 36 Then 'build road
                ' The road-building sound plays whenever sound is on, before the result is
                ' checked; only a successful order recomputes the location production prognosis
                ' and opens the popup.
                If game.EditObj.SoundOn = True Then
                    PlayAWave(game.AppPath & "sound/building.wav", game.EditObj)
                End If
                If form3_orderResult.OK = True Then
                    game.EditObj.TempCoordList = New CoordList
                    game.ProcessingObj.LocationProductionPrognosis()
                    DrawMod.TGame.EditObj.PopupValue = 5
                    rc.AddCommand(5, 14)
                    game.EditObj.MyDelegate = AddressOf PopUpRefresh 'When popup is closed, these window need refresh
                End If
                rc.SetFlag(True)
                Return rc
            End If
        End If

        ' Also clears a stale hover when the mouse left the window without a move event inside it,
        ' for example after a fast exit.
        If cardhover > -1 And MouseInThisWindow = False Then
            cardhover = -1
            dostuff()
            rc.SetFlag(True)
        End If

        Return rc

    End Function


    ''' <summary>
    ''' Rebuilds the complete panel. It removes every sub-part of the previous pass, clears the
    ''' mouse areas, closes sections that exceed the open limit, clears the bitmap and collects the
    ''' combat history rows for the selected hex. It then draws exactly one of the three modes.
    ''' Every button ID field is reassigned here, so callers must rebuild after any change to the
    ''' selection, the section flags or the standing orders, or clicks will be matched against
    ''' outdated IDs.
    ''' </summary>
    Sub dostuff()
        Dim n, m, o As Int32

        'SET DEFAULTS
        If attackButtonId > 0 Then
            ' Each stored ID is removed and reset to 0 so that the fields can be reused as flags
            ' in this pass; fields already at 0 are skipped because there is nothing to remove.
            RemoveSubPart(attackButtonId)
            attackButtonId = 0
        End If
        If artAttackButtonId > 0 Then
            RemoveSubPart(artAttackButtonId)
            artAttackButtonId = 0
        End If
        If attackButtonId2 > 0 Then
            RemoveSubPart(attackButtonId2)
            attackButtonId2 = 0
        End If
        If artAttackButtonId2 > 0 Then
            RemoveSubPart(artAttackButtonId2)
            artAttackButtonId2 = 0
        End If
        If TransportButtonId > 0 Then
            RemoveSubPart(TransportButtonId)
            TransportButtonId = 0
        End If
        If BattleGroupButtonId > 0 Then
            RemoveSubPart(BattleGroupButtonId)
            BattleGroupButtonId = 0
        End If
        If BlowBridgeButtonId > 0 Then
            RemoveSubPart(BlowBridgeButtonId)
            BlowBridgeButtonId = 0
        End If
        If infraButtonId > 0 Then
            RemoveSubPart(infraButtonId)
            infraButtonId = 0
        End If
        If HqUnitButtonId > 0 Then
            RemoveSubPart(HqUnitButtonId)
            HqUnitButtonId = 0
        End If
        If TransportButtonId2 > 0 Then
            RemoveSubPart(TransportButtonId2)
            TransportButtonId2 = 0
        End If
        If BattleGroupButtonId2 > 0 Then
            RemoveSubPart(BattleGroupButtonId2)
            BattleGroupButtonId2 = 0
        End If
        If BlowBridgeButtonId2 > 0 Then
            RemoveSubPart(BlowBridgeButtonId2)
            BlowBridgeButtonId2 = 0
        End If
        If infraButtonId2 > 0 Then
            RemoveSubPart(infraButtonId2)
            infraButtonId2 = 0
        End If
        If HqUnitButtonId2 > 0 Then
            RemoveSubPart(HqUnitButtonId2)
            HqUnitButtonId2 = 0
        End If
        If autoMoveButtonId > 0 Then
            RemoveSubPart(autoMoveButtonId)
            autoMoveButtonId = 0
        End If
        If autoMoveButtonId2 > 0 Then
            RemoveSubPart(autoMoveButtonId2)
            autoMoveButtonId2 = 0
        End If

        If expand1id > 0 Then
            RemoveSubPart(expand1id)
            expand1id = 0
        End If
        If expand2id > 0 Then
            RemoveSubPart(expand2id)
            expand2id = 0
        End If
        If expand3id > 0 Then
            RemoveSubPart(expand3id)
            expand3id = 0
        End If
        If expand4id > 0 Then
            RemoveSubPart(expand4id)
            expand4id = 0
        End If
        If expand5id > 0 Then
            RemoveSubPart(expand5id)
            expand5id = 0
        End If
        If expand6id > 0 Then
            RemoveSubPart(expand6id)
            expand6id = 0
        End If
        If expand7id > 0 Then
            RemoveSubPart(expand7id)
            expand7id = 0
        End If
        If expand1id2 > 0 Then
            RemoveSubPart(expand1id2)
            expand1id2 = 0
        End If
        If expand2id2 > 0 Then
            RemoveSubPart(expand2id2)
            expand2id2 = 0
        End If
        If expand3id2 > 0 Then
            RemoveSubPart(expand3id2)
            expand3id2 = 0
        End If
        If expand4id2 > 0 Then
            RemoveSubPart(expand4id2)
            expand4id2 = 0
        End If
        If expand5id2 > 0 Then
            RemoveSubPart(expand5id2)
            expand5id2 = 0
        End If
        If expand6id2 > 0 Then
            RemoveSubPart(expand6id2)
            expand6id2 = 0
        End If
        If expand7id2 > 0 Then
            RemoveSubPart(expand7id2)
            expand7id2 = 0
        End If
        If expand8id > 0 Then
            RemoveSubPart(expand8id)
            expand8id = 0
        End If
        If expand8id2 > 0 Then
            RemoveSubPart(expand8id2)
            expand8id2 = 0
        End If
        ' All ten slots of each option-button array are cleared, although only slots 1 to 6 are
        ' filled by the drawing code.
        For n = 0 To 9
            If SOmode(n) > 0 Then
                RemoveSubPart(SOmode(n))
                SOmode(n) = 0
            End If
            If SOretr(n) > 0 Then
                RemoveSubPart(SOretr(n))
                SOretr(n) = 0
            End If
            If SOsup(n) > 0 Then
                RemoveSubPart(SOsup(n))
                SOsup(n) = 0
            End If
            If SOrepl(n) > 0 Then
                RemoveSubPart(SOrepl(n))
                SOrepl(n) = 0
            End If
            If SOintercept(n) > 0 Then
                RemoveSubPart(SOintercept(n))
                SOintercept(n) = 0
            End If
        Next

        ' Drops every mouse area of the previous pass, so the AddMouse calls below start from an
        ' empty list and HandleMouseMove, HandleToolTip and HandleMouseClick only see areas of the
        ' current layout.
        ClearMouse()

        Dim i, j, v, g, userXPosition, userYPosition, ii, maxExpanded, u, e3, newy As Int32

        ' g is the extra screen height above 768, and maxExpanded allows one more open section per
        ' 148 pixels. On a 1080-pixel screen g = 312 and floor(312 / 148) = 2, so three sections
        ' may be open; at 768 only one may be. Below 768 the result can drop to 0.
        g = game.ScreenHeight - 768
        maxExpanded = (1 + Math.Floor(g / 148))
        e3 = 0
        ' Mode 2 counts its open unit sections 4 to 7 and, while the count is above the limit,
        ' closes the first open one in the order 4, 5, 6, 7, skipping lastOpened. The loop closes
        ' at most two per rebuild. Example: limit 1, sections 4 and 6 open, lastOpened 6, so
        ' section 4 is closed and e3 drops to 1. The flags live on game.EditObj, so the closing
        ' persists.
        If game.EditObj.rightSideBarMode = 2 Then
            If game.EditObj.Dc4_RightWindow_Expand4 = True Then e3 = e3 + 1
            If game.EditObj.Dc4_RightWindow_Expand5 = True Then e3 = e3 + 1
            If game.EditObj.Dc4_RightWindow_Expand6 = True Then e3 = e3 + 1
            If game.EditObj.Dc4_RightWindow_Expand7 = True Then e3 = e3 + 1
            For i = 1 To 2
                If e3 > maxExpanded Then
                    If game.EditObj.Dc4_RightWindow_Expand4 = True And lastOpened <> 4 Then
                        game.EditObj.Dc4_RightWindow_Expand4 = False
                        e3 = e3 - 1
                    ElseIf game.EditObj.Dc4_RightWindow_Expand5 = True And lastOpened <> 5 Then
                        game.EditObj.Dc4_RightWindow_Expand5 = False
                        e3 = e3 - 1
                    ElseIf game.EditObj.Dc4_RightWindow_Expand6 = True And lastOpened <> 6 Then
                        game.EditObj.Dc4_RightWindow_Expand6 = False
                        e3 = e3 - 1
                    ElseIf game.EditObj.Dc4_RightWindow_Expand7 = True And lastOpened <> 7 Then
                        game.EditObj.Dc4_RightWindow_Expand7 = False
                        e3 = e3 - 1
                    End If
                End If
            Next
        End If
        ' The same limit applies to the three hex sections. They are closed in the order 3, 2, 1,
        ' skipping the one held in lastOpened.
        If game.EditObj.rightSideBarMode = 3 Then
            If game.EditObj.Dc4_RightWindow_Expand1 = True Then e3 = e3 + 1
            If game.EditObj.Dc4_RightWindow_Expand2 = True Then e3 = e3 + 1
            If game.EditObj.Dc4_RightWindow_Expand3 = True Then e3 = e3 + 1
            For i = 1 To 2
                If e3 > maxExpanded Then
                    If game.EditObj.Dc4_RightWindow_Expand3 = True And lastOpened <> 3 Then
                        game.EditObj.Dc4_RightWindow_Expand3 = False
                        e3 = e3 - 1
                    ElseIf game.EditObj.Dc4_RightWindow_Expand2 = True And lastOpened <> 2 Then
                        game.EditObj.Dc4_RightWindow_Expand2 = False
                        e3 = e3 - 1
                    ElseIf game.EditObj.Dc4_RightWindow_Expand1 = True And lastOpened <> 1 Then
                        game.EditObj.Dc4_RightWindow_Expand1 = False
                        e3 = e3 - 1
                    End If
                End If
            Next
        End If

        ' Clears the bitmap to its background and takes a Graphics object on it; the object is
        ' disposed at the end of this method.
        NewBackGroundAndClearAll(w, h)
        Dim g3 As Graphics = Graphics.FromImage(OwnBitmap)
        Dim shift As Boolean
        shift = False
        ' In every drawn mode the whole panel first gets a black block with alpha 200, and the
        ' opaque section boxes are then painted on top of it.
        If game.EditObj.rightSideBarMode > 0 Then shift = True
        If shift = True Then DrawBlock(g3, 0, 0, w, h, 0, 0, 0, 200)

        Dim s, s2, s2a, s3, s3a, s4, s5, s6, s7 As String
        Dim tempo, tempo2, pic, px, py, alps, sfnumber, details, loopz, oldWidth, oldY, ap, currentreq As Int32
        s = "" 'return string
        ' Looks up the string list named by rule variable 485; a negative result means no such
        ' list, and the combat history collection below is skipped.
        v = Val(game.Data.RuleVar(485))
        v = game.HandyFunctionsObj.GetStringListByID(v)
        Dim s2List As New SimpleList
        Dim f1 As New SimpleStringList
        Dim turnfound, xfound, yfound As Int32

        Dim size As SizeF
        Dim loop2 As Int32
        Dim dataType, data1, data2, data3, data4, data5 As Int32
        Dim leaveLoop, foreignMods As Boolean

        If v >= 0 Then

            ' Scans the rows of that list for entries at the selected hex and the current turn.
            ' Columns 0 to 2 hold turn, x and y. Column 3 picks the icon (1 gives icon 4, 2 gives
            ' icon 5), columns 4 and 5 hold regime numbers, columns 7 and 8 a round and a turn,
            ' and column 9 the text shown.
            For loop2 = 0 To game.Data.StringListObj(v).Length
                xfound = Val(game.Data.StringListObj(v).Data(loop2, 1))
                If xfound = game.SelectX Then
                    yfound = Val(game.Data.StringListObj(v).Data(loop2, 2))
                    If yfound = game.SelectY Then
                        turnfound = Val(game.Data.StringListObj(v).Data(loop2, 0))
                        If turnfound = game.Data.Turn Then
                            data3 = Val(game.Data.StringListObj(v).Data(loop2, 3))
                            data2 = Val(game.Data.StringListObj(v).Data(loop2, 4))
                            data1 = Val(game.Data.StringListObj(v).Data(loop2, 5))
                            data4 = Val(game.Data.StringListObj(v).Data(loop2, 7))
                            data5 = Val(game.Data.StringListObj(v).Data(loop2, 8))
                            s6 = game.Data.StringListObj(v).Data(loop2, 9)
                            s3 = game.Data.RegimeObj(data2).Name
                            s3a = game.Data.RegimeObj(data1).Name
                            foreignMods = False
                            ' foreignMods is set when the row's round and turn (columns 7 and 8)
                            ' equal the current round and turn. Together with s4 = "OUR" this
                            ' drops the row further down.
                            If data4 = game.Data.Round And data5 = game.Data.Turn Then foreignMods = True
                            s4 = ""
                            If data2 = game.Data.Turn Then s4 = "OUR" Else s4 = "ENEMY"
                            leaveLoop = False

                            If data3 = 1 Then
                                ' The text gets " (r)" when the regime in column 4 equals the turn
                                ' in column 8, otherwise " (incp)".
                                If data2 = data5 Then s = s6 & " (r)" Else s = s6 & " (incp)"
                                dataType = 4
                            ElseIf data3 = 2 Then
                                If data2 = data5 Then s = s6 & " (r)" Else s = s6 & " (incp)"
                                dataType = 5
                            End If

                            If foreignMods = True And s4 = "OUR" Then leaveLoop = True
                            If leaveLoop = False Then
                                ' s2List and f1 are filled in parallel, one row each per entry:
                                ' s2List keeps the icon number as Id and the regime in Data1, and
                                ' f1 keeps the text. The Hex Combat History section in mode 3
                                ' reads both by the same index.
                                s2List.Add(dataType, 1, data2, 0, 0, 0, 0, False, False)
                                f1.Add(s, 1, 0, 0, 0, 0, 0, False, False)
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' Mode 1 draws the officer panel in a 300-pixel box whose height grows with the screen. It
        ' shows the commander's name and unit, three staff figures, a portrait, a row of variable
        ' icons and, when allowed, the commander's hand of action cards.
        If game.EditObj.rightSideBarMode = 1 Then
            Dim officerTopY, baseX As Int32
            ' e3 is reused here as the panel width of 300; officerTopY keeps the top edge so that
            ' the portrait can be centred against the text column later.
            ii = 10
            userYPosition = 10
            officerTopY = userYPosition
            e3 = 300

            Dim unitToUse, unitSelectedHistoricalID As Int32
            Dim counter As Int32

            unitToUse = game.EditObj.UnitSelected
            unitSelectedHistoricalID = -1

            Dim lvl As Coordinate
            ' lvl.x is the visibility level: 0 with no unit, 3 for own units, before round 1 or
            ' with fog of war off, and otherwise the recon-minus-hide result. Officer details need
            ' at least 2.
            If game.EditObj.UnitSelected = -1 Then
                lvl.x = 0
            ElseIf game.Data.UnitObj(unitToUse).Regime = game.Data.Turn Or (game.Data.Round = 0 Or Not game.Data.FOWOn) Then
                lvl.x = 3
            Else
                lvl = game.HandyFunctionsObj.GetReconMinusHide(unitToUse, game.Data.Turn)
            End If

            ' A unit that is not an HQ but has one is replaced by that HQ, so the panel shows the
            ' commander of the HQ above; an HQ shows its own commander. Visibility was judged on
            ' the selected unit, the data comes from the HQ.
            If unitToUse > -1 Then
                If game.Data.UnitObj(unitToUse).IsHQ = False Then
                    If game.Data.UnitObj(unitToUse).HQ > -1 Then unitToUse = game.Data.UnitObj(unitToUse).HQ
                End If
                unitSelectedHistoricalID = game.Data.UnitObj(unitToUse).Historical
            End If
            ' g becomes the box height, 425 plus the extra screen height, and newy its bottom
            ' edge. On a 1080-pixel screen g = 737 and newy = 747; the card rows below are fitted
            ' into the space above newy.
            g = 425 + (game.ScreenHeight - 768)
            newy = g + userYPosition

            'draws the bg
            DrawBlock(g3, ii, userYPosition, e3, g + 10, 0, 0, 0, 255)

            ' Without enough recon or without a historical record there is no officer to show; the
            ' same text appears further down when the record has no commander sprite.
            If lvl.x < 2 Or unitSelectedHistoricalID = -1 Then
                s = "No officer available"
                userYPosition = userYPosition + 40
                size = g3.MeasureString(s, game.BradatroFont8c)
                DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 35, userYPosition, Color.LightGray)
                userYPosition = userYPosition + 40
            End If

            If lvl.x > 1 And unitSelectedHistoricalID > -1 Then
                If game.Data.HistoricalUnitObj(unitSelectedHistoricalID).CommanderSpriteID < 0 Then
                    s = "No officer available"
                    userYPosition = userYPosition + 40
                    size = g3.MeasureString(s, game.BradatroFont8c)
                    DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 35, userYPosition, Color.LightGray)
                    userYPosition = userYPosition + 40
                Else

                    ' The text column starts at y = 22 and x = ii + 135, with ii moved to 5,
                    ' leaving room on the left for the portrait.
                    userYPosition = 22
                    baseX = ii
                    ii = ii - 5

                    s6 = game.Data.HistoricalUnitObj(unitSelectedHistoricalID).CommanderName
                    s5 = game.Data.UnitObj(unitToUse).Name
                    ' The name is measured wrapped to 155 pixels, and its height moves the
                    ' following lines down, so long names wrap without overlapping the "Commander
                    ' of" line.
                    Dim size2 As SizeF = g3.MeasureString(s6, game.BradatroFont6, 155)

                    DrawTextColouredConsoleMultiline(g3, s6, game.BradatroFont6, ii + 135, userYPosition, Color.White, 155, 50)
                    userYPosition = userYPosition + size2.Height + 3
                    DrawTextColouredConsoleMultiline(g3, "Commander of", game.BradatroFont8, ii + 135, userYPosition, Color.LightGray, 155, 50)
                    userYPosition = userYPosition + 15
                    size2 = g3.MeasureString(s5, game.BradatroFont8, 156)
                    DrawTextColouredConsoleMultiline(g3, s5, game.BradatroFont8, ii + 135, userYPosition, Color.WhiteSmoke, 155, 50)
                    userYPosition = userYPosition + size2.Height

                    Dim staffPoint, sneed, tempPercent, ic, staffHQ, staffMushroom, totalCP, officerStaff As Int32
                    Dim tempComBonus2, comXP As Int32

                    ' sneed is forced to at least 1, so every later staffPoint / sneed ratio
                    ' avoids a division by zero.
                    staffPoint = game.HandyFunctionsObj.GetStaffPoints(unitToUse)
                    sneed = game.HandyFunctionsObj.GetStaffNeeded(unitToUse)
                    If sneed = 0 Then sneed = 1
                    tempPercent = 40 * (staffPoint / sneed)
                    If tempPercent > 80 Then tempPercent = 80
                    staffHQ = game.Data.HistoricalUnitObj(unitSelectedHistoricalID).StaffSize
                    tempPercent = 40 * (staffHQ / sneed)
                    If tempPercent > 80 Then tempPercent = 80

                    ic = 0
                    staffMushroom = 0
                    totalCP = 0
                    ' staffMushroom is the officer's CombatMod, applied only when the record has
                    ' staff and is a staff unit (Type below 6, or any type when rule variable 927
                    ' is 0). It is scaled down when the troops need more staff than the officer
                    ' brings: CombatMod 20, StaffSize 50 and sneed 100 give 20 × 0.5 = 10.
                    If game.Data.UnitObj(unitToUse).Historical > -1 Then
                        If game.Data.HistoricalUnitObj(unitSelectedHistoricalID).StaffSize > 0 Then
                            If game.Data.HistoricalUnitObj(unitSelectedHistoricalID).Type < 6 Or game.Data.RuleVar(927) = 0 Then 'STAFF UNIT
                                If sneed > game.Data.HistoricalUnitObj(unitSelectedHistoricalID).StaffSize Then
                                    staffMushroom = game.Data.HistoricalUnitObj(unitSelectedHistoricalID).CombatMod * Math.Min(1, game.Data.HistoricalUnitObj(unitSelectedHistoricalID).StaffSize / sneed)
                                Else
                                    staffMushroom = game.Data.HistoricalUnitObj(unitSelectedHistoricalID).CombatMod
                                End If
                            Else
                                staffMushroom = 0
                            End If
                        End If
                    End If
                    ' totalCP sums StaffPts × Qty over the unit's subformations. counter sums the
                    ' same weighted by Xp / 100, by StaffCombatMod and by the staff ratio, capped
                    ' at 1. Because counter is an Int32, each term is rounded as it is added.
                    If game.Data.UnitObj(unitToUse).SFCount > -1 Then
                        For i = 0 To game.Data.UnitObj(unitToUse).SFCount
                            totalCP = totalCP + game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unitToUse).SFList(i)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unitToUse).SFList(i)).Qty
                            counter += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unitToUse).SFList(i)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(unitToUse).SFList(i)).Qty * (game.Data.SFObj(game.Data.UnitObj(unitToUse).SFList(i)).Xp / 100) * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unitToUse).SFList(i)).Type).StaffCombatMod * Math.Min(1, staffPoint / sneed)
                        Next
                    End If
                    ' tempComBonus2 is the XP-weighted staff bonus as a percentage: one
                    ' subformation with StaffPts 1, Qty 10, Xp 50, StaffCombatMod 0.2 and full
                    ' staff gives counter 1 and totalCP 10, so 100 × 1 / 10 = 10%. No staff points
                    ' give 0.
                    If totalCP > 0 Then tempComBonus2 = 100 * (counter / totalCP) Else tempComBonus2 = 0
                    ' comXP raises the staff bonus by the officer's percentage, for example 10 ×
                    ' (100 + 10) / 100 = 11. The base bonus, 100 × rule variable 140 × the capped
                    ' staff ratio, is then added to both totals.
                    comXP = tempComBonus2 * ((100 + staffMushroom) / 100)

                    tempComBonus2 = tempComBonus2 + CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staffPoint / sneed))
                    officerStaff = game.HandyFunctionsObj.GetStaffCombatMod(unitToUse)
                    comXP = comXP + CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staffPoint / sneed))

                    ' The three figure boxes are only drawn for the current regime's own units or
                    ' with fog of war off; other viewers see only the name and the portrait.
                    If game.Data.UnitObj(unitToUse).Regime = game.Data.Turn Or Not game.Data.FOWOn Then
                        userYPosition = userYPosition + 4
                        s = "Combat"
                        s2 = "bonus"
                        s3 = comXP.ToString & "%"
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 135, userYPosition, Color.LightGray)
                        DrawTextColouredBradatro(g3, s2, game.BradatroFont8c, ii + 135, userYPosition + 15, Color.LightGray)
                        DrawTextColouredBradatroCenter(g3, s3, game.BradatroFont8b, ii + 135 + 20, userYPosition + 30, Color.WhiteSmoke)

                        ' tempo recovers the staff-only part by subtracting the base bonus again,
                        ' and tempo2 is that part after the officer percentage; both only feed the
                        ' tooltip text.
                        tempo = tempComBonus2 - CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staffPoint / sneed))
                        tempo2 = ((100 + staffMushroom) / 100) * (tempComBonus2 - CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staffPoint / sneed)))
                        ' The tooltip mentions the officer-skill increase only under the same
                        ' staff-unit condition that produced staffMushroom; other HQ types get the
                        ' wording without it.
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(unitToUse).Historical).Type < 6 Or game.Data.RuleVar(927) = 0 Then
                            AddMouse(New Rectangle(ii + 133, userYPosition, 45, 45), "", "Total combat bonus for units" & vbNewLine & "under direct command of this officer." & vbNewLine & _
    "Base bonus for full staff complement: " & Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staffPoint / sneed)))) & "%." & vbNewLine & "Staff bonus (based on staff XP) is: " & Trim(Str(tempo)) & "%. " & vbNewLine & "Staff bonus is increased with " & Trim(Str(staffMushroom)) & "% for officer skill." & vbNewLine & _
    "Resulting in a modified staff bonus of " & Trim(Str(tempo2)) & "%." & vbNewLine & "Base bonus and modified staff bonus are added up. " & vbNewLine & "And results in " & Trim(Str(comXP)) & "% total bonus.")
                        Else
                            AddMouse(New Rectangle(ii + 133, userYPosition, 45, 45), "", "Total combat bonus for units" & vbNewLine & "under direct command of this HQ." & vbNewLine & "Keep in mind that officers in HQs above the lowest level do not give any combat bonus." & vbNewLine & "Base bonus for full staff complement: " & Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, staffPoint / sneed)))) & "%." & vbNewLine & "Staff bonus (based on staff XP) is: " & Trim(Str(tempo)) & "%. " & vbNewLine & "Base bonus and staff bonus are added up. " & vbNewLine & "And results in " & Trim(Str(comXP)) & "% total bonus.")
                        End If


                        ' The three 45-by-45 figure boxes stand side by side, each with a tooltip
                        ' area; ii advances 55 and then 52 pixels.
                        ii = ii + 55
                        s = "Off:Stf"
                        s2 = "ratio"

                        ' Officer-to-staff ratio: the officer's StaffSize divided by the HQ's
                        ' staff points, rounded to two decimals.
                        s3 = Trim(Str(Math.Round(game.Data.HistoricalUnitObj(unitSelectedHistoricalID).StaffSize / staffPoint, 2)))
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 135, userYPosition, Color.LightGray)
                        DrawTextColouredBradatro(g3, s2, game.BradatroFont8c, ii + 135, userYPosition + 15, Color.LightGray)
                        DrawTextColouredBradatroCenter(g3, s3, game.BradatroFont8b, ii + 135 + 20, userYPosition + 30, Color.WhiteSmoke)
                        AddMouse(New Rectangle(ii + 133, userYPosition, 45, 45), "", "Officer staff points: " & game.Data.HistoricalUnitObj(unitSelectedHistoricalID).StaffSize.ToString & vbNewLine & "Staff points at HQ: " & staffPoint.ToString)

                        ii = ii + 52
                        s = "Stf:Trp"
                        s2 = "ratio"
                        ' Staff-to-troops ratio: 60 staff points for 80 power points show as 0.75.
                        s3 = Trim(Str(Math.Round(staffPoint / sneed, 2)))
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 135, userYPosition, Color.LightGray)
                        DrawTextColouredBradatro(g3, s2, game.BradatroFont8c, ii + 135, userYPosition + 15, Color.LightGray)
                        DrawTextColouredBradatroCenter(g3, s3, game.BradatroFont8b, ii + 135 + 20, userYPosition + 30, Color.WhiteSmoke)
                        AddMouse(New Rectangle(ii + 133, userYPosition, 45, 45), "", "Staff points: " & staffPoint.ToString & vbNewLine & "Power points under command: " & sneed.ToString)


                    End If

                    'officer portrait
                    ic = 0

                    ' The portrait is centred against the text column: tempPercent is the text
                    ' height minus the 128-pixel portrait, and half of it is added to the top. If
                    ' the text ends at y = 150, then 150 - 10 - 128.04 stores as 12 and the
                    ' portrait top becomes 10 + 16 + 6 = 32.
                    ii = baseX
                    userYPosition = userYPosition + 45
                    tempPercent = userYPosition - officerTopY - 128.04
                    DrawOfficer(g3, unitSelectedHistoricalID, ii + 12, officerTopY + 16 + CInt(tempPercent / 2), 117, 128)
                    ' MouseData 50 marks the portrait; HandleMouseClick opens the officer popup
                    ' for it.
                    AddMouse(New Rectangle(ii + 12, officerTopY + 16 + CInt(tempPercent / 2), 117, 128), s6, "Click for more information", 50)

                    userYPosition = userYPosition + 23
                    ii = 30

                    Dim xfd As Int32
                    ' Lays out the record's variable icons from x = 30 in 35-pixel steps until x
                    ' reaches 270, so at most seven fit, or until ic passes HisVarCount. Hidden
                    ' entries do not take a slot, because ii only advances when an icon is drawn.
                    Do While ii < 270
                        If game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HisVarCount >= ic Then
                            leaveLoop = True
                            ' An entry is hidden when its type is 99 or below and TempString(1400
                            ' + type) is "1", or when its small picture's name contains "trans.";
                            ' a shown entry also needs a NATO symbol or a small picture.
                            If game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HisVarType(ic) <= 99 Then
                                If game.Data.TempString(1400 + game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HisVarType(ic)) = "1" Then leaveLoop = False
                            End If
                            If game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HisVarSmall(ic) > -1 Then
                                If InStr(game.Data.SmallPicName(game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HisVarSmall(ic)), "trans.") > 0 Then leaveLoop = False
                            End If
                            If leaveLoop = True And (game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HisVarNato(ic) > 0 Or game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HisVarSmall(ic) > -1) Then

                                s = Trim(Str(game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HisVarValue(ic)))
                                size = g3.MeasureString(s, game.BradatroFont8b)
                                ' The value text is centred on ii, and the icon is drawn from the
                                ' same left edge xfd above it.
                                xfd = ii - (size.Width / 2)
                                DrawTextColouredBradatro(g3, s, game.BradatroFont8b, xfd, userYPosition + 19, Color.White)

                                If game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HisVarSmall(ic) > -1 Then
                                    DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HisVarSmall(ic))), xfd, userYPosition)
                                Else
                                    ' Only NATO indices below UBound(game.NATO) are drawn; others
                                    ' leave the icon out but still show the value.
                                    If game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HisVarNato(ic) < UBound(game.NATO) Then
                                        DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.NATO(game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HisVarNato(ic))), xfd, userYPosition)
                                    End If
                                End If

                                ' Explanations from TempString(1200 + type) are only attached for
                                ' the viewer's own units.
                                If game.Data.Turn = game.Data.UnitObj(unitToUse).Regime Then
                                    AddMouse(New Rectangle(xfd, userYPosition, 35, 50), "", game.Data.TempString(1200 + game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HisVarType(ic)))
                                End If

                                ii = ii + 35
                            End If
                        Else
                            Exit Do
                        End If
                        ic = ic + 1
                    Loop

                    ii = baseX
                    ' Moves 43 pixels below the icon row to where the action cards start.
                    userYPosition = userYPosition + 15

                    userYPosition = userYPosition + 28
                    Dim cardRowStep, staffCommandLevel, cardToShowDeck As Int32
                    Dim blockOfficer, showingDeck As Boolean

                    staffCommandLevel = 0

                    oldWidth = 290
                    ' oldY is the height left between the card area's top and the box bottom newy;
                    ' the card rows are spaced to fit it.
                    oldY = newy - userYPosition

                    ' staffCommandLevel 1 shows the hand. That happens with fog of war off, for
                    ' own or allied units, with no unit and before round 1; otherwise the hand
                    ' stays hidden.
                    If game.Data.FOWOn = False Then
                        staffCommandLevel = 1
                    End If
                    If unitToUse > -1 Then
                        If game.Data.Turn = game.Data.UnitObj(unitToUse).Regime Then
                            staffCommandLevel = 1
                        End If
                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(unitToUse).Regime) = True Then
                            staffCommandLevel = 1
                        End If
                    End If
                    If unitToUse = -1 Then
                        staffCommandLevel = 1
                    End If
                    If game.Data.Round = 0 Then
                        staffCommandLevel = 1
                    End If
                    ' ic now holds the number of hand cards.
                    ic = game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCardCounter + 1

                    blockOfficer = False
                    If game.ScreenHeight >= 1080 Then blockOfficer = True
                    blockOfficer = False

                    If blockOfficer = True Then
                        cardRowStep = (oldY - 270) / Math.Max(1, ic - 1)
                        If cardRowStep > 270 Then cardRowStep = 270
                    Else
                        ' The available height is shared among ceil((ic + 2) / 2) rows, capped at
                        ' 150 pixels per row. Five cards and oldY = 450 give ceil(3.5) = 4 rows
                        ' and a step of 112.
                        cardRowStep = oldY / Math.Max(1, Math.Ceiling((ic + 2) / 2))
                        If cardRowStep > 150 Then cardRowStep = 150
                    End If

                    If staffCommandLevel = 1 Then
                        ' cardhover below 7000 is treated as a hand index. If it points past the
                        ' last hand card, for example after the hand shrank, it is pulled back to
                        ' that card. Values below 5000, such as -1, leave cardToShowDeck at -1 so
                        ' that no card is highlighted.
                        cardToShowDeck = -1
                        showingDeck = False
                        If cardhover < 7000 Then
                            If cardhover - 5000 > game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCardCounter Then
                                cardhover = game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCardCounter + 5000
                            End If
                            If cardhover >= 5000 Then cardToShowDeck = game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCard(cardhover - 5000)
                        Else
                            ' A deck hover (7000 and above) looks up the card among the deck
                            ' cards, and showingDeck records that the highlight comes from the
                            ' deck.
                            cardToShowDeck = game.Data.HistoricalUnitObj(unitSelectedHistoricalID).DeckCard(cardhover - 7000)
                            showingDeck = True
                        End If

                        ' staffMushroom is reused as the last hand index to draw; j runs from 0 up
                        ' to and including that value.
                        staffMushroom = Math.Min(15, game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCardCounter) 'max 15 cards around officer
                        xfd = ii + 12
                        newy = userYPosition
                        ' xfd and newy start at the top-left card slot and move as j goes up.
                        For j = 0 To staffMushroom
                            If blockOfficer = False Then
                                ' Two cards per row: odd j sits at x + 130 beside the previous
                                ' card, and even j above 0 starts a new row cardRowStep lower.
                                If (j + 2) Mod 2 > 0 Then
                                    xfd = ii + 130
                                Else
                                    If j > 0 Then
                                        newy = newy + cardRowStep
                                        xfd = ii + 12
                                    End If
                                End If
                                staffHQ = 0
                                ' The comparison is by card number, so every hand copy of the
                                ' hovered card is drawn through DrawMod.Draw with the factors 0.2,
                                ' 0.2, 0.2 and 1.0; the other cards are drawn plain.
                                If cardToShowDeck = game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCard(j) Then
                                    staffHQ = 1
                                    DrawMod.Draw(g3, game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(unitToUse).Regime, game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCard(j), -1, 2), xfd, newy, 0.2, 0.2, 0.2, 1.0)
                                ElseIf cardToShowDeck <> game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCard(j) Then
                                    staffHQ = 1
                                    DrawMod.DrawSimple(g3, game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(unitToUse).Regime, game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCard(j), -1, 2), xfd, newy)
                                End If
                                ' Each card's 105-by-147 mouse area carries 5000 plus its hand
                                ' index, the value that HandleMouseMove tracks as hover and
                                ' HandleMouseClick uses to open the card popup.
                                AddMouse(New Rectangle(xfd, newy, 105, 147), "HAND CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCard(j)).Text & vbNewLine & vbNewLine & game.Data.ActionCardObj(game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCard(j)).MouseOver & vbNewLine & vbNewLine & "Click for popup and choice to play it.", 5000 + j)
                            Else
                                xfd = ii + 50
                                staffHQ = 0
                                If cardToShowDeck = game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCard(j) Then
                                    staffHQ = 1
                                    DrawMod.Draw(g3, game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(unitToUse).Regime, game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCard(j), -1, 1), xfd, newy, 0.2, 0.2, 0.2, 1.0)
                                ElseIf cardToShowDeck <> game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCard(j) Then
                                    staffHQ = 1
                                    DrawMod.DrawSimple(g3, game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(unitToUse).Regime, game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCard(j), -1, 1), xfd, newy)
                                End If
                                AddMouse(New Rectangle(xfd, newy, 190, 266), "HAND CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCard(j)).Text & vbNewLine & vbNewLine & game.Data.ActionCardObj(game.Data.HistoricalUnitObj(unitSelectedHistoricalID).HandCard(j)).MouseOver & vbNewLine & vbNewLine & "Click for popup and choice to play it.", 5000 + j)
                                newy = newy + cardRowStep
                            End If
                        Next
                    End If
                End If

            End If
            userYPosition = officerTopY + 155
            userYPosition = userYPosition + 3
        End If

        ' Mode 2 draws the selected unit. From top to bottom it shows a landscape picture with the
        ' unit's sprite, the name and coordinates, two rows of order buttons, and four collapsible
        ' sections: detail stats, weight and carry, replacements, and standing orders.
        If game.EditObj.rightSideBarMode = 2 Then
            ii = 10
            userXPosition = 10
            userYPosition = 10

            Dim picHeight, picWidth, cn, skyOffset As Int32
            Dim unitRecon As Coordinate
            ' Each picture layer takes a 420-by-200 cell from its sheet, starting at (px × 420, py
            ' × 240 + 40), and scales it into 300 by 171. Cell px = 2, py = 1 starts at (840,
            ' 280).
            picWidth = 300
            picHeight = 171
            v = 200
            cn = 40

            ' The negative sky offset moves the picture up by 57 pixels, and the clip cuts it 97
            ' pixels high (171 - 57 - 17), so only the middle band with the unit is visible.
            skyOffset = -57
            userXPosition = userYPosition
            ' loopz is reused as the landscape type of the selected hex on map 0, which picks the
            ' picture layers.
            loopz = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LandscapeType

            g3.SetClip(New Rectangle(ii, userXPosition, picWidth, picHeight + skyOffset - 17))
            u = game.EditObj.UnitSelected
            ' unitRecon.x uses the same scale as lvl in mode 1. Below 1 means not spotted, 1
            ' unknown, 2 named, and 3 or more full details.
            If game.EditObj.UnitSelected = -1 Then
                unitRecon.x = 0
            ElseIf game.Data.UnitObj(u).Regime = game.Data.Turn Or (game.Data.Round = 0 Or Not game.Data.FOWOn) Then
                unitRecon.x = 3
            Else
                unitRecon = game.HandyFunctionsObj.GetReconMinusHide(u, game.Data.Turn)
            End If

            ' Layers are only drawn when rule variable 845 is above 0, in the order sky,
            ' background, weather background, unit sprite, foreground, weather foreground, so the
            ' unit sits between the back and front layers.
            If game.Data.RuleVar(845) > 0 Then
                pic = game.Data.LandscapeTypeObj(loopz).NewGfxSkyEventPic
                px = game.Data.LandscapeTypeObj(loopz).NewGfxSkyX
                py = game.Data.LandscapeTypeObj(loopz).NewGfxSkyY
                If pic > -1 Then
                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.EventPicNr(pic)), New Rectangle(px * 420, py * 240 + cn, 420, v), New Rectangle(ii, userXPosition + skyOffset, picWidth, picHeight))
                End If
                pic = game.Data.LandscapeTypeObj(loopz).NewGfxBackgroundEventPic
                px = game.Data.LandscapeTypeObj(loopz).NewGfxBackgroundX
                py = game.Data.LandscapeTypeObj(loopz).NewGfxBackgroundY
                If pic > -1 Then
                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.EventPicNr(pic)), New Rectangle(px * 420, py * 240 + cn, 420, v), New Rectangle(ii, userXPosition + skyOffset, picWidth, picHeight))
                End If
                pic = game.Data.LandscapeTypeObj(loopz).NewGfxWeatherBackgroundEventPic
                px = game.Data.LandscapeTypeObj(loopz).NewGfxWeatherBackgroundX
                py = game.Data.LandscapeTypeObj(loopz).NewGfxWeatherBackgroundY
                If pic > -1 Then
                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.EventPicNr(pic)), New Rectangle(px * 420, py * 240 + cn, 420, v), New Rectangle(ii, userXPosition + skyOffset, picWidth, picHeight))
                End If
                If u > -1 Then
                    Dim loc9 As Coordinate
                    Dim typex, typey, typez As Int32
                    ' GetMoveTypeLogo returns the subformation to show in y, or -1 when none; its
                    ' type picks the sideways sprite sheet and its People value goes to
                    ' DrawWithArtCode.
                    loc9 = game.HandyFunctionsObj.GetMoveTypeLogo(u, unitRecon, True)
                    If loc9.y > -1 Then
                        typez = game.Data.SFObj(loc9.y).Type
                        typex = game.Data.SFTypeObj(typez).SidewaysSpriteID
                        typey = game.Data.SFObj(loc9.y).People
                        ' For mirrored regimes the sprite is flipped inside its own box. The
                        ' matrix maps x to 2 × ii + picWidth - x, so with ii = 10 the left edge 10
                        ' lands at 310 and 310 lands at 10. The transform is reset at once, so
                        ' later drawing is not mirrored.
                        If game.Data.RegimeObj(game.Data.UnitObj(u).Regime).Mirror = True Then
                            Dim myMatrix As New System.Drawing.Drawing2D.Matrix
                            myMatrix.Scale(-1.0F, 1.0F)
                            myMatrix.Translate(-(2 * ii + picWidth), 0)
                            g3.Transform = myMatrix
                            DrawMod.DrawWithArtCode(g3, BitmapStore.GetBitmap(typex), 420, 240, typez, typey, ii, userXPosition + skyOffset + 15, picWidth, picHeight)
                            g3.ResetTransform()
                        Else
                            DrawMod.DrawWithArtCode(g3, BitmapStore.GetBitmap(typex), 420, 240, typez, typey, ii, userXPosition + skyOffset + 15, picWidth, picHeight)
                        End If

                    End If
                End If

                pic = game.Data.LandscapeTypeObj(loopz).NewGfxForegroundEventPic
                px = game.Data.LandscapeTypeObj(loopz).NewGfxForegroundX
                py = game.Data.LandscapeTypeObj(loopz).NewGfxForegroundY
                If pic > -1 Then
                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.EventPicNr(pic)), New Rectangle(px * 420, py * 240 + cn, 420, v), New Rectangle(ii, userXPosition + skyOffset, picWidth, picHeight))
                End If
                pic = game.Data.LandscapeTypeObj(loopz).NewGfxWeatherForegroundEventPic
                px = game.Data.LandscapeTypeObj(loopz).NewGfxWeatherForegroundX
                py = game.Data.LandscapeTypeObj(loopz).NewGfxWeatherForegroundY
                If pic > -1 Then
                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.EventPicNr(pic)), New Rectangle(px * 420, py * 240 + cn, 420, v), New Rectangle(ii, userXPosition + skyOffset, picWidth, picHeight))
                End If
            End If
            ' Removes the clip before the name bar and the frame are drawn across the full width.
            g3.ResetClip()
            DrawBlock(g3, ii, userXPosition + picHeight + skyOffset, 300, 30, 0, 0, 0, 255)
            DrawDc4TroopFrame(OwnBitmap, BackBitmap, g3, ii - 1, userYPosition - 2, picWidth + 2, picHeight + 2 + (skyOffset - 17))

            ' y now sits below the visible picture band: 10 + 171 - 57 - 17 + 5 = 112.
            userYPosition = userYPosition + picHeight + skyOffset - 17 + 5

            ' The title follows the recon level: below 1 the unit is not spotted, 1 shows it as
            ' unknown, and from 2 upward the unit's name appears.
            If game.EditObj.UnitSelected = -1 Or unitRecon.x < 1 Then
                s = "No unit spotted"
            ElseIf unitRecon.x = 1 Then
                s = "Unknown unit"
            Else
                s = game.Data.UnitObj(game.EditObj.UnitSelected).Name
            End If
            ' Only the first character is upper-cased; an empty title stays empty.
            s = Left(s, 1).ToUpper & Mid(s, 2)
            size = g3.MeasureString(s, game.BradatroFont6)
            tempo = size.Width
            s5 = game.SelectX.ToString & "," & game.SelectY.ToString
            size = g3.MeasureString(s5, game.BradatroFont8c)
            tempo2 = size.Width

            ' Name and coordinates are centred together around x = ii + 150: a 100-pixel name with
            ' 40-pixel coordinates starts at 160 - 70 = 90, with the coordinates at 190.
            DrawTextColouredBradatro(g3, s, game.BradatroFont6, ii + 150 - ((tempo + tempo2) / 2), userYPosition, Color.WhiteSmoke)
            DrawTextColouredBradatro(g3, s5, game.BradatroFont8c, ii + 150 - ((tempo + tempo2) / 2) + tempo, userYPosition + 2, Color.LightGray)
            userYPosition = userYPosition + 24

            userYPosition = userYPosition + 3
            DrawBlock(g3, ii, userYPosition, 300, 64, 0, 0, 0, 255)
            s5 = ""
            s = ""
            s3 = ""
            Dim s15, s16, s17 As String
            s15 = ""
            s16 = ""
            s17 = ""
            ' Decides which buttons are enabled by setting their fields to 1, and stores a reason
            ' for each disabled one, used as its tooltip: s5 for blow bridge, s for transport, s3
            ' for HQ switch, s17 for building, s15 for battle group and s16 for auto movement.
            If game.EditObj.UnitSelected > -1 And unitRecon.x > 0 Then
                If game.Data.Round > 0 And game.SelectX > -1 Then
                    If game.HandyFunctionsObj.CanWeBlowBridge(game.SelectX, game.SelectY, game.EditObj.MapSelected) = True Then
                        If game.HandyFunctionsObj.GetBlowBridgePts(game.EditObj.UnitSelected) > 0 Then
                            ' Blowing a bridge needs a bridge in the hex, blow-bridge points and
                            ' at least 50 action points on the unit's lowest value.
                            If game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected) > 49 Then
                                BlowBridgeButtonId = 1
                            Else
                                BlowBridgeButtonId = 0
                                s5 = "You need at least 50 Action Pts for an attempt."
                            End If
                        Else
                            BlowBridgeButtonId = 0
                            s5 = "Unit does not have capability to blow bridge."
                        End If
                    Else
                        BlowBridgeButtonId = 0
                        s5 = "No bridge is present in this hex."
                    End If
                End If

                If game.Data.Round > 0 And game.SelectX > -1 Then
                    ' Transport exists only when rule variable 474 is above 0 and Product is 6 or
                    ' more; the battle group button below uses rule variable 475 in the same way.
                    If game.Data.RuleVar(474) > 0 And game.Data.Product >= 6 Then
                        If game.HandyFunctionsObj.CanTransport(game.EditObj.UnitSelected) = True Then
                            TransportButtonId = 1
                        Else
                            s = "Unit is not capable of Transporting other Units."
                        End If
                    End If
                End If

                If game.Data.Round > 0 And game.SelectX > -1 Then
                    If game.Data.RuleVar(475) > 0 And game.Data.Product >= 6 Then
                        BattleGroupButtonId = 1
                    End If
                End If

                ' The HQ switch is offered when rule variable 521 is 0, but is disabled again when
                ' its extra cost exceeds the regime's ResPts, except in tutorial mode.
                If game.Data.RuleVar(521) = 0 Then 'hqswitch
                    HqUnitButtonId = 1
                End If

                If game.Data.Turn > -1 Then
                    If game.HandyFunctionsObj.ExtraHQSwitchPPCost(game.EditObj.UnitSelected) > game.Data.RegimeObj(game.Data.Turn).ResPts And Not game.EditObj.TutMode Then
                        HqUnitButtonId = 0
                        s3 = "You dont have the required " & Str(game.HandyFunctionsObj.ExtraHQSwitchPPCost(game.EditObj.UnitSelected)) & " PP to switch the HQ of this unit."
                    End If
                End If

                ' Building needs engineer points, the CanUnitInfra test and at least one action
                ' point; the reason text for a failed CanUnitInfra depends on rule variable 483
                ' and Product.
                If game.Data.Round > 0 Then
                    If game.HandyFunctionsObj.GetUnitEP(game.EditObj.UnitSelected) > 0 Then
                        If game.HandyFunctionsObj.CanUnitInfra(game.EditObj.UnitSelected) = True Then
                            If game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected) > 0 Then
                                infraButtonId = 1
                            Else
                                infraButtonId = 0
                                s17 = "Unit has 0 action points."
                            End If
                        Else
                            infraButtonId = 0
                            If game.Data.RuleVar(483) > 0 And game.Data.Product >= 6 Then
                                s17 = "Unit does not have the EP required."
                            Else
                                s17 = "Unit does not have EP required or other side of river is enemy hex."
                            End If
                        End If
                    Else
                        infraButtonId = 0
                        s17 = "Unit has no engineer points."
                    End If
                End If

                If game.Data.RuleVar(83) > 0 Then
                    autoMoveButtonId = 1
                End If

                ' Units of another regime get every button disabled with the same reason,
                ' overriding the checks above.
                If game.Data.UnitObj(game.EditObj.UnitSelected).Regime <> game.Data.Turn Then
                    HqUnitButtonId = 0
                    autoMoveButtonId = 0
                    infraButtonId = 0
                    TransportButtonId = 0
                    BattleGroupButtonId = 0
                    BlowBridgeButtonId = 0
                    s5 = "Not a friendly Unit"
                    s17 = "Not a friendly Unit"
                    s = "Not a friendly Unit"
                    s3 = "Not a friendly Unit"
                    s15 = "Not a friendly Unit"
                    s16 = "Not a friendly Unit"
                End If

            Else
                ' With no unit selected, or a unit not spotted, every button is disabled.
                HqUnitButtonId = 0
                infraButtonId = 0
                autoMoveButtonId = 0
                TransportButtonId = 0
                BattleGroupButtonId = 0
                BlowBridgeButtonId = 0
                s5 = "No Unit selected"
                s17 = "No Unit selected"
                s = "No Unit selected"
                s3 = "No Unit selected"
                s15 = "No Unit selected"
                s16 = "No Unit selected"
            End If

            ' Supply layer mode overrides everything before it and disables all unit buttons.
            If game.EditObj.LayerSupplyOn = True Then
                HqUnitButtonId = 0
                infraButtonId = 0
                autoMoveButtonId = 0
                TransportButtonId = 0
                BattleGroupButtonId = 0
                BlowBridgeButtonId = 0
                s5 = "Impossible while in supply layer mode"
                s17 = "Impossible while in supply layer mode"
                s = "Impossible while in supply layer mode"
                s3 = "Impossible while in supply layer mode"
                s15 = "Impossible while in supply layer mode"
                s16 = "Impossible while in supply layer mode"
            End If

            ' alps, rule variable 458 capped at 2, widens each button by 33 pixels per step.
            ' sfnumber advances by 1 + alps per button, and x = -18 + sfnumber × 33. With alps = 1
            ' the buttons are 62 wide, at x = 15 and x = 81.
            alps = Val(game.Data.RuleVar(458))
            If alps > 2 Then alps = 2
            tempo = alps * 33
            sfnumber = 0
            details = -18
            loopz = userYPosition + 2
            ' First button row: battle group, transport and HQ switch. Enabled buttons store their
            ' ID in the main field and take the final AddSubPart argument 1. Disabled ones go to
            ' the field ending in 2 with argument 0 and the reason text as tooltip.
            If game.Data.RuleVar(475) > 0 Then
                If BattleGroupButtonId > 0 Then
                    sfnumber = sfnumber + 1
                    BattleGroupButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONTRANSFER, "Micro", 0, "Click to create Battlegroup, Scrap or Transfer", OwnBitmap, details + (sfnumber * 33), loopz, 1, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 1)
                    sfnumber = sfnumber + alps
                Else
                    sfnumber = sfnumber + 1
                    BattleGroupButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONTRANSFER, "Micro", 1, s15, OwnBitmap, details + (sfnumber * 33), loopz, 1, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 0)
                    sfnumber = sfnumber + alps
                End If
            End If

            If game.Data.RuleVar(474) > 0 Then
                If TransportButtonId > 0 Then
                    sfnumber = sfnumber + 1
                    TransportButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONLOAD, "Trnp", 0, "Click to attach Units for Transport", OwnBitmap, details + (sfnumber * 33), loopz, 1, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 1)
                    sfnumber = sfnumber + alps
                Else
                    sfnumber = sfnumber + 1
                    TransportButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONLOAD, "Trnp", 1, s, OwnBitmap, details + (sfnumber * 33), loopz, 1, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 0)
                    sfnumber = sfnumber + alps
                End If
            End If

            ' The HQ switch is only clickable outside tutorial orders or during tutorial order 3.
            If HqUnitButtonId > 0 And (game.EditObj.TutOrder = -1 Or game.EditObj.TutOrder = 3) Then
                sfnumber = sfnumber + 1
                HqUnitButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONHQUNIT, "HQ", 0, "Set Units HQ", OwnBitmap, details + (sfnumber * 33), loopz, 1, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 1)
                sfnumber = sfnumber + alps
            Else
                sfnumber = sfnumber + 1
                ' During a tutorial order the disabled buttons' tooltips are blanked.
                If game.EditObj.TutOrder > -1 Then s3 = ""
                HqUnitButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONHQUNIT, "HQ", 1, s3, OwnBitmap, details + (sfnumber * 33), loopz, 1, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 0)
                sfnumber = sfnumber + alps
            End If

            ' Second row, 32 pixels lower: blow bridge, building and auto movement. sfnumber
            ' restarts, so this row is laid out from the same left edge.
            sfnumber = 0
            details = -18
            loopz = loopz + 32
            If BlowBridgeButtonId > 0 Then
                sfnumber = sfnumber + 1
                BlowBridgeButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONBLOWBRIDGE, "Blow", 0, "Click to blow a bridge", OwnBitmap, details + (sfnumber * 33), loopz, 1, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 1)
                sfnumber = sfnumber + alps
            Else
                sfnumber = sfnumber + 1
                If game.EditObj.TutOrder > -1 Then s5 = ""
                BlowBridgeButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONBLOWBRIDGE, "Blow", 1, s5, OwnBitmap, details + (sfnumber * 33), loopz, 1, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 0)
                sfnumber = sfnumber + alps
            End If

            If infraButtonId > 0 Then
                sfnumber = sfnumber + 1
                infraButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONBUILDROAD, "Repair", 0, "Click to build bridge [R]", OwnBitmap, details + (sfnumber * 33), loopz, 1, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 1)
                sfnumber = sfnumber + alps
            Else
                sfnumber = sfnumber + 1
                ' The building button blanks its tooltip in tutorial mode, while the other
                ' disabled buttons test TutOrder.
                If game.EditObj.TutMode = True Then s17 = ""
                infraButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONBUILDROAD, "Repair", 1, s17, OwnBitmap, details + (sfnumber * 33), loopz, 1, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 0)
                sfnumber = sfnumber + alps
            End If


            If autoMoveButtonId > 0 Then
                sfnumber = sfnumber + 1
                autoMoveButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONSTRATEGIC, "A-Move", 0, "Click to go to the auto movement popup", OwnBitmap, details + (sfnumber * 33), loopz, 1, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 1)
                sfnumber = sfnumber + alps
            Else
                sfnumber = sfnumber + 1
                autoMoveButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONSTRATEGIC, "A-Move", 1, s16, OwnBitmap, details + (sfnumber * 33), loopz, 1, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 0)
                sfnumber = sfnumber + alps
            End If

            ' Skips the two 32-pixel button rows and a 3-pixel gap to reach the first section
            ' header.
            userYPosition = userYPosition + 32
            userYPosition = userYPosition + 32

            userYPosition = userYPosition + 3
            DrawBlock(g3, ii, userYPosition, 300, 30, 0, 0, 0, 255)

            s = "Unit detail stats"
            size = g3.MeasureString(s, game.BradatroFont6)
            DrawTextColouredBradatro(g3, s, game.BradatroFont6, ii + 36, userYPosition + 6, Color.LightGray)

            ' The header's toggle shows the collapse or the expand graphic to match the section's
            ' current flag; HandleMouseClick flips the flag and rebuilds.
            If game.EditObj.Dc4_RightWindow_Expand4 = True Then
                expand4id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE1, 0, "Hide unit detail stats information", OwnBitmap, ii + 4, userYPosition, 1, 29), ii + 4, userYPosition, 29 + tempo, 29, 1)
            Else
                expand4id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE2, 0, "Show unit detail stats information", OwnBitmap, ii + 4, userYPosition, 1, 29), ii + 4, userYPosition, 29 + tempo, 29, 1)
            End If
            userYPosition = userYPosition + 30

            ' An open section for a unit without full recon (below 3) shows a single placeholder
            ' row instead of the figures.
            If game.EditObj.Dc4_RightWindow_Expand4 = True And (game.EditObj.UnitSelected = -1 Or unitRecon.x < 3) Then
                userYPosition = userYPosition + 1
                s = "No details available"
                DrawBlock(g3, ii + 10, userYPosition, 290, 40, 0, 0, 0, 255)
                size = g3.MeasureString(s, game.BradatroFont8c)
                tempo = 145 - CInt(size.Width / 2)
                DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 12, userYPosition + 14, Color.LightGray)
                userYPosition = userYPosition + 40
            End If

            ' Draws three 40-pixel rows with up to five columns: label and value centred between x
            ' = 15 and 113, then between 113 and 163, then left-aligned at 163, 203 and 251. The
            ' column positions are reset for each row because the centring below moves them.
            If game.EditObj.Dc4_RightWindow_Expand4 = True And game.EditObj.UnitSelected > -1 And unitRecon.x > 2 Then
                Dim s23, s25, s26, s30 As String
                Dim supplyTurns, fuelRange As Single
                For j = 1 To 3
                    alps = 15
                    sfnumber = 113
                    details = 163
                    oldWidth = 203
                    loopz = 251
                    userYPosition = userYPosition + 1
                    DrawBlock(g3, ii + 10, userYPosition, 290, 40, 0, 0, 0, 255)
                    s = ""
                    s2 = ""
                    s3 = ""
                    s5 = ""
                    s6 = ""
                    s7 = ""
                    s23 = ""
                    s25 = ""
                    s26 = ""
                    s30 = ""
                    If j = 1 Then
                        s = "Supply"
                        s2 = "Upkp"
                        s3 = "Req"
                        s23 = "In SS"
                        s25 = "In SB"
                        ' Supply shows current over store capacity. Turns left is supply divided
                        ' by use, rounded to one decimal and capped at 99: 450 supply at 100 per
                        ' turn gives "4.5t". No use gives ">99t".
                        s5 = Trim(Str(game.Data.UnitObj(u).Supply))
                        s5 = s5 & " / " & Trim(Str(game.HandyFunctionsObj.UnitSupplyStore(u)))
                        If game.HandyFunctionsObj.UnitSupplyUse(u) > 0 Then
                            supplyTurns = game.Data.UnitObj(u).Supply / game.HandyFunctionsObj.UnitSupplyUse(u)
                            supplyTurns = Math.Round(supplyTurns, 1)
                            If supplyTurns > 99 Then supplyTurns = 99
                            s6 = Trim(Str(supplyTurns))
                        Else
                            s6 = ">99"
                        End If
                        s6 = s6 & "t"
                        ' Req adds the regular request to the supply base part; the "In SB" value
                        ' is only filled when rule variable 462 is above 0.
                        s7 = Trim(Str(game.Data.UnitObj(u).SupplyInReq + game.Data.UnitObj(u).supplyBaseSupplyIn))
                        s26 = Trim(Str(game.Data.UnitObj(u).SupplyIn))
                        If game.Data.RuleVar(462) > 0 Then s30 = Trim(Str(game.Data.UnitObj(u).supplyBaseSupplyIn))
                    End If
                    If j = 2 Then
                        s = "Fuel"
                        s2 = "AP"
                        s3 = "Req"
                        s23 = "In SS"
                        s25 = "In SB"
                        s5 = Trim(Str(game.Data.UnitObj(u).Fuel))
                        s5 = s5 & " / " & Trim(Str(game.HandyFunctionsObj.UnitMaximumFuelReserve(u)))
                        tempo = 0
                        ' tempo sums FuelForMove × Qty over all subformations. Range is fuel
                        ' divided by that sum, times 10 and rounded: 200 fuel against 40 gives 50.
                        ' Values above 999 show as ">999".
                        For o = 0 To game.Data.UnitObj(u).SFCount
                            m = game.Data.UnitObj(u).SFList(o)
                            tempo = tempo + (game.Data.SFTypeObj(game.Data.SFObj(m).Type).FuelForMove * game.Data.SFObj(m).Qty)
                        Next
                        If tempo > 0 Then
                            fuelRange = game.Data.UnitObj(u).Fuel / tempo
                            fuelRange = fuelRange * 10
                            fuelRange = Math.Round(fuelRange, 0)
                            If fuelRange > 999 Then
                                s6 = ">999"
                            Else
                                s6 = Trim(Str(fuelRange))
                            End If
                        ElseIf tempo = 0 Then
                            s6 = "Unl."
                        End If
                        s7 = Trim(Str(game.Data.UnitObj(u).FuelRequested + game.Data.UnitObj(u).supplyBaseFuelIn))
                        s26 = Trim(Str(game.Data.UnitObj(u).FuelReceived))
                        If game.Data.RuleVar(462) > 0 Then s30 = Trim(Str(game.Data.UnitObj(u).supplyBaseFuelIn))
                        ' A unit whose subformations use no fuel shows "-" in every fuel column.
                        If s6 = "Unl." Then
                            s5 = "-"
                            s6 = "-"
                            s7 = "-"
                            s26 = "-"
                            s30 = "-"
                        End If
                    End If

                    ' The first label is centred in its column, x = alps + (sfnumber - width -
                    ' alps) / 2, so a 40-pixel label lands at 15 + 29 = 44. The value is centred
                    ' under the label using half the width difference.
                    If s.Length > 0 Then
                        size = g3.MeasureString(s, game.BradatroFont8c)
                        tempo = size.Width
                        alps = alps + ((sfnumber - tempo - alps) / 2)
                        size = g3.MeasureString(s5, game.BradatroFont8b)
                        tempo = (tempo - size.Width) / 2
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, alps, userYPosition + 3, Color.LightGray)
                        DrawTextColouredBradatro(g3, s5, game.BradatroFont8b, alps + tempo, userYPosition + 20, Color.WhiteSmoke)
                    End If
                    ' The second column is centred the same way between sfnumber and details, and
                    ' sfnumber is moved to the computed x.
                    If s2.Length > 0 Then
                        size = g3.MeasureString(s2, game.BradatroFont8c)
                        tempo = size.Width
                        sfnumber = sfnumber + ((details - tempo - sfnumber) / 2)
                        size = g3.MeasureString(s6, game.BradatroFont8b)
                        tempo = (tempo - size.Width) / 2
                        DrawTextColouredBradatro(g3, s2, game.BradatroFont8c, sfnumber, userYPosition + 3, Color.LightGray)
                        DrawTextColouredBradatro(g3, s6, game.BradatroFont8b, sfnumber + tempo, userYPosition + 20, Color.WhiteSmoke)
                    End If
                    If s3.Length > 0 Then
                        size = g3.MeasureString(s3, game.BradatroFont8c)
                        tempo = size.Width
                        size = g3.MeasureString(s7, game.BradatroFont8b)
                        tempo = (tempo - size.Width) / 2
                        DrawTextColouredBradatro(g3, s3, game.BradatroFont8c, details, userYPosition + 3, Color.LightGray)
                        DrawTextColouredBradatro(g3, s7, game.BradatroFont8b, details + tempo, userYPosition + 20, Color.WhiteSmoke)
                    End If
                    ' The "In SS" and "In SB" columns are drawn under the same s3 test as Req.
                    If s3.Length > 0 Then
                        size = g3.MeasureString(s23, game.BradatroFont8c)
                        tempo = size.Width
                        size = g3.MeasureString(s26, game.BradatroFont8b)
                        tempo = (tempo - size.Width) / 2
                        DrawTextColouredBradatro(g3, s23, game.BradatroFont8c, oldWidth, userYPosition + 3, Color.LightGray)
                        DrawTextColouredBradatro(g3, s26, game.BradatroFont8b, oldWidth + tempo, userYPosition + 20, Color.WhiteSmoke)
                    End If
                    If s3.Length > 0 Then
                        size = g3.MeasureString(s25, game.BradatroFont8c)
                        tempo = size.Width
                        size = g3.MeasureString(s30, game.BradatroFont8b)
                        tempo = (tempo - size.Width) / 2
                        DrawTextColouredBradatro(g3, s25, game.BradatroFont8c, loopz, userYPosition + 3, Color.LightGray)
                        DrawTextColouredBradatro(g3, s30, game.BradatroFont8b, loopz + tempo, userYPosition + 20, Color.WhiteSmoke)
                    End If
                    userYPosition = userYPosition + 40
                Next
                userYPosition = userYPosition + 1
            End If

            userYPosition = userYPosition + 3
            DrawBlock(g3, ii, userYPosition, 300, 30, 0, 0, 0, 255)

            s = "Unit weight & carry stats"
            size = g3.MeasureString(s, game.BradatroFont6)
            DrawTextColouredBradatro(g3, s, game.BradatroFont6, ii + 36, userYPosition + 6, Color.LightGray)

            If game.EditObj.Dc4_RightWindow_Expand5 = True Then
                expand5id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE1, 0, "Hide unit weight & carry stats information", OwnBitmap, ii + 4, userYPosition, 1, 29), ii + 4, userYPosition, 29 + tempo, 29, 1)
            Else
                expand5id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE2, 0, "Show unit weight & carry stats information", OwnBitmap, ii + 4, userYPosition, 1, 29), ii + 4, userYPosition, 29 + tempo, 29, 1)
            End If
            userYPosition = userYPosition + 30

            If game.EditObj.Dc4_RightWindow_Expand5 = True And (game.EditObj.UnitSelected = -1 Or unitRecon.x < 3) Then
                userYPosition = userYPosition + 1
                s = "No details available"
                DrawBlock(g3, ii + 10, userYPosition, 290, 40, 0, 0, 0, 255)
                size = g3.MeasureString(s, game.BradatroFont8c)
                tempo = 145 - CInt(size.Width / 2)
                DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 12, userYPosition + 14, Color.LightGray)
                userYPosition = userYPosition + 40
            End If

            ' Collects per move type, the subformation type's MoveType used as an index into
            ' 100-slot arrays, the weight, carry capacity, manpower and manpower carry, each
            ' multiplied by Qty.
            If game.EditObj.Dc4_RightWindow_Expand5 = True And game.EditObj.UnitSelected > -1 And unitRecon.x >= 3 Then
                Dim sfList As New SimpleList
                Dim wei(99), carry(99), carry2(99), carry3(99) As Int32
                Dim totalColor As Color
                For j = 0 To game.Data.UnitObj(u).SFCount
                    tempo = game.Data.UnitObj(u).SFList(j)
                    ap = game.Data.SFObj(tempo).Type
                    wei(game.Data.SFTypeObj(ap).MoveType) = wei(game.Data.SFTypeObj(ap).MoveType) + (game.Data.SFObj(tempo).Qty * game.Data.SFTypeObj(ap).Weight)
                    carry(game.Data.SFTypeObj(ap).MoveType) = carry(game.Data.SFTypeObj(ap).MoveType) + (game.Data.SFObj(tempo).Qty * game.Data.SFTypeObj(ap).CarryCap)
                    carry2(game.Data.SFTypeObj(ap).MoveType) = carry2(game.Data.SFTypeObj(ap).MoveType) + (game.Data.SFObj(tempo).Qty * game.Data.SFTypeObj(ap).manpower)
                    carry3(game.Data.SFTypeObj(ap).MoveType) = carry3(game.Data.SFTypeObj(ap).MoveType) + (game.Data.SFObj(tempo).Qty * game.Data.SFTypeObj(ap).manpowerCarry)
                Next
                ' Only move types with a weight above 0 get a row. The weight is also passed as
                ' the second Add argument, and ReverseSortHighSpeed then sets the row order.
                For j = 0 To 99
                    If wei(j) > 0 Then
                        sfList.Add(j, wei(j), wei(j), carry(j), carry2(j), carry3(j), 0, True, False)
                    End If
                Next
                sfList.ReverseSortHighSpeed(False)
                alps = 0
                sfnumber = 0
                details = 0
                loopz = 0
                ' At most six rows are drawn (j up to 5), and only those rows count towards the
                ' totals, under a header row placed before the first.
                For j = 0 To sfList.Counter
                    If j = 0 Then
                        userYPosition = userYPosition + 1
                        DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)
                        s = "Move Type"
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 35, userYPosition + 3, Color.LightGray)
                        s = "Weight"
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 105, userYPosition + 3, Color.LightGray)
                        s = "Carry"
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 155, userYPosition + 3, Color.LightGray)
                        s = "Manp."
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 205, userYPosition + 3, Color.LightGray)
                        s = "Carry"
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 255, userYPosition + 3, Color.LightGray)
                        userYPosition = userYPosition + 20
                    End If
                    If j <= 5 Then
                        userYPosition = userYPosition + 1
                        DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)
                        s = game.Data.TempString(sfList.Id(j))
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 35, userYPosition + 3, Color.WhiteSmoke)
                        s = sfList.Data1(j).ToString
                        ' Weight is only counted towards the load when that move type carries
                        ' nothing, and manpower only when it has no manpower carry; the two carry
                        ' columns are summed in full.
                        If sfList.Data2(j) < 1 Then alps = alps + sfList.Data1(j)
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 105, userYPosition + 3, Color.WhiteSmoke)
                        s = sfList.Data2(j).ToString
                        sfnumber = sfnumber + sfList.Data2(j)
                        If sfList.Data2(j) > 0 Then
                            DrawTextColouredBradatro(g3, s, game.BradatroFont8b, ii + 155, userYPosition + 3, Color.WhiteSmoke)
                        Else
                            DrawTextColouredBradatro(g3, "-", game.BradatroFont8c, ii + 155, userYPosition + 3, Color.WhiteSmoke)
                        End If

                        s = sfList.Data3(j).ToString
                        If sfList.Data4(j) < 1 Then details = details + sfList.Data3(j)
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 205, userYPosition + 3, Color.WhiteSmoke)
                        s = sfList.Data4(j).ToString
                        loopz = loopz + sfList.Data4(j)
                        If sfList.Data4(j) > 0 Then
                            DrawTextColouredBradatro(g3, s, game.BradatroFont8b, ii + 255, userYPosition + 3, Color.WhiteSmoke)
                        Else
                            DrawTextColouredBradatro(g3, "-", game.BradatroFont8c, ii + 255, userYPosition + 3, Color.WhiteSmoke)
                        End If
                        userYPosition = userYPosition + 20
                    End If
                Next
                ' Pads the table to six rows. The first padding row holds the totals when there is
                ' at least one entry, and "None" appears only when the list is empty. With six or
                ' more entries there is no padding row, and so no totals row.
                For j = sfList.Counter + 1 To 5
                    userYPosition = userYPosition + 1
                    DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)
                    If j = 0 Then
                        s = "None"
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 35, userYPosition + 3, Color.LightGray)
                    End If
                    If j = sfList.Counter + 1 And sfList.Counter > -1 Then
                        DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)
                        s = "Total"
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 35, userYPosition + 3, Color.WhiteSmoke)
                        s = alps.ToString
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 105, userYPosition + 3, Color.WhiteSmoke)
                        s = sfnumber.ToString & "*"
                        totalColor = Color.WhiteSmoke
                        ' Green when the carry capacity covers the load, yellow when it covers it
                        ' after adding rule variable 490 percent, red otherwise. Load 105,
                        ' capacity 100 and 5 percent gives 105 ≥ 105, so yellow.
                        If sfnumber >= alps Then
                            totalColor = Color.LightGreen
                        Else
                            If CInt(sfnumber * (100 + game.Data.RuleVar(490)) / 100) >= alps Then
                                totalColor = Color.Yellow
                            Else
                                totalColor = Color.PaleVioletRed
                            End If
                        End If

                        If sfnumber > 0 Then
                            DrawTextColouredBradatro(g3, s, game.BradatroFont8b, ii + 155, userYPosition + 3, totalColor)
                        Else
                            DrawTextColouredBradatro(g3, "0", game.BradatroFont8c, ii + 155, userYPosition + 3, totalColor)
                        End If


                        s = details.ToString
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 205, userYPosition + 3, Color.WhiteSmoke)
                        s = loopz.ToString & "*"
                        If loopz >= details Then
                            totalColor = Color.LightGreen
                        Else
                            If CInt(loopz * (100 + game.Data.RuleVar(490)) / 100) >= details Then
                                totalColor = Color.Yellow
                            Else
                                totalColor = Color.PaleVioletRed
                            End If
                        End If
                        If loopz > 0 Then
                            DrawTextColouredBradatro(g3, s, game.BradatroFont8b, ii + 255, userYPosition + 3, totalColor)
                        Else
                            DrawTextColouredBradatro(g3, "0", game.BradatroFont8c, ii + 255, userYPosition + 3, totalColor)
                        End If

                        ' The chance line follows the totals when room remains. For each overload,
                        ' as1 is the overload fraction and as2 the rule variable 490 margin, and
                        ' the chance is (1 - as1 / as2) × 100 clamped to 0..100. Load 102,
                        ' capacity 100 and margin 5 percent give 1 - 0.02 / 0.05 = 0.6, so 60%.
                        If j < 5 Then
                            Dim sp1, sp2 As Int32
                            Dim as1, as2, bs2 As Single
                            sp1 = 100 : sp2 = 100
                            userYPosition = userYPosition + 20
                            If alps > sfnumber Then
                                as1 = 1.0F
                                as1 = CSng(alps / sfnumber) - 1.0F 'e.g. 200%=1.00
                                as2 = (game.Data.RuleVar(490) / 100.0F) 'e.g. 5%=0.05
                                ' With zero capacity or a zero margin the chance becomes 0.
                                ' Without an overload sp1 and sp2 stay 100, and the line shows the
                                ' smaller of the two.
                                If sfnumber > 0 And as2 > 0 Then sp1 = (1 - (as1 / as2)) * 100 Else sp1 = 0
                                If sp1 < 0 Then sp1 = 0
                                If sp1 > 100 Then sp1 = 100
                            End If
                            If details > loopz Then
                                bs2 = 1.0F
                                bs2 = CSng(details / loopz) - 1.0F 'e.g. 200%=1.00
                                as2 = (game.Data.RuleVar(490) / 100.0F) 'e.g. 5%=0.05
                                If loopz > 0 And as2 > 0 Then sp2 = (1 - (bs2 / as2)) * 100 Else sp2 = 0
                                If sp2 < 0 Then sp2 = 0
                                If sp2 > 100 Then sp2 = 100
                            End If
                            If sp2 > 0 Or sp1 > 0 Then
                                DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)
                                s = "* = Mot.chance = " & Math.Min(sp2, sp1).ToString & "%"
                                DrawTextColouredBradatro(g3, s, game.BradatroFont8b, ii + 105, userYPosition + 3, Color.WhiteSmoke)
                            End If
                        End If
                    End If
                    userYPosition = userYPosition + 20
                Next
                userYPosition = userYPosition + 1
            End If

            userYPosition = userYPosition + 3
            DrawBlock(g3, ii, userYPosition, 300, 30, 0, 0, 0, 255)

            s = "Unit replacement stats"
            size = g3.MeasureString(s, game.BradatroFont6)
            DrawTextColouredBradatro(g3, s, game.BradatroFont6, ii + 36, userYPosition + 6, Color.LightGray)
            If game.EditObj.Dc4_RightWindow_Expand6 = True Then
                expand6id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE1, 0, "Hide unit replacements stats information", OwnBitmap, ii + 4, userYPosition, 1, 29), ii + 4, userYPosition, 29 + tempo, 29, 1)
            Else
                expand6id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE2, 0, "Show unit replacements stats information", OwnBitmap, ii + 4, userYPosition, 1, 29), ii + 4, userYPosition, 29 + tempo, 29, 1)
            End If
            userYPosition = userYPosition + 30

            If game.EditObj.Dc4_RightWindow_Expand6 = True And (game.EditObj.UnitSelected = -1 Or unitRecon.x < 3) Then
                userYPosition = userYPosition + 1
                s = "No details available"
                DrawBlock(g3, ii + 10, userYPosition, 290, 40, 0, 0, 0, 255)
                size = g3.MeasureString(s, game.BradatroFont8c)
                tempo = 145 - CInt(size.Width / 2)
                DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 12, userYPosition + 14, Color.LightGray)
                userYPosition = userYPosition + 40
            End If

            ' Builds one row per people and reinforcement type pair by summing the unit's log
            ' entries whose LogData1 and LogData2 match that pair. Each LogData3 is multiplied by
            ' the type's ReinfRatio and added into a total chosen by LogType (1, 2, 3, 4, 9 or
            ' 10).
            If game.EditObj.Dc4_RightWindow_Expand6 = True And game.EditObj.UnitSelected > -1 And unitRecon.x >= 3 Then
                Dim sfListe2 As New SimpleStringList
                For j = 0 To game.Data.PeopleCounter
                    For o = 0 To game.Data.ReinfCounter
                        tempo = 0
                        alps = 0
                        sfnumber = 0
                        details = 0
                        loopz = 0
                        oldY = 0
                        ' Row label: the reinforcement name followed by the first three characters
                        ' of the people name in brackets.
                        s = game.Data.ReinfName(o) & " (" & Left(game.Data.PeopleObj(j).Name, 3) & ")"
                        For i = 0 To game.Data.UnitObj(u).LogCounter
                            If game.Data.UnitObj(u).LogData1(i) = o And game.Data.UnitObj(u).LogData2(i) = j Then
                                If game.Data.UnitObj(u).LogType(i) = 1 Then tempo = tempo + (game.Data.UnitObj(u).LogData3(i) * game.Data.ReinfRatio(o))
                                If game.Data.UnitObj(u).LogType(i) = 2 Then alps = alps + (game.Data.UnitObj(u).LogData3(i) * game.Data.ReinfRatio(o))
                                If game.Data.UnitObj(u).LogType(i) = 3 Then sfnumber = sfnumber + (game.Data.UnitObj(u).LogData3(i) * game.Data.ReinfRatio(o))
                                If game.Data.UnitObj(u).LogType(i) = 4 Then details = details + (game.Data.UnitObj(u).LogData3(i) * game.Data.ReinfRatio(o))
                                If game.Data.UnitObj(u).LogType(i) = 9 Then loopz = loopz + (game.Data.UnitObj(u).LogData3(i) * game.Data.ReinfRatio(o))
                                If game.Data.UnitObj(u).LogType(i) = 10 Then oldY = oldY + (game.Data.UnitObj(u).LogData3(i) * game.Data.ReinfRatio(o))
                            End If
                        Next
                        ' Pairs with nothing logged for types 1, 2, 3, 4 or 9 are left out. The
                        ' Add call stores the type 9 total as Data1 (shown under "Miss"), type 1
                        ' as Data2 ("Req") and type 2 as Data3 ("In").
                        If tempo > 0 Or alps > 0 Or sfnumber > 0 Or details > 0 Or loopz > 0 Then
                            sfListe2.Add(s, -1, loopz, tempo, alps, sfnumber, 0, False, False)
                        End If
                    Next
                Next

                sfListe2.ReverseSortHighSpeed(False)
                details = 0
                sfnumber = 0

                For j = 0 To sfListe2.Counter
                    If j = 0 Then
                        userYPosition = userYPosition + 1
                        DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)

                        s = "Replacements"
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 35, userYPosition + 3, Color.LightGray)
                        s = "Miss"
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 155, userYPosition + 3, Color.LightGray)
                        s = "Req"
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 205, userYPosition + 3, Color.LightGray)
                        s = "In"
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 255, userYPosition + 3, Color.LightGray)
                        userYPosition = userYPosition + 20
                    End If
                    ' Only the first six rows are drawn, followed by padding rows up to six, with
                    ' "None" when the list is empty.
                    If j <= 5 Then
                        userYPosition = userYPosition + 1
                        DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)
                        s = sfListe2.Id(j)
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 35, userYPosition + 3, Color.LightGray)
                        s = sfListe2.Data1(j).ToString
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 155, userYPosition + 3, Color.LightGray)
                        s = sfListe2.Data2(j).ToString
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8b, ii + 205, userYPosition + 3, Color.LightGray)
                        s = sfListe2.Data3(j).ToString
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8b, ii + 255, userYPosition + 3, Color.WhiteSmoke)
                        userYPosition = userYPosition + 20
                    End If
                Next
                For j = sfListe2.Counter + 1 To 5
                    userYPosition = userYPosition + 1
                    DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)
                    If j = 0 Then
                        s = "None"
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 35, userYPosition + 3, Color.LightGray)
                    End If
                    userYPosition = userYPosition + 20
                Next
                userYPosition = userYPosition + 1
            End If

            userYPosition = userYPosition + 3

            'place standing orders here
            DrawBlock(g3, ii, userYPosition, 300, 30, 0, 0, 0, 255)
            s = "Unit standing orders"
            size = g3.MeasureString(s, game.BradatroFont6)
            DrawTextColouredBradatro(g3, s, game.BradatroFont6, ii + 36, userYPosition + 6, Color.LightGray)
            If game.EditObj.Dc4_RightWindow_Expand7 = True Then
                expand7id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE1, 0, "Hide unit standing orders information and options", OwnBitmap, ii + 4, userYPosition, 1, 29), ii + 4, userYPosition, 29 + tempo, 29, 1)
            Else
                expand7id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE2, 0, "Show unit standing orders information and options", OwnBitmap, ii + 4, userYPosition, 1, 29), ii + 4, userYPosition, 29 + tempo, 29, 1)
            End If
            userYPosition = userYPosition + 30

            If game.EditObj.Dc4_RightWindow_Expand7 = True And (game.EditObj.UnitSelected = -1 Or unitRecon.x < 3) Then
                userYPosition = userYPosition + 1
                s = "No details available"
                DrawBlock(g3, ii + 10, userYPosition, 290, 40, 0, 0, 0, 255)
                size = g3.MeasureString(s, game.BradatroFont8c)
                tempo = 145 - CInt(size.Width / 2)
                DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 12, userYPosition + 14, Color.LightGray)
                userYPosition = userYPosition + 40
            End If

            ' Standing orders: a row with the effective replacement and supply percentages, then
            ' four columns of 60-by-20 option buttons, 21 pixels apart, for replacement, supply,
            ' intercept fire and retreat. The option matching the unit's current value is drawn on
            ' a grey block in white.
            If game.EditObj.Dc4_RightWindow_Expand7 = True And game.EditObj.UnitSelected > -1 And unitRecon.x >= 3 Then
                userYPosition = userYPosition + 1
                DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)

                s = "Eff.RPL"
                DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 35, userYPosition + 3, Color.LightGray)
                s = "Eff.SUP"
                DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 100, userYPosition + 3, Color.LightGray)
                userYPosition = userYPosition + 1
                userYPosition = userYPosition + 20
                DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)

                ' The effective percentages come from the aggregated request helpers, fed with the
                ' unit's own standing-order setting.
                currentreq = game.HandyFunctionsObj.GetAggregatedReplacementRequest(game.EditObj.UnitSelected, game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent)
                s = currentreq.ToString & "%"
                DrawTextColouredBradatro(g3, s, game.BradatroFont8b, ii + 35, userYPosition + 3, Color.WhiteSmoke)
                currentreq = game.HandyFunctionsObj.GetAggregatedSupplyRequest(game.EditObj.UnitSelected, game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent)
                s = currentreq.ToString & "%"
                DrawTextColouredBradatro(g3, s, game.BradatroFont8b, ii + 100, userYPosition + 3, Color.WhiteSmoke)

                userYPosition = userYPosition + 1
                userYPosition = userYPosition + 20
                DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)

                s = "RPL"
                DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 35, userYPosition + 3, Color.LightGray)
                s = "SUP"
                DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 100, userYPosition + 3, Color.LightGray)
                s = "INTC"
                DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 165, userYPosition + 3, Color.LightGray)
                s = "RETR"
                DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 230, userYPosition + 3, Color.LightGray)
                userYPosition = userYPosition + 1

                ' Pre-draws the six background rows for the option columns, then restores x and y
                ' so the buttons can be placed over them.
                tempo = ii
                alps = userYPosition
                For j = 1 To 6
                    userYPosition = userYPosition + 20
                    DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)
                    userYPosition = userYPosition + 1
                Next j
                ii = tempo
                userYPosition = alps

                details = ii + 20
                loopz = userYPosition + 20
                sfnumber = 21
                ' Replacement options by slot: 1 = 999 ("prio"), 2 = 100, 3 = 75, 4 = 50, 5 = 25,
                ' 6 = 0 ("disb."). HandleMouseClick writes back the same value for each slot.
                For j = 1 To 6
                    If j = 1 Then tempo = 999
                    If j = 2 Then tempo = 100
                    If j = 3 Then tempo = 75
                    If j = 4 Then tempo = 50
                    If j = 5 Then tempo = 25
                    If j = 6 Then tempo = 0

                    currentreq = tempo
                    leaveLoop = False
                    foreignMods = False
                    ' The option is highlighted when the unit's SOReplacementPercent equals it
                    ' exactly, so a value not in the list highlights none.
                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = tempo Then leaveLoop = True

                    s = currentreq.ToString & "%"

                    If j = 1 Or currentreq = 999 Then s = "prio"
                    If j = 6 Or currentreq = 0 Then s = "disb."
                    s3a = "Unit only receives Replacement Troops if strength drops belows " & currentreq.ToString & "% of its ideal TOE."
                    If j = 1 Then s3a = "Units receives replacements before all non-priority Units. If strength drops belows 100% of its ideal TOE."
                    If j = 6 Then s3a = "Disband the unit by returning the troops to higher HQ."

                    ' Each option is a PlainTextButtonPartClass whose ID goes into the matching
                    ' array slot; the selected and unselected variants differ only in their text
                    ' colours.
                    Dim Rect58 As New Rectangle(details, loopz, 60, 20)
                    If leaveLoop = True Then
                        DrawBlock(g3, details, loopz, 60, 20, 80, 80, 80, 255)
                        SOrepl(j) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height), s, Color.WhiteSmoke, Color.White, s3a, OwnBitmap, Rect58.X, Rect58.Y), Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height, 1)
                    Else
                        SOrepl(j) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height), s, Color.LightGray, Color.WhiteSmoke, s3a, OwnBitmap, Rect58.X, Rect58.Y), Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height, 1)
                    End If
                    loopz = loopz + sfnumber
                Next

                ' Supply options: slots 1 to 3 for 100, 75 and 50 percent of the supplies
                ' requested.
                details = ii + 90
                loopz = userYPosition + 20
                sfnumber = 21
                For j = 1 To 3
                    If j = 1 Then alps = 100
                    If j = 2 Then alps = 75
                    If j = 3 Then alps = 50
                    currentreq = alps
                    leaveLoop = False
                    foreignMods = False
                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = alps Then leaveLoop = True
                    s = currentreq.ToString & "%"
                    s3a = "Unit only allowed to receive up to " & currentreq.ToString & "% of supplies requested."
                    Dim Rect58 As New Rectangle(details, loopz, 60, 20)
                    If leaveLoop = True Then
                        DrawBlock(g3, details, loopz, 60, 20, 80, 80, 80, 255)
                        SOsup(j) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height), s, Color.WhiteSmoke, Color.White, s3a, OwnBitmap, Rect58.X, Rect58.Y), Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height, 1)
                    Else
                        SOsup(j) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height), s, Color.LightGray, Color.WhiteSmoke, s3a, OwnBitmap, Rect58.X, Rect58.Y), Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height, 1)
                    End If
                    loopz = loopz + sfnumber
                Next

                ' Intercept fire options: slots 1 to 4 for 100 ("never"), 66, 33 and 0, shown as
                ' ">66%" and so on; HandleMouseClick stores the same numbers in SOInterceptFire.
                details = ii + 160
                loopz = userYPosition + 20
                sfnumber = 21
                For j = 1 To 4
                    If j = 1 Then
                        alps = 100
                        s = "Never"
                    End If
                    If j = 2 Then
                        alps = 66
                        s = "Conservative"
                    End If
                    If j = 3 Then
                        alps = 33
                        s = "Regular"
                    End If
                    If j = 4 Then
                        alps = 0
                        s = "Trigger Happy"
                    End If
                    currentreq = alps
                    leaveLoop = False
                    foreignMods = False
                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = alps Then leaveLoop = True
                    ' s is reused in the tooltip, so the middle options read, for example, "Unit
                    ' is allowed to use Intercept Fire in '>33%'mode".
                    s = ">" & currentreq.ToString & "%"
                    If j = 1 Then s = "never"
                    s3a = "Unit is allowed to use Intercept Fire in '" & s & "'mode. Which means it has to have at least " & alps.ToString & "% effectiveness of its weapon (distance modifier * LOS modifier) for it to initiate Intercept Fire."
                    If j = 1 Then s3a = "Unit is forbidden to use Intercept Fire."
                    If j = 4 Then s3a = "Unit is always allowed to use Intercept Fire."
                    Dim Rect58 As New Rectangle(details, loopz, 60, 20)
                    If leaveLoop = True Then
                        DrawBlock(g3, details, loopz, 60, 20, 80, 80, 80, 255)
                        SOintercept(j) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height), s, Color.WhiteSmoke, Color.White, s3a, OwnBitmap, Rect58.X, Rect58.Y), Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height, 1)
                    Else
                        SOintercept(j) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height), s, Color.LightGray, Color.WhiteSmoke, s3a, OwnBitmap, Rect58.X, Rect58.Y), Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height, 1)
                    End If
                    loopz = loopz + sfnumber
                Next

                ' Retreat options: slots 1 to 4 show 100, 75, 50 and 25 percent of losses, each
                ' with its own mode name.
                details = ii + 230
                loopz = userYPosition + 20
                sfnumber = 21
                For j = 1 To 4
                    If j = 1 Then
                        alps = 100
                        s2 = "Fight till Last Man"
                    End If
                    If j = 2 Then
                        alps = 75
                        s2 = "Stubborn"
                    End If
                    If j = 3 Then
                        alps = 50
                        s2 = "Regular"
                    End If
                    If j = 4 Then
                        alps = 25
                        s2 = "Flexible"
                    End If
                    currentreq = alps
                    leaveLoop = False
                    foreignMods = False
                    ' The unit stores the complement: SODefendPercent = 100 - shown value. A unit
                    ' with 25 highlights the 75% slot, and HandleMouseClick writes 0, 25, 50 or 75
                    ' for slots 1 to 4.
                    If game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent = 100 - alps Then leaveLoop = True
                    s = alps.ToString & "%"
                    s3a = "Unit is fighting in '" & s2 & "' mode. Retreat at " & alps.ToString & "% losses/retreats suffered."
                    Dim Rect58 As New Rectangle(details, loopz, 60, 20)
                    If leaveLoop = True Then
                        DrawBlock(g3, details, loopz, 60, 20, 80, 80, 80, 255)
                        SOretr(j) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height), s, Color.WhiteSmoke, Color.White, s3a, OwnBitmap, Rect58.X, Rect58.Y), Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height, 1)
                    Else
                        SOretr(j) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height), s, Color.LightGray, Color.WhiteSmoke, s3a, OwnBitmap, Rect58.X, Rect58.Y), Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height, 1)
                    End If
                    loopz = loopz + sfnumber
                Next

            End If

        End If

        ' Mode 3 draws the selected hex: a full landscape picture with a location badge, the hex
        ' name and VP, a row of attack buttons, and three collapsible sections for hex stats,
        ' combat history and supply assets.
        If game.EditObj.rightSideBarMode = 3 Then
            ii = 10
            userXPosition = 10
            userYPosition = 10

            Dim picHeight, picWidth, cn, skyOffset, locNr, locType, exPosition, hexVP As Int32
            Dim regimeNr, zocPen, stackLoop, stackUnit As Int32
            Dim ownHex, foreignHex As Boolean
            picWidth = 300
            picHeight = 171
            v = 200
            cn = 40

            ' Unlike mode 2, the picture is not shifted or clipped, and no unit sprite is drawn
            ' between the layers.
            skyOffset = 0
            userXPosition = userYPosition
            loopz = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LandscapeType

            If game.Data.RuleVar(845) > 0 Then
                pic = game.Data.LandscapeTypeObj(loopz).NewGfxSkyEventPic
                px = game.Data.LandscapeTypeObj(loopz).NewGfxSkyX
                py = game.Data.LandscapeTypeObj(loopz).NewGfxSkyY
                If pic > -1 Then
                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.EventPicNr(pic)), New Rectangle(px * 420, py * 240 + cn, 420, v), New Rectangle(ii, userXPosition + skyOffset, picWidth, picHeight))
                End If
                pic = game.Data.LandscapeTypeObj(loopz).NewGfxBackgroundEventPic
                px = game.Data.LandscapeTypeObj(loopz).NewGfxBackgroundX
                py = game.Data.LandscapeTypeObj(loopz).NewGfxBackgroundY
                If pic > -1 Then
                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.EventPicNr(pic)), New Rectangle(px * 420, py * 240 + cn, 420, v), New Rectangle(ii, userXPosition + skyOffset, picWidth, picHeight))
                End If
                pic = game.Data.LandscapeTypeObj(loopz).NewGfxWeatherBackgroundEventPic
                px = game.Data.LandscapeTypeObj(loopz).NewGfxWeatherBackgroundX
                py = game.Data.LandscapeTypeObj(loopz).NewGfxWeatherBackgroundY
                If pic > -1 Then
                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.EventPicNr(pic)), New Rectangle(px * 420, py * 240 + cn, 420, v), New Rectangle(ii, userXPosition + skyOffset, picWidth, picHeight))
                End If


                pic = game.Data.LandscapeTypeObj(loopz).NewGfxForegroundEventPic
                px = game.Data.LandscapeTypeObj(loopz).NewGfxForegroundX
                py = game.Data.LandscapeTypeObj(loopz).NewGfxForegroundY
                If pic > -1 Then
                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.EventPicNr(pic)), New Rectangle(px * 420, py * 240 + cn, 420, v), New Rectangle(ii, userXPosition + skyOffset, picWidth, picHeight))
                End If
                pic = game.Data.LandscapeTypeObj(loopz).NewGfxWeatherForegroundEventPic
                px = game.Data.LandscapeTypeObj(loopz).NewGfxWeatherForegroundX
                py = game.Data.LandscapeTypeObj(loopz).NewGfxWeatherForegroundY
                If pic > -1 Then
                    DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.EventPicNr(pic)), New Rectangle(px * 420, py * 240 + cn, 420, v), New Rectangle(ii, userXPosition + skyOffset, picWidth, picHeight))
                End If
            End If
            ' The whole picture is a tooltip area with the detailed landscape text.
            s = game.HandyFunctionsObj.GetLandscapeMouseOverText
            AddMouse(New Rectangle(ii, userXPosition + skyOffset, picWidth, picHeight), "Detailed hex info", s)


            ' Location2 is the location drawn in the picture corner and listed under Hex Supply
            ' Assets. locType holds its location type, or -1 when there is none.
            locNr = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
            ' Location2 picks the location of the badge and of the supply sections; the location
            ' in the hex stats is read from Location instead.
            locType = -1
            If locNr > -1 Then locType = game.Data.LocObj(locNr).Type

            ownHex = True
            foreignHex = True
            If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Then
                ownHex = True : foreignHex = False
            Else
                ownHex = False : foreignHex = True
            End If

            ' The badge is a 128-by-96 cell of the location type's small graphic, over a
            ' half-transparent strip across the picture's bottom.
            If locType > -1 Then
                pic = game.Data.LocTypeObj(locType).SmallGraphic
                ' supplyBaseMode chooses the cell column, so mode 2 takes source x = 256. Mode 1
                ' with both supply and fuel at the type's maximum uses column 0, and so does any
                ' hex not owned by the current turn's regime.
                px = game.Data.LocObj(locNr).supplyBaseMode
                If px = 1 AndAlso game.Data.LocObj(locNr).supply >= game.Data.LocTypeObj(locType).maxSupply AndAlso _
                     game.Data.LocObj(locNr).fuel >= game.Data.LocTypeObj(locType).maxFuel Then px = 0
                If foreignHex = True Then px = 0
                DrawBlock(g3, ii, userYPosition + picHeight - 62, 300, 62, 0, 0, 0, 100)
                DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.Data.SmallPicNr(pic), 1), New Rectangle(128 * px, 0, 128, 96), New Rectangle(ii - 16, userYPosition + picHeight - 90, 128, 96))
                s = game.Data.LocTypeObj(locType).Name
                DrawTextColouredBradatro(g3, s, game.BradatroFont8, ii - 16 + 108, userYPosition + picHeight - 82 + 40, Color.WhiteSmoke)
            End If


            ' Opaque bar behind the title line, then the frame around the picture.
            DrawBlock(g3, ii, userYPosition + picHeight - 2, 300, 32, 0, 0, 0, 255)

            DrawDc4TroopFrame(OwnBitmap, BackBitmap, g3, ii - 1, userYPosition - 2, picWidth + 2, picHeight + 2)


            userYPosition = userYPosition + picHeight + 5

            ' The hex name is capitalised, and the markers " (b)" and " (c)" are removed before it
            ' is measured and centred together with the coordinates.
            s = game.HandyFunctionsObj.GetHexName(game.SelectX, game.SelectY, 0, True)
            s = Left(s, 1).ToUpper & Mid(s, 2)
            If InStr(s, " (b)", CompareMethod.Binary) > 0 Then
                s = s.Replace(" (b)", "")
            End If
            If InStr(s, " (c)", CompareMethod.Binary) > 0 Then
                s = s.Replace(" (c)", "")
            End If
            size = g3.MeasureString(s, game.BradatroFont6)
            tempo = size.Width
            s5 = game.SelectX.ToString & "," & game.SelectY.ToString
            size = g3.MeasureString(s5, game.BradatroFont8c)
            tempo2 = size.Width

            DrawTextColouredBradatro(g3, s & "", game.BradatroFont6, ii + 150 - ((tempo + tempo2) / 2), userYPosition, Color.WhiteSmoke)

            DrawTextColouredBradatro(g3, s5, game.BradatroFont8c, ii + 150 - ((tempo + tempo2) / 2) + tempo, userYPosition + 2, Color.LightGray)

            ' Hexes with VP show the number at the left edge, followed by a 42-by-32 icon from
            ' cell 44 of the icon strip (source x = 1848), placed after the text width.
            hexVP = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).VP
            If hexVP > 0 Then
                sfnumber = 44

                s = hexVP.ToString
                size = g3.MeasureString(s, game.BradatroFont6)
                tempo = size.Width
                DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.DC4_ICONS), New Rectangle(sfnumber * 42, 0, 42, 32), New Rectangle(ii - 6 + tempo, userYPosition - 2, 42, 32))
                DrawTextColouredBradatro(g3, s, game.BradatroFont6, ii + 3, userYPosition, Color.White)
            End If

            'holder
            Dim fading As Boolean = False
            Dim selX, selY As Int32
            selX = game.SelectX : selY = game.SelectY
            ' The owner's HQ sprite is shown at the right end of the title line when the hex has a
            ' supply base or supply source location, VP, or a landscape whose owner is always
            ' known (FuzzyOwnerAssured).
            Dim foundFogLoc As Boolean = False
            If game.Data.MapObj(0).HexObj(selX, selY).Location2 > -1 Then
                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(selX, selY).Location2).Type).isSupplyBase = True Then foundFogLoc = True
                If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(selX, selY).Location2).Type).isSupplySource = True Then foundFogLoc = True
            End If
            If foundFogLoc = True Or game.Data.MapObj(0).HexObj(selX, selY).VP > 0 Or game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(selX, selY).LandscapeType).FuzzyOwnerAssured = True Then
                pic = game.Data.MapObj(0).HexObj(selX, selY).Regime
                DrawMod.DrawSimple(g3, BitmapStore.GetBitmap(game.Data.RegimeObj(pic).HQSpriteNr), ii + 265, userYPosition)
            End If

            userYPosition = userYPosition + 24
            userYPosition = userYPosition + 3
            ' Action row: the land attack button is enabled when enemy units are visible in the
            ' hex after round 0. Otherwise the tooltip explains why, and a regime relation of 1 or
            ' more with the hex owner asks for a declaration of war first.
            DrawBlock(g3, ii, userYPosition, 300, 32, 0, 0, 0, 255)

            'ACTIONS
            If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.Data.Turn, False, False, True) = True And game.Data.Round > 0 Then
                attackButtonId = 1
                artAttackButtonId = 1
            Else
                s = "No enemy unit in hex."
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime > -1 _
                        AndAlso game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime) >= 1 Then
                    s = "Cannot attack. You need to declare war before you can attack"
                End If
                s2 = s : s3 = s

            End If
            ' The ranged button is also enabled on a hex of another regime whose relation to the
            ' current regime is 0, even with no visible enemy units.
            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime > -1 _
                    AndAlso game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime) = 0 _
                    AndAlso game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime <> game.Data.Turn Then
                artAttackButtonId = 1
            End If

            ' Supply layer mode disables both attack buttons.
            If game.EditObj.LayerSupplyOn = True Then
                attackButtonId = 0
                artAttackButtonId = 0
                s2 = "Impossible while in supply layer mode"
                s3 = "Impossible while in supply layer mode"
            End If

            ' Same button spacing as in mode 2: width 29 + alps × 33 and x = -18 + sfnumber × 33.
            alps = Val(game.Data.RuleVar(458))
            If alps > 2 Then alps = 2
            tempo = alps * 33
            sfnumber = 0
            details = -18
            loopz = userYPosition + 2
            If attackButtonId > 0 Then
                sfnumber = sfnumber + 1
                attackButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONATTACK, "Attack", 0, "Do a Land Attack on this Hex", OwnBitmap, details + (sfnumber * 33), loopz, 2, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 1)
                sfnumber = sfnumber + alps
            Else
                sfnumber = sfnumber + 1
                If game.EditObj.TutOrder > -1 Then s2 = ""
                attackButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONATTACK, "Attack", 1, s2, OwnBitmap, details + (sfnumber * 33), loopz, 2, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 0)
                sfnumber = sfnumber + alps
            End If

            ' With rule variable 953 other than 0 no ranged button is created, and both of its
            ' fields are zeroed.
            If game.Data.RuleVar(953) = 0 Then
                If artAttackButtonId > 0 Then
                    sfnumber = sfnumber + 1
                    artAttackButtonId = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONARTATTACK, "Ranged", 0, "Do an Artillery Barrage or Ranged Attack on this Hex", OwnBitmap, details + (sfnumber * 33), loopz, 2, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 1)
                    sfnumber = sfnumber + alps
                Else
                    sfnumber = sfnumber + 1
                    If game.EditObj.TutOrder > -1 Then s3 = ""
                    artAttackButtonId2 = AddSubPart(New BradatroButtonFlexPartClass(game.BUTTONARTATTACK, "Ranged", 1, s3, OwnBitmap, details + (sfnumber * 33), loopz, 2, 29 + tempo, 29), details + (sfnumber * 33), loopz, 29 + tempo, 29, 0)
                    sfnumber = sfnumber + alps
                End If
            Else
                artAttackButtonId = 0
                artAttackButtonId2 = 0
            End If

            userYPosition = userYPosition + 32


            userYPosition = userYPosition + 3
            DrawBlock(g3, ii, userYPosition, 300, 30, 0, 0, 0, 255)

            s = "Hex Stats"
            size = g3.MeasureString(s, game.BradatroFont6)
            DrawTextColouredBradatro(g3, s, game.BradatroFont6, ii + 36, userYPosition + 6, Color.LightGray)
            ' The toggle for section 1; the open limit in dostuff may close it again when more
            ' sections are open than the screen allows.
            If game.EditObj.Dc4_RightWindow_Expand1 = True Then
                expand1id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE1, 0, "Hide Hex Stats information", OwnBitmap, ii + 4, userYPosition, 1, 29), ii + 4, userYPosition, 29 + tempo, 29, 1)
            Else
                expand1id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE2, 0, "Show Hex Stats information", OwnBitmap, ii + 4, userYPosition, 1, 29), ii + 4, userYPosition, 29 + tempo, 29, 1)
            End If
            userYPosition = userYPosition + 30
            Dim returnString, returnString2 As String
            Dim boxX, boxXoffset1, boxXoffset2 As Int32
            Dim tempHexZOC, tempHexZocPenalty As Int32

            ' Hex stats: 20-pixel rows with three label/value pairs starting at x = 25, 116 and
            ' 211. Each value follows its label's measured width plus 3 pixels.
            If game.EditObj.Dc4_RightWindow_Expand1 = True Then
                boxX = 25
                boxXoffset1 = 116
                boxXoffset2 = 211
                For j = 1 To 7
                    userYPosition = userYPosition + 1
                    DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)

                    s = ""
                    s2 = ""
                    s3 = ""
                    returnString = ""
                    returnString2 = ""
                    s5 = ""
                    s2a = ""
                    s3a = ""
                    If j = 1 Then
                        s = "Recon"

                        ' Effective recon is derived from the hex's best raw recon this turn. The
                        ' tooltip adds the current raw points for this regime and the rule
                        ' thresholds 55 and 56.
                        tempo = game.HandyFunctionsObj.GetEffectiveRecon(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxRecon)
                        returnString = tempo.ToString
                        s2a = "Effective recon: " & returnString & vbNewLine & "Best raw recon points this turn: " & game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxRecon.ToString & vbNewLine & "Current raw recon points: " & game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).ReconPts(game.Data.Turn).ToString
                        s2a = s2a & vbNewLine & "Minimum effective recon to spot unit at hide 0: " & game.Data.RuleVar(55).ToString
                        s2a = s2a & vbNewLine & "Effective recon needed for full info on unit at hide 0: " & game.Data.RuleVar(56).ToString
                        s2 = "Hide"
                        ' Hide is rule variable 9 plus the landscape's HidePts.
                        tempo = CInt(game.Data.RuleVar(9)) + game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(selX, selY).LandscapeType).HidePts
                        returnString2 = tempo.ToString
                        s3 = "Obstruct"
                        s5 = game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(selX, selY).LandscapeType).Obstruction.ToString
                    End If
                    If j = 2 Then
                        s = "Height"
                        returnString = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel))
                        s2 = "Best Los"
                        returnString2 = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).MaxLos))

                        ' For each hostile regime with ZOC points in the hex, tempHexZOC keeps the
                        ' highest value. The penalty is rule variable 323 when visible enemy units
                        ' are in or around the hex, and the highest penalty over all regimes is
                        ' shown.
                        tempHexZocPenalty = 0 : tempHexZOC = 0
                        For regimeNr = 0 To game.Data.RegimeCounter
                            zocPen = 0
                            If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, regimeNr) AndAlso game.Data.MapObj(0).HexObj(selX, selY).ZocPts(regimeNr) > 0 Then
                                If game.Data.MapObj(0).HexObj(selX, selY).ZocPts(regimeNr) > tempHexZOC Then tempHexZOC = game.Data.MapObj(0).HexObj(selX, selY).ZocPts(regimeNr)
                                If game.HandyFunctionsObj.VisibleEnemyUnitsInOrAroundHEx(selX, selY, 0, game.Data.Turn, False, False) = True Then zocPen = zocPen + game.Data.RuleVar(323)
                            End If
                            If zocPen > tempHexZocPenalty Then tempHexZocPenalty = zocPen
                        Next
                        s3 = "Zoc Pen."
                        s5 = tempHexZocPenalty.ToString

                        ' With fog of war on, the tooltip hides the enemy ZOC value and shows only
                        ' the current regime's own.
                        If game.Data.FOWOn = True Then
                            s3a = "Best enemy ZOC: " & "?" & vbNewLine & "Your ZOC: " & game.Data.MapObj(0).HexObj(selX, selY).ZocPts(game.Data.Turn).ToString
                        Else
                            s3a = "Best enemy ZOC: " & tempHexZOC.ToString & vbNewLine & "Your ZOC: " & game.Data.MapObj(0).HexObj(selX, selY).ZocPts(game.Data.Turn).ToString
                        End If
                    End If
                    If j = 3 Then
                        s = "Battle AP"
                        ' Battle figures are read from per-regime arrays indexed by the current
                        ' turn.
                        returnString = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).BattlePenalty(game.Data.Turn)))
                        s2 = "Prev Att."
                        returnString2 = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).BattleStack(game.Data.Turn)))
                        s3 = "Prev Art."
                        s5 = Trim(Str(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).BattleStackArt(game.Data.Turn)))
                    End If

                    If j = 4 Then
                        returnString = Trim(Str(game.HandyFunctionsObj.GetHexStackPts(game.SelectX, game.SelectY, game.EditObj.MapSelected)))
                        ' With fog of war on, the stack total becomes "?" for hexes of non-allied
                        ' regimes or when a non-allied unit is selected. It is then rebuilt from
                        ' GetStackWithFOW over the hex's units, and stays "?" only when that sum
                        ' is 0.
                        If game.Data.FOWOn = True Then
                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime, game.Data.Turn) = False Then returnString = "?"
                            If game.EditObj.UnitSelected > -1 Then
                                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn) = False Then returnString = "?"
                            End If
                        End If
                        If returnString = "?" Then
                            exPosition = 0
                            For stackLoop = 0 To game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitCounter
                                stackUnit = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).UnitList(stackLoop)
                                exPosition = exPosition + game.HandyFunctionsObj.GetStackWithFOW(stackUnit, game.Data.Turn)
                            Next
                            If exPosition > 0 Then
                                returnString = exPosition.ToString
                            End If
                        End If
                        s = "Tot.Stack"
                    End If

                    ' Location shows the type name of Location, or "None"; its row has no second
                    ' or third column.
                    If j = 5 Then
                        s = "Location"
                        returnString = "None"
                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                            tempo2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
                            tempo = game.Data.LocObj(tempo2).Type
                            returnString = game.Data.LocTypeObj(tempo).Name
                        End If
                        s2 = ""
                        returnString2 = ""
                        s3 = ""
                        s5 = ""
                    End If
                    ' Structural points show current over type maximum; without a location the row
                    ' stays empty.
                    If j = 6 Then
                        s = "Struc.Pts"
                        returnString = "n/a"
                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                            tempo2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
                            tempo = game.Data.LocObj(tempo2).Type
                            returnString = game.Data.LocObj(tempo2).StructuralPts.ToString & "/" & game.Data.LocTypeObj(tempo).StructuralPts.ToString
                        Else
                            s = ""
                            returnString = ""
                        End If

                    End If

                    ' Tooltip areas are only added for the first and third columns, and only when
                    ' their text exists.
                    If s.Length > 0 Then
                        size = g3.MeasureString(s, game.BradatroFont8c)
                        tempo = size.Width
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, boxX, userYPosition + 3, Color.LightGray)
                        DrawTextColouredBradatro(g3, returnString, game.BradatroFont8b, boxX + tempo + 3, userYPosition + 2, Color.WhiteSmoke)
                        If s2a.Length > 1 Then
                            AddMouse(New Rectangle(boxX, userYPosition, boxXoffset1 - boxX, 21), s, s2a)
                        End If
                    End If
                    If s2.Length > 0 Then
                        size = g3.MeasureString(s2, game.BradatroFont8c)
                        tempo = size.Width
                        DrawTextColouredBradatro(g3, s2, game.BradatroFont8c, boxXoffset1, userYPosition + 3, Color.LightGray)
                        DrawTextColouredBradatro(g3, returnString2, game.BradatroFont8b, boxXoffset1 + tempo + 3, userYPosition + 2, Color.WhiteSmoke)
                    End If
                    If s3.Length > 0 Then
                        size = g3.MeasureString(s3, game.BradatroFont8c)
                        tempo = size.Width
                        DrawTextColouredBradatro(g3, s3, game.BradatroFont8c, boxXoffset2, userYPosition + 3, Color.LightGray)
                        DrawTextColouredBradatro(g3, s5, game.BradatroFont8b, boxXoffset2 + tempo + 3, userYPosition + 2, Color.WhiteSmoke)
                        If s3a.Length > 1 Then
                            AddMouse(New Rectangle(boxXoffset2, userYPosition, boxXoffset1 - boxX, 21), s3, s3a)
                        End If
                    End If
                    userYPosition = userYPosition + 20
                Next
                userYPosition = userYPosition + 1
            End If


            userYPosition = userYPosition + 3
            DrawBlock(g3, ii, userYPosition, 300, 30, 0, 0, 0, 255)

            s = "Hex Combat History"
            size = g3.MeasureString(s, game.BradatroFont6)
            DrawTextColouredBradatro(g3, s, game.BradatroFont6, ii + 36, userYPosition + 6, Color.LightGray)
            If game.EditObj.Dc4_RightWindow_Expand2 = True Then
                expand2id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE1, 0, "Hide Hex Stats information", OwnBitmap, ii + 4, userYPosition, 1, 29), ii + 4, userYPosition, 29 + tempo, 29, 1)
            Else
                expand2id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE2, 0, "Show Hex Stats information", OwnBitmap, ii + 4, userYPosition, 1, 29), ii + 4, userYPosition, 29 + tempo, 29, 1)
            End If
            userYPosition = userYPosition + 30

            Dim pic2, pic3, iconNr As Int32
            ' Lists up to seven combat history rows collected at the start of dostuff. Each row
            ' draws icon 0 tinted in the regime's colour (each RGB value divided by 255) and then
            ' the row's own icon, 4 or 5, from 24-pixel cells on top of it.
            If game.EditObj.Dc4_RightWindow_Expand2 = True Then

                For j = 0 To s2List.Counter
                    If j <= 6 Then
                        userYPosition = userYPosition + 1
                        DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)


                        pic2 = game.Data.RegimeObj(s2List.Data1(j)).Red
                        pic = game.Data.RegimeObj(s2List.Data1(j)).Green
                        pic3 = game.Data.RegimeObj(s2List.Data1(j)).Blue

                        exPosition = 24
                        details = 24

                        iconNr = 0
                        DrawMod.DrawSimplePart2ColouredNew(g3, BitmapStore.GetBitmap(game.FIRELISTICONS, 1), New Rectangle(iconNr * exPosition, 0, 24, 24), New Rectangle(ii + 13, userYPosition, 20, 20), CSng(pic2 / 255), CSng(pic / 255), CSng(pic3 / 255), 1.0)

                        iconNr = s2List.Id(j)
                        s = f1.Id(j)
                        DrawMod.DrawSimplePart2(g3, BitmapStore.GetBitmap(game.FIRELISTICONS, 1), New Rectangle(iconNr * exPosition, 0, 24, 24), New Rectangle(ii + 13, userYPosition, 20, 20))

                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 35, userYPosition + 3, Color.LightGray)
                        userYPosition = userYPosition + 20
                    End If
                Next
                ' Padding rows after the entries; "None" is written only when the list is empty
                ' (Counter -1).
                For j = s2List.Counter To 6
                    userYPosition = userYPosition + 1
                    DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)

                    If j = -1 Then
                        s = "None"
                        DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 35, userYPosition + 3, Color.LightGray)
                    End If
                    userYPosition = userYPosition + 20
                Next
                userYPosition = userYPosition + 1
            End If

            userYPosition = userYPosition + 3
            DrawBlock(g3, ii, userYPosition, 300, 30, 0, 0, 0, 255)

            s = "Hex Supply Assets"
            ' The section header shows the location type's name when Location2 holds a location.
            If locType > -1 Then s = game.Data.LocTypeObj(locType).Name
            size = g3.MeasureString(s, game.BradatroFont6)
            DrawTextColouredBradatro(g3, s, game.BradatroFont6, ii + 36, userYPosition + 6, Color.LightGray)
            If game.EditObj.Dc4_RightWindow_Expand3 = True Then
                expand3id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE1, 0, "Hide Hex Stats information", OwnBitmap, ii + 4, userYPosition, 1, 29), ii + 4, userYPosition, 29 + tempo, 29, 1)
            Else
                expand3id = AddSubPart(New BradatroButtonPartClass(game.DC4_COLLAPSE2, 0, "Show Hex Stats information", OwnBitmap, ii + 4, userYPosition, 1, 29), ii + 4, userYPosition, 29 + tempo, 29, 1)
            End If
            userYPosition = userYPosition + 30


            If game.EditObj.Dc4_RightWindow_Expand3 = True Then
                userYPosition = userYPosition + 1
                ' Without a location the section shows a single "None" row.
                If locType < 0 Then
                    DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)
                    s = "None"
                    DrawTextColouredBradatro(g3, s, game.BradatroFont8c, ii + 35, userYPosition + 3, Color.LightGray)
                    userYPosition = userYPosition + 20
                End If

                If locType > -1 And locNr > -1 Then
                    ' Mode buttons appear only for supply bases in hexes owned by the current
                    ' turn's regime: five 59-by-20 cells at x = ii + j × 59 - 50, so the first
                    ' starts at 19.
                    If game.Data.LocTypeObj(locType).isSupplyBase = True And game.Data.MapObj(0).HexObj(game.Data.LocObj(locNr).X, game.Data.LocObj(locNr).Y).Regime = game.Data.Turn Then
                        DrawBlock(g3, ii + 10, userYPosition, 290, 40, 0, 0, 0, 255)
                        For j = 1 To 5
                            fading = False
                            foundFogLoc = False
                            ' The current mode is drawn as a filled block, green with an outline
                            ' when supplyBaseFixed is set. Other modes become clickable buttons in
                            ' SOmode(j), or plain grey text when the mode is fixed, so a fixed
                            ' base offers nothing to click.
                            If j = game.Data.LocObj(locNr).supplyBaseMode Then fading = True

                            s = ""
                            s4 = ""
                            If j = 1 Then s = "Regular"
                            If j = 2 Then s = "Build-Up"
                            If j = 3 Then s = "Deplete"
                            If j = 4 Then s = "Evacuate"
                            If j = 5 Then s = "Destroy"
                            If game.Data.LocObj(locNr).supplyBaseFixed > 0 And j = game.Data.LocObj(locNr).supplyBaseMode Then s5 = "FIXED"
                            If game.Data.LocObj(locNr).supplyBaseFixed > 0 Then foundFogLoc = True

                            If j = 1 Then s2 = "The Supply Base functions as a Logistical Node. It will NOT request any missing Supply or Fuel."
                            If j = 2 Then s2 = "The Supply Base functions as a Logistical Node. It will request any missing Supply or Fuel."
                            If j = 3 Then s2 = "The Supply Base has not Logistical function. Its Supply and Fuel will be used by your Units."
                            If j = 4 Then s2 = "The Supply Base has not Logistical function. Its Supply and Fuel will be transferred back to high command HQs."
                            If j = 5 Then s2 = "The Supply Base has not Logistical function. Its Supply and Fuel will be destroyed."

                            If foundFogLoc = True Then s2 = s2 & vbNewLine & "This mode is FIXED for this scenario. This means you cannot change the mode."

                            Dim Rect58 As Rectangle
                            Rect58 = New Rectangle()
                            Rect58 = New Rectangle(ii + (j * 59) - 50, userYPosition + 10, 59, 20)

                            If fading = True Then
                                If foundFogLoc = True Then
                                    DrawMod.DrawBlock(g3, Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height, 80, 160, 80, 255)
                                    DrawMod.DrawRectangle(g3, Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height, 80, 255, 80, 255, 1)
                                Else
                                    DrawMod.DrawBlock(g3, Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height, 80, 80, 80, 255)

                                End If
                                DrawMod.DrawTextColouredBradatroCenter(g3, s, DrawMod.TGame.BradatroFont8c, CInt(Rect58.Width / 2) + Rect58.X, Rect58.Y + 2, Color.White)
                            Else
                                If foundFogLoc = True Then
                                    DrawMod.DrawTextColouredBradatroCenter(g3, s, DrawMod.TGame.BradatroFont8c, CInt(Rect58.Width / 2) + Rect58.X, Rect58.Y + 2, Color.LightGray)
                                Else
                                    SOmode(j) = AddSubPart(New PlainTextButtonPartClass(New Rectangle(Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height), s, Color.LightGray, Color.WhiteSmoke, s2, OwnBitmap, Rect58.X, Rect58.Y), Rect58.X, Rect58.Y, Rect58.Width, Rect58.Height, 1)
                                End If
                            End If
                        Next
                        userYPosition = userYPosition + 40
                        userYPosition = userYPosition + 1
                    End If

                    Dim s8, s10 As String
                    ' Five rows with two label/value pairs at x = 25 and 160; every value becomes
                    ' "?" on a hex not owned by the current regime.
                    alps = 25
                    sfnumber = 160
                    For j = 1 To 5
                        userYPosition = userYPosition + 1
                        DrawBlock(g3, ii + 10, userYPosition, 290, 20, 0, 0, 0, 255)
                        s = ""
                        s2 = ""
                        s4 = ""
                        s5 = ""
                        If j = 1 Then
                            ' Structural percentage is 100 × current / type maximum, and logistics
                            ' is the type's Logistical value scaled by the same fraction: 50 of
                            ' 200 points with Logistical 40 give 25% and "+10".
                            tempo = (100 * game.Data.LocObj(locNr).StructuralPts / game.Data.LocTypeObj(locType).StructuralPts)
                            s10 = tempo.ToString & "%"
                            If foreignHex = True Then
                                s10 = "?"
                            End If
                            s = "Struc.Pts"
                            s5 = s10
                            tempo = game.Data.LocTypeObj(locType).Logistical * (game.Data.LocObj(locNr).StructuralPts / game.Data.LocTypeObj(locType).StructuralPts)
                            s10 = "+" & tempo.ToString
                            If foreignHex = True Then
                                s10 = "?"
                            End If
                            s4 = "Logistics"
                            s2 = s10
                        End If
                        If j = 2 Then
                            s8 = CStr(game.Data.LocObj(locNr).supply)
                            If foreignHex = True Then
                                s8 = "?"
                            End If
                            s = "Supply Pts"
                            s5 = s8
                            s8 = CStr(game.Data.LocObj(locNr).fuel)
                            If foreignHex = True Then
                                s8 = "?"
                            End If
                            s4 = "Fuel Pts"
                            s2 = s8
                        End If
                        If j = 3 Then
                            s8 = CStr(game.Data.LocObj(locNr).supplyIn)
                            If foreignHex = True Then
                                s8 = "?"
                            End If
                            s = "Supply In"
                            s5 = s8
                            s8 = CStr(game.Data.LocObj(locNr).fuelIn)
                            If foreignHex = True Then
                                s8 = "?"
                            End If
                            s4 = "Fuel In"
                            s2 = s8
                        End If
                        If j = 4 Then
                            s8 = CStr(game.Data.LocObj(locNr).supplyOutUnits)
                            If foreignHex = True Then
                                s8 = "?"
                            End If
                            s = "Sup > Units"
                            s5 = s8
                            s8 = CStr(game.Data.LocObj(locNr).fuelOutUnits)
                            If foreignHex = True Then
                                s8 = "?"
                            End If
                            s4 = "Fuel > Units"
                            s2 = s8
                        End If
                        If j = 5 Then
                            s8 = CStr(game.Data.LocObj(locNr).supplyEvacuated)
                            If foreignHex = True Then
                                s8 = "?"
                            End If
                            s = "Supply evac."
                            s5 = s8
                            s8 = CStr(game.Data.LocObj(locNr).fuelEvacuated)
                            If foreignHex = True Then
                                s8 = "?"
                            End If
                            s4 = "Fuel ecac."
                            s2 = s8
                        End If

                        If s.Length > 0 Then
                            size = g3.MeasureString(s, game.BradatroFont8c)
                            tempo = size.Width
                            DrawTextColouredBradatro(g3, s, game.BradatroFont8c, alps, userYPosition + 3, Color.LightGray)
                            DrawTextColouredBradatro(g3, s5, game.BradatroFont8b, alps + tempo + 3, userYPosition + 2, Color.WhiteSmoke)
                        End If
                        If s4.Length > 0 Then
                            size = g3.MeasureString(s4, game.BradatroFont8c)
                            tempo = size.Width
                            DrawTextColouredBradatro(g3, s4, game.BradatroFont8c, sfnumber, userYPosition + 3, Color.LightGray)
                            DrawTextColouredBradatro(g3, s2, game.BradatroFont8b, sfnumber + tempo + 3, userYPosition + 2, Color.WhiteSmoke)
                        End If
                        userYPosition = userYPosition + 20
                    Next
                    userYPosition = userYPosition + 1
                End If


            End If


        End If

        ' Releases the Graphics object taken on OwnBitmap at the start of the rebuild.
        If IsNothing(g3) = False Then
            g3.Dispose()
            g3 = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Fills the tooltip fields for point (x, y). Mouse areas are searched first, newest first, and
    ''' the first hit decides and ends the search. TipButton is set only for areas with MouseData
    ''' above 0. Text containing "MX-ENTR" gets "&lt;FIXEDSYS&gt;" appended to its title.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Int32, ByVal y As Int32)
        Dim i As Int32

        For i = MouseCounter To 0 Step -1
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    If MouseData(i) > 0 Then game.EditObj.TipButton = True
                    game.EditObj.TipTitle = MouseTitle(i)
                    game.EditObj.TipText = MouseText(i)
                    If InStr(game.EditObj.TipText, "MX-ENTR") > 0 Then
                        game.EditObj.TipTitle = game.EditObj.TipTitle & "<FIXEDSYS>"
                    End If
                    Exit Sub
                End If
            End If
        Next

        ' Sub-parts are searched newest first, and each is asked for its own tooltip. If it does
        ' not set TipButton, its Descript is used instead, and the search stops at the first
        ' sub-part that has one.
        If SubPartCounter > -1 Then
            For i = SubPartCounter To 0 Step -1
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        game.EditObj.TipButton = False
                        SubPartList(i).HandleToolTip(x - SubPartX(i), y - SubPartY(i))
                        If game.EditObj.TipButton = True Then
                            Exit Sub
                        End If
                        If SubPartList(i).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(i).Descript
                            Exit For
                        End If
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Runs as the delegate when a popup opened from this window closes. It restores the selection
    ''' cached before an HQ switch and starts the battle timer for pending land or ranged attacks.
    ''' Otherwise it reselects the order unit, resets the target and area fields and rebuilds the
    ''' panel.
    ''' </summary>
    Public Sub PopUpRefresh()
        ' Undoes the switch to the HQ made before opening the officer or card popup.
        If cacheUnitSelected > -1 Then
            game.EditObj.UnitSelected = cacheUnitSelected
            cacheUnitSelected = -1
        End If
        ' For a land attack (OrderType 2) or a ranged attack (OrderType 11), units left in
        ' TempUnitList start the battle timer one second from now and end the method without the
        ' reset and refresh below. An empty list cancels the order.
        If game.EditObj.OrderType = 2 Then
            If game.EditObj.TempUnitList.counter > -1 Then
                game.EditObj.BattleTimerActive = True
                game.EditObj.battleTimerInterceptFire = False
                game.EditObj.BattleAnimNr = 0
                game.EditObj.BattleTimer = DateTime.Now + New TimeSpan(0, 0, 0, 0, 1000)
                Exit Sub
            Else
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.OrderType = 0
            End If
        End If
        If game.EditObj.OrderType = 11 Then
            If game.EditObj.TempUnitList.counter > -1 Then
                game.EditObj.BattleTimerActive = True
                game.EditObj.battleTimerInterceptFire = False
                game.EditObj.BattleAnimNr = 0
                game.EditObj.BattleTimer = DateTime.Now + New TimeSpan(0, 0, 0, 0, 1000)
                Exit Sub
            Else
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.OrderType = 0
            End If
        End If
        ' When an order unit is set it becomes the selection, and the selected hex moves to its
        ' position; otherwise the order type is cleared.
        If game.EditObj.OrderUnit > -1 Then
            game.EditObj.UnitSelected = game.EditObj.OrderUnit
            game.SelectX = game.Data.UnitObj(game.EditObj.UnitSelected).X
            game.SelectY = game.Data.UnitObj(game.EditObj.UnitSelected).Y
        Else
            game.EditObj.OrderType = 0
        End If
        game.EditObj.TargetX = -1
        game.EditObj.TargetY = -1
        game.EditObj.AreaSlot = -1
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1
        game.EditObj.AreaMap = -1
        game.EditObj.AreaValue = -1
        ' When rule variable 701 is 1 or more, udsReturnFromPopup is set before the rebuild.
        If game.Data.RuleVar(701) >= 1 Then
            game.EditObj.udsReturnFromPopup = True
        End If
        DoRefresh()
    End Sub

    ''' <summary>
    ''' Handles clicks. Nothing reacts while a tutorial order is active. Sub-parts are checked
    ''' first, oldest first, and only those with SubPartOverlay above 0 react. Standing-order and
    ''' mode buttons change game data directly and rebuild, while the other buttons open popups.
    ''' Mouse areas come next for the portrait and the hand cards, and the last part decides whether
    ''' the click may pass to windows below.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Int32, ByVal y As Int32, ByVal b As Int32) As WindowReturnClass

        Dim rc As New WindowReturnClass
        Dim okay As Int32
        If game.EditObj.TutOrder > -1 Then Return rc
        Dim n, m, i, j As Int32
        Dim loopz, dataType, data2 As Int32
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        If SubPartOverlay(i) > 0 Then
                            ' The clicked sub-part's ID is compared with every option slot from 1
                            ' to 6; the slot number j that matches decides the value written.
                            For j = 1 To 6
                                If SOmode(j) = SubPartID(i) Then
                                    n = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
                                    okay = game.Data.LocObj(n).Type
                                    If j = 1 Then
                                        ' Modes 1 and 2 restore the location's structural points
                                        ' to their value at turn start, and modes 3 to 5 set them
                                        ' to 0. The click applies at once without checking the
                                        ' fixed flag, since fixed bases get no buttons.
                                        game.Data.LocObj(n).supplyBaseMode = 1
                                        game.Data.LocObj(n).StructuralPts = game.Data.LocObj(n).startTurnStructuralPts
                                    End If
                                    If j = 2 Then
                                        game.Data.LocObj(n).supplyBaseMode = 2
                                        game.Data.LocObj(n).StructuralPts = game.Data.LocObj(n).startTurnStructuralPts
                                    End If
                                    If j = 3 Then
                                        game.Data.LocObj(n).supplyBaseMode = 3
                                        game.Data.LocObj(n).StructuralPts = 0
                                    End If
                                    If j = 4 Then
                                        game.Data.LocObj(n).supplyBaseMode = 4
                                        game.Data.LocObj(n).StructuralPts = 0
                                    End If
                                    If j = 5 Then
                                        game.Data.LocObj(n).supplyBaseMode = 5
                                        game.Data.LocObj(n).StructuralPts = 0
                                    End If
                                    dostuff()
                                    rc.SetFlag(True)
                                    Return rc
                                ElseIf SOrepl(j) = SubPartID(i) Then
                                    ' Replacement settings change only before round 1 or for the
                                    ' current regime's own unit; the slot-to-value mapping mirrors
                                    ' the button layout in dostuff.
                                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                        For n = 0 To game.Data.UnitCounter
                                            If n = game.EditObj.UnitSelected Then
                                                If game.Data.Round = 0 Or game.Data.UnitObj(n).Regime = game.Data.Turn Then
                                                    If j = 2 Then game.Data.UnitObj(n).SOReplacementPercent = 100
                                                    If j = 6 Then game.Data.UnitObj(n).SOReplacementPercent = 0
                                                    If j = 5 Then game.Data.UnitObj(n).SOReplacementPercent = 25
                                                    If j = 4 Then game.Data.UnitObj(n).SOReplacementPercent = 50
                                                    If j = 1 Then game.Data.UnitObj(n).SOReplacementPercent = 999
                                                    If j = 3 Then game.Data.UnitObj(n).SOReplacementPercent = 75
                                                End If
                                            End If
                                        Next
                                        dostuff()
                                        rc.SetFlag(True)
                                        Return rc
                                    End If
                                ElseIf SOretr(j) = SubPartID(i) Then
                                    ' Writes SODefendPercent as 100 minus the button's percentage
                                    ' (slot 1 = 0, 2 = 25, 3 = 50, 4 = 75) for the selected unit.
                                    For n = 0 To game.Data.UnitCounter
                                        If n = game.EditObj.UnitSelected Then
                                            If game.Data.Round = 0 Or game.Data.UnitObj(n).Regime = game.Data.Turn Then
                                                If j = 2 Then
                                                    game.Data.UnitObj(n).SODefendPercent = 25
                                                ElseIf j = 3 Then
                                                    game.Data.UnitObj(n).SODefendPercent = 50
                                                ElseIf j = 4 Then
                                                    game.Data.UnitObj(n).SODefendPercent = 75
                                                ElseIf j = 1 Then
                                                    game.Data.UnitObj(n).SODefendPercent = 0
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' The selected unit's value is then copied to every unit for
                                    ' which IsUnitInHQChain reports it is under the selected unit.
                                    For m = 0 To game.Data.UnitCounter
                                        If game.HandyFunctionsObj.IsUnitInHQChain(m, game.EditObj.UnitSelected) = True Then
                                            game.Data.UnitObj(m).SODefendPercent = game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent
                                        End If
                                    Next
                                    dostuff()
                                    rc.SetFlag(True)
                                    Return rc
                                ElseIf SOsup(j) = SubPartID(i) Then
                                    ' For an HQ of the current regime, or any HQ before round 1,
                                    ' the supply limit is written directly; otherwise the same
                                    ' mapping is applied through the unit loop with the same
                                    ' regime test. Slot 3 falls to the Else branch and gives 50.
                                    If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True And (game.Data.Round = 0 Or game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn) Then
                                        If j = 2 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75
                                        ElseIf j = 1 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 100
                                        Else
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50
                                        End If
                                    Else
                                        For n = 0 To game.Data.UnitCounter
                                            If n = game.EditObj.UnitSelected Then
                                                If game.Data.Round = 0 Or game.Data.UnitObj(n).Regime = game.Data.Turn Then
                                                    If j = 2 Then
                                                        game.Data.UnitObj(n).SOSupReqPercent = 75
                                                    ElseIf j = 1 Then
                                                        game.Data.UnitObj(n).SOSupReqPercent = 100
                                                    Else
                                                        game.Data.UnitObj(n).SOSupReqPercent = 50
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                    dostuff()
                                    rc.SetFlag(True)
                                    Return rc
                                ElseIf SOintercept(j) = SubPartID(i) Then
                                    ' Intercept settings change only before round 1 or for the
                                    ' current regime's own unit, with slot 1 = 100, 2 = 66, 3 = 33
                                    ' and 4 = 0.
                                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                        If j = 1 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 100
                                        ElseIf j = 2 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 66
                                        ElseIf j = 3 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 33
                                        ElseIf j = 4 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 0
                                        End If
                                        dostuff()
                                        rc.SetFlag(True)
                                        Return rc
                                    End If
                                End If
                            Next

                            ' Section toggles flip their flag and record lastOpened only when
                            ' opening, so the open limit in dostuff keeps the section that was
                            ' just opened and closes others.
                            Select Case SubPartID(i)

                                Case expand1id
                                    game.EditObj.Dc4_RightWindow_Expand1 = Not game.EditObj.Dc4_RightWindow_Expand1
                                    If game.EditObj.Dc4_RightWindow_Expand1 = True Then lastOpened = 1
                                    dostuff()
                                    rc.SetFlag(True)
                                    Return rc
                                Case expand2id
                                    game.EditObj.Dc4_RightWindow_Expand2 = Not game.EditObj.Dc4_RightWindow_Expand2
                                    If game.EditObj.Dc4_RightWindow_Expand2 = True Then lastOpened = 2
                                    dostuff()
                                    rc.SetFlag(True)
                                    Return rc
                                Case expand3id
                                    game.EditObj.Dc4_RightWindow_Expand3 = Not game.EditObj.Dc4_RightWindow_Expand3
                                    If game.EditObj.Dc4_RightWindow_Expand3 = True Then lastOpened = 3
                                    dostuff()
                                    rc.SetFlag(True)
                                    Return rc
                                Case expand4id
                                    game.EditObj.Dc4_RightWindow_Expand4 = Not game.EditObj.Dc4_RightWindow_Expand4
                                    If game.EditObj.Dc4_RightWindow_Expand4 = True Then lastOpened = 4
                                    dostuff()
                                    rc.SetFlag(True)
                                    Return rc
                                Case expand5id
                                    game.EditObj.Dc4_RightWindow_Expand5 = Not game.EditObj.Dc4_RightWindow_Expand5
                                    If game.EditObj.Dc4_RightWindow_Expand5 = True Then lastOpened = 5
                                    dostuff()
                                    rc.SetFlag(True)
                                    Return rc
                                Case expand6id
                                    game.EditObj.Dc4_RightWindow_Expand6 = Not game.EditObj.Dc4_RightWindow_Expand6
                                    If game.EditObj.Dc4_RightWindow_Expand6 = True Then lastOpened = 6
                                    dostuff()
                                    rc.SetFlag(True)
                                    Return rc
                                Case expand7id
                                    game.EditObj.Dc4_RightWindow_Expand7 = Not game.EditObj.Dc4_RightWindow_Expand7
                                    If game.EditObj.Dc4_RightWindow_Expand7 = True Then lastOpened = 7
                                    dostuff()
                                    rc.SetFlag(True)
                                    Return rc

                                Case attackButtonId
                                    game.EditObj.TempUnitList = New UnitList
                                    ' A land attack sets OrderType 2 and a ranged attack OrderType
                                    ' 11, with order and target at the selected hex and map, then
                                    ' opens popup 22. PopUpRefresh later checks the order type to
                                    ' start the battle.
                                    game.EditObj.OrderType = 2
                                    game.EditObj.OrderX = game.SelectX
                                    game.EditObj.OrderY = game.SelectY
                                    game.EditObj.OrderMap = game.EditObj.MapSelected
                                    game.EditObj.TargetX = game.SelectX
                                    game.EditObj.TargetY = game.SelectY
                                    game.EditObj.TargetMap = game.EditObj.MapSelected
                                    game.EditObj.PopupValue = 22
                                    rc.AddCommand(5, 14)
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    rc.SetFlag(True)
                                    Return rc
                                Case artAttackButtonId
                                    game.EditObj.TempUnitList = New UnitList
                                    game.EditObj.OrderType = 11
                                    game.EditObj.OrderX = game.SelectX
                                    game.EditObj.OrderY = game.SelectY
                                    game.EditObj.OrderMap = game.EditObj.MapSelected
                                    game.EditObj.TargetX = game.SelectX
                                    game.EditObj.TargetY = game.SelectY
                                    game.EditObj.TargetMap = game.EditObj.MapSelected
                                    game.EditObj.PopupValue = 22
                                    rc.AddCommand(5, 14)
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    rc.SetFlag(True)
                                    Return rc
                                ' The remaining buttons only set their popup number, add the popup
                                ' command and register PopUpRefresh; disabled variants live in
                                ' other fields and never match here.
                                Case TransportButtonId
                                    DrawMod.TGame.EditObj.PopupValue = 26
                                    rc.AddCommand(5, 14)
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh 'When popup is closed, these window need refresh
                                    rc.SetFlag(True)
                                    Return rc
                                Case BattleGroupButtonId
                                    DrawMod.TGame.EditObj.PopupValue = 27
                                    rc.AddCommand(5, 14)
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    rc.SetFlag(True)
                                    Return rc
                                Case HqUnitButtonId
                                    game.EditObj.PopupValue = 31
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh 'When popup is closed, these window need refresh
                                    rc.AddCommand(5, 14)
                                    rc.SetFlag(True)
                                    Return rc
                                Case autoMoveButtonId
                                    game.EditObj.PopupValue = 35
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh 'When popup is closed, these window need refresh
                                    rc.AddCommand(5, 14)
                                    rc.SetFlag(True)
                                    Return rc
                                Case BlowBridgeButtonId
                                    ' Blow bridge and building also register this window as
                                    ' form3windowClass, so their results come back through the
                                    ' form3 fields to handleTimer.
                                    game.EditObj.form3windowClass = Me
                                    game.EditObj.PopupValue = 32
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh 'When popup is closed, these window need refresh
                                    rc.AddCommand(5, 14)
                                    rc.SetFlag(True)
                                    Return rc
                                Case infraButtonId
                                    game.EditObj.form3windowClass = Me
                                    game.EditObj.PopupValue = 33
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    rc.AddCommand(5, 14)
                                    rc.SetFlag(True)
                                    Return rc
                            End Select

                        End If
                    End If
                End If
            Next

        End If

        ' Mouse areas are checked newest first for two kinds: the officer portrait (MouseData 50)
        ' and the hand cards (5000 to 6999).
        For i = MouseCounter To 0 Step -1
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width Then
                If y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then
                    ' The portrait opens popup 4 for the selected unit's HQ (the same switch as in
                    ' mode 1), with HandCard 0. The previous selection is cached for PopUpRefresh.
                    If MouseData(i) = 50 Then
                        cacheUnitSelected = game.EditObj.UnitSelected
                        n = game.EditObj.UnitSelected
                        If n > -1 Then
                            If game.Data.UnitObj(n).IsHQ = False Then
                                If game.Data.UnitObj(n).HQ > -1 Then n = game.Data.UnitObj(n).HQ
                            End If
                            game.EditObj.UnitSelected = n
                        End If
                        If n > -1 Then
                            game.EditObj.PopupValue = 4
                            game.EditObj.HandCard = 0
                            rc.AddCommand(5, 14)
                            game.EditObj.MyDelegate = AddressOf PopUpRefresh 'When popup is closed, these window need refresh
                            rc.SetFlag(True)
                            Return rc
                        End If
                    End If
                    ' Hand cards react only when rule variable 701 is above 0 and left/right click
                    ' mode is on. The clicked hand index (cardsel - 5000) picks the card from the
                    ' HQ's commander, the selection switches to that HQ, and popup 2 opens.
                    If MouseData(i) >= 5000 And MouseData(i) < 7000 Then
                        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
                            cardsel = MouseData(i)
                            loopz = game.EditObj.UnitSelected
                            If game.Data.UnitObj(loopz).IsHQ = False And game.Data.UnitObj(loopz).HQ > -1 Then loopz = game.Data.UnitObj(loopz).HQ
                            dataType = game.Data.UnitObj(loopz).Historical
                            game.EditObj.HandCard = game.Data.HistoricalUnitObj(dataType).HandCard(cardsel - 5000)
                            cacheUnitSelected = game.EditObj.UnitSelected
                            game.EditObj.UnitSelected = loopz
                            data2 = game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCard(cardsel - 5000)
                            game.EditObj.PopupValue = 2
                            rc.AddCommand(5, 14)
                            game.EditObj.MyDelegate = AddressOf PopUpRefresh 'When popup is closed, these window need refresh
                            rc.SetFlag(True)
                            Return rc
                        End If
                    End If
                End If
            End If
        Next
        ' Decides whether the click passes to windows below. With a mode open only the leftmost 21
        ' pixels let it through; in mode 0 only the strip within 30 pixels of the right edge
        ' blocks it, so on a 320-pixel bitmap x above 290 is blocked.
        If game.EditObj.rightSideBarMode > 0 Then
            If x < 22 Then
                rc.NoMouseClickBelow = False
            Else
                rc.NoMouseClickBelow = True
            End If
        Else
            If x > OwnBitmap.Width - 30 Then
                rc.NoMouseClickBelow = True
            Else
                rc.NoMouseClickBelow = False
            End If
        End If
        rc.SetFlag(False)
        Return rc

    End Function


    ''' <summary>
    ''' Key presses cause no action in this window; an empty result is returned.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Int32, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass

        Dim rc As New WindowReturnClass
        Return rc

    End Function


End Class
