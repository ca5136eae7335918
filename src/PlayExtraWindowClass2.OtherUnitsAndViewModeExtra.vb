' Draws two parts of this window: a panel of the units in the selected hex that the regime whose
' turn it is can see, and an extra view-mode tab area. OtherUnits picks one of three layouts: a
' four-row grid, a two-row strip, or the fixed-position strip in OtherUnits1280. It adds a hover
' region for each unit icon through AddMouse. In the strip layouts, a transport owned by the
' current regime is drawn with the units attached to it right after it, and the spc flags stop a
' list slot from being drawn twice. DrawViewModeExtra runs a scenario event chosen by tab number
' and hosts its output as a sub-part, keeping the ids in extraTabId, smallTabId or rlist5id.
Imports System.Drawing.Graphics
Imports System.Windows.Forms.MouseButtons
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass



    ''' <summary>
    ''' Draws icons for units in the selected hex that CanWeSeeUnit reports as visible to the regime
    ''' whose turn it is. Hex lookups use the map in MapSelected at SelectX/SelectY. Both the panel
    ''' and the icons are drawn straight onto g.
    ''' </summary>
    Sub OtherUnits(ByVal g As System.Drawing.Graphics)
        Dim a, b, c, hexland, xpos, ypos, spr, k, loop9, loop10, loop11 As Integer
        Dim txt As String
        Dim xoffset, uid, loop12 As Integer
        Dim selectThis As Boolean
        Dim xpos2, ypos2, loop13 As Integer
        Dim offsetsize, addsize As Integer

        ' When RuleVar(701) is positive and left/right-click mode is on, the whole job goes to the
        ' 1280 layout and none of the code below runs.
        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
            OtherUnits1280(g)
            Exit Sub
        End If

        xoffset = 0
        ' A SelectX of -1 means no hex is selected, and every HexObj lookup below would index with
        ' it.
        If game.SelectX = -1 Then
            Exit Sub
        End If
        hexland = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
        spr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
        ' This first pass only counts visible units, so k ends at the visible count minus one; for
        ' example, three visible units leave k at 2. k is reset to -1 before the drawing pass.
        k = -1
        b = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
        ' The loops run from 0 To b inclusive, so UnitCounter is read as the last used index.
        ' Capping it at 15 limits every layout to at most 16 slots.
        If b > 15 Then b = 15
        For a = 0 To b
            uid = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(a)
            If game.HandyFunctionsObj.CanWeSeeUnit(uid, game.Data.Turn) > 0 Then
                k = k + 1
            End If
        Next a
        ' The panel is drawn only when the hex has both a landscape type and a sprite number.
        If hexland > -1 And spr > -1 Then
            ' With Product above 6 and RuleVar(410) set, a 210×200 grid panel is placed left of a
            ' centred 1280 area. For w=1920 that gives xpos = (1920-1280)/2-250 = 70, with the
            ' panel starting at x 90.
            If game.Data.Product > 6 And game.Data.RuleVar(410) > 0 Then
                xpos = (w - 1280) / 2 - 250
                ypos = 10
                DrawMod.DrawLeather(g, xpos + 20, ypos, 220, 210)
                DrawMod.DrawBlockGradient2(g, xpos + 20, ypos, 209, 199, game.BradatroCol1, game.BradatroCol2)
                DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, xpos + 20, ypos, 210, 200, -1, -1)

                loop10 = k


                k = -1
                b = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
                If b > 15 Then b = 15
                For loop9 = 0 To b
                    loop12 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(loop9)
                    If game.HandyFunctionsObj.CanWeSeeUnit(loop12, game.Data.Turn) > 0 Then
                        k = k + 1
                        ' The grid holds four icons per row, 48 px apart, on rows at y 15, 60, 105
                        ' and 150. For example, k=5 gives the second row and second column: xpos2
                        ' = xpos+30+48, ypos2 = 60. With b capped at 15, k never passes 15, so the
                        ' last row never overflows four columns.
                        If k <= 3 Then
                            xpos2 = xpos + 30 + k * 48
                            ypos2 = 15
                        Else
                            If k <= 7 Then
                                xpos2 = xpos + 30 + (k - 4) * 48
                                ypos2 = 60
                            Else
                                If k <= 11 Then
                                    xpos2 = xpos + 30 + (k - 8) * 48
                                    ypos2 = 105
                                Else
                                    xpos2 = xpos + 30 + (k - 12) * 48
                                    ypos2 = 150
                                End If
                            End If
                        End If


                        ' The selected flag passed to DrawUnit highlights the unit whose details
                        ' are currently shown.
                        selectThis = False
                        If game.EditObj.UnitSelected = loop12 Then selectThis = True
                        game.CustomBitmapObj.DrawUnit(loop12, selectThis, g, xpos2, ypos2, True, -1, -1, -1, False, -1)
                        ' In round 0 the tooltip lists the unit name and, if present, the
                        ' historical unit's name and ID, and gives no click action (-1). In other
                        ' rounds the action value is 10000 plus the unit index, so a click
                        ' identifies the unit.
                        If game.Data.Round = 0 Then
                            txt = game.Data.UnitObj(loop12).Name
                            txt = txt & vbCrLf
                            If game.Data.UnitObj(loop12).Historical > -1 Then
                                txt = txt & game.Data.HistoricalUnitObj(game.Data.UnitObj(loop12).Historical).Name
                                txt = txt & vbCrLf
                                txt = txt & "HIS-ID = " & game.Data.HistoricalUnitObj(game.Data.UnitObj(loop12).Historical).ID.ToString
                                txt = txt & vbCrLf
                            End If
                            AddMouse(New Rectangle(xpos2, ypos2, 37, 37), "UNIT INFO", txt, -1, -1)
                        Else
                            If game.EditObj.UnitSelected = loop12 Then
                                AddMouse(New Rectangle(xpos2, ypos2, 37, 37), "SELECTED UNIT", "You are currently viewing this unit.", 10000 + loop12, -1)
                            Else
                                AddMouse(New Rectangle(xpos2, ypos2, 37, 37), "OTHER UNIT", "Click for details.", 10000 + loop12, -1)
                            End If
                        End If
                    End If
                Next loop9
            Else
                ' The default layout is a 410×100 strip at y 110, offset from a centred 1024 area;
                ' for w=1280, xpos is 128.
                xpos = (w - 1024) / 2
                ypos = 110
                DrawMod.DrawLeather(g, xpos + 20, ypos, 420, 110)
                DrawMod.DrawBlockGradient2(g, xpos + 20, ypos, 409, 99, game.BradatroCol1, game.BradatroCol2)
                DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, xpos + 20, ypos, 410, 100, -1, -1)

                loop10 = k

                k = -1

                b = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
                If b > 15 Then b = 15
                ' spc is indexed by position in the hex's UnitList, not by unit id. It marks slots
                ' already drawn so that units pulled forward under their transport are not drawn
                ' again. Slots 0..15 fit easily in its 100 entries.
                Dim spc(99) As Boolean
                For loop9 = 0 To b
                    loop12 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(loop9)
                    ' The second test matters because the inner loop below can mark later slots
                    ' before the outer loop reaches them.
                    If game.HandyFunctionsObj.CanWeSeeUnit(loop12, game.Data.Turn) > 0 And spc(loop9) = False Then
                        ' A unit gets its own slot if it is not attached, or if it belongs to
                        ' another regime. Attached units of the current regime are skipped here
                        ' and drawn only by the inner loop under their transport.
                        If game.Data.UnitObj(loop12).attachedTo = -1 Or game.Data.UnitObj(loop12).Regime <> game.Data.Turn Then
                            k = k + 1
                            spc(loop9) = True
                            ' Eight icons fit per row at 48 px spacing; from k=8 on they go to a
                            ' second row at y 162. For example, k=10 gives xpos2 = xpos+30+96.
                            ' Each slot is drawn at most once, so k stays at or below 15.
                            If k <= 7 Then
                                xpos2 = xpos + 30 + (k) * 48
                                ypos2 = 118
                            Else
                                xpos2 = xpos + 30 + (k - 8) * 48
                                ypos2 = 118 + 44
                            End If


                            selectThis = False
                            If game.EditObj.UnitSelected = loop12 Then selectThis = True

                            ' A translucent white block (alpha 100), reaching 4 px up and left of
                            ' the icon, marks an own transport as the head of a group.
                            If game.Data.UnitObj(loop12).TransportCounter > -1 And game.Data.UnitObj(loop12).Regime = game.Data.Turn Then
                                DrawMod.DrawBlock(g, xpos2 - 4, ypos2 - 4, 48, 44, 255, 255, 255, 100)
                            End If


                            game.CustomBitmapObj.DrawUnit(loop12, selectThis, g, xpos2, ypos2, True, -1, -1, -1, False, -1)
                            If game.Data.Round = 0 Then
                                txt = game.Data.UnitObj(loop12).Name
                                txt = txt & vbCrLf
                                If game.Data.UnitObj(loop12).Historical > -1 Then
                                    txt = txt & game.Data.HistoricalUnitObj(game.Data.UnitObj(loop12).Historical).Name
                                    txt = txt & vbCrLf
                                    txt = txt & "HIS-ID = " & game.Data.HistoricalUnitObj(game.Data.UnitObj(loop12).Historical).ID.ToString
                                    txt = txt & vbCrLf
                                End If
                                AddMouse(New Rectangle(xpos2, ypos2, 37, 37), "UNIT INFO", txt, -1, -1)
                            Else
                                If game.EditObj.UnitSelected = loop12 Then
                                    AddMouse(New Rectangle(xpos2, ypos2, 37, 37), "SELECTED UNIT", "You are currently viewing this unit.", 10000 + loop12, -1)
                                Else
                                    AddMouse(New Rectangle(xpos2, ypos2, 37, 37), "OTHER UNIT", "Click for details.", 10000 + loop12, -1)
                                End If
                            End If


                            ' After drawing an own transport, every slot is scanned again from 0
                            ' for own units attached to it, so they appear right after it, even
                            ' ones listed earlier in the hex. loop12 is reused for those units
                            ' while uid holds the transport; the outer loop reassigns loop12 on
                            ' its next pass.
                            If game.Data.UnitObj(loop12).TransportCounter > -1 And game.Data.UnitObj(loop12).Regime = game.Data.Turn Then
                                uid = loop12
                                For loop13 = 0 To b
                                    loop12 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(loop13)
                                    If game.HandyFunctionsObj.CanWeSeeUnit(loop12, game.Data.Turn) > 0 And spc(loop13) = False Then
                                        If game.Data.UnitObj(loop12).attachedTo = uid And game.Data.UnitObj(loop12).Regime = game.Data.Turn Then

                                            k = k + 1
                                            spc(loop13) = True
                                            If k <= 7 Then
                                                xpos2 = xpos + 30 + (k) * 48
                                                ypos2 = 118
                                            Else
                                                xpos2 = xpos + 30 + (k - 8) * 48
                                                ypos2 = 118 + 44
                                            End If


                                            selectThis = False
                                            If game.EditObj.UnitSelected = loop12 Then selectThis = True

                                            ' Attached units always get the same highlight block
                                            ' as their transport, so the whole group reads as one
                                            ' run of lit slots.
                                            DrawMod.DrawBlock(g, xpos2 - 4, ypos2 - 4, 48, 44, 255, 255, 255, 100)

                                            game.CustomBitmapObj.DrawUnit(loop12, selectThis, g, xpos2, ypos2, True, -1, -1, -1, False, -1)
                                            If game.Data.Round = 0 Then
                                                txt = game.Data.UnitObj(loop12).Name
                                                txt = txt & vbCrLf
                                                If game.Data.UnitObj(loop12).Historical > -1 Then
                                                    txt = txt & game.Data.HistoricalUnitObj(game.Data.UnitObj(loop12).Historical).Name
                                                    txt = txt & vbCrLf
                                                    txt = txt & "HIS-ID = " & game.Data.HistoricalUnitObj(game.Data.UnitObj(loop12).Historical).ID.ToString
                                                    txt = txt & vbCrLf
                                                End If
                                                AddMouse(New Rectangle(xpos2, ypos2, 37, 37), "UNIT INFO", txt, -1, -1)
                                            Else
                                                If game.EditObj.UnitSelected = loop12 Then
                                                    AddMouse(New Rectangle(xpos2, ypos2, 37, 37), "SELECTED UNIT", "You are currently viewing this unit.", 10000 + loop12, -1)
                                                Else
                                                    AddMouse(New Rectangle(xpos2, ypos2, 37, 37), "OTHER UNIT", "Click for details.", 10000 + loop12, -1)
                                                End If
                                            End If

                                        End If
                                    End If
                                Next loop13

                            End If

                        End If

                    End If
                Next loop9
            End If
        End If
    End Sub
    ''' <summary>
    ''' Lays out the same strip as the default OtherUnits branch, with the same transport grouping
    ''' and tooltip rules, but at a fixed place near the left edge. The panel is smaller (357×90 at
    ''' y 120), icons are 43 px apart, and the rows sit at y 125 and 166. OtherUnits hands off here
    ''' when RuleVar(701) and left/right-click mode are both set.
    ''' </summary>
    Sub OtherUnits1280(ByVal g As System.Drawing.Graphics)
        Dim a, b, c, hexland, xpos, ypos, spr, k, loop9, loop10, loop11 As Integer
        Dim txt As String
        Dim xoffset, uid, loop12 As Integer
        Dim selectThis As Boolean
        Dim xpos2, ypos2, loop13 As Integer
        Dim offsetsize, addsize As Integer

        xoffset = 0
        ' As in OtherUnits, no selected hex means nothing to draw, and the HexObj lookups would
        ' index with -1.
        If game.SelectX = -1 Then
            Exit Sub
        End If
        hexland = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
        spr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
        ' This counting pass mirrors OtherUnits: k ends at the visible count minus one and is
        ' reset before drawing.
        k = -1
        b = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
        If b > 15 Then b = 15
        For a = 0 To b
            uid = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(a)
            If game.HandyFunctionsObj.CanWeSeeUnit(uid, game.Data.Turn) > 0 Then
                k = k + 1
            End If
        Next a
        If hexland > -1 And spr > -1 Then
            ' The width-based value is replaced at once, so the panel always sits at x 53 (33 plus
            ' the 20 px margin below), whatever the window width.
            xpos = (w - 1280) / 2
            xpos = 0
            xpos += 33
            ypos = 120


            DrawMod.DrawLeather(g, xpos + 20, ypos, 357, 90)
            DrawMod.DrawBlockGradient2(g, xpos + 20, ypos, 356, 89, game.BradatroCol1, game.BradatroCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, xpos + 20, ypos, 357, 90, -1, -1)

            loop10 = k

            k = -1

            b = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
            If b > 15 Then b = 15
            ' spc again marks UnitList slots already drawn, keeping a unit pulled in under its
            ' transport from being drawn a second time.
            Dim spc(99) As Boolean
            For loop9 = 0 To b
                loop12 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(loop9)
                If game.HandyFunctionsObj.CanWeSeeUnit(loop12, game.Data.Turn) > 0 And spc(loop9) = False Then
                    ' Attached units of the current regime get no slot of their own; they appear
                    ' only next to their transport in the inner loop.
                    If game.Data.UnitObj(loop12).attachedTo = -1 Or game.Data.UnitObj(loop12).Regime <> game.Data.Turn Then
                        k = k + 1
                        spc(loop9) = True
                        ' For example, k=9 lands in the second row: xpos2 = 33+30+43 = 106, ypos2
                        ' = 166.
                        If k <= 7 Then
                            xpos2 = xpos + 30 + k * 43
                            ypos2 = 125
                        Else
                            xpos2 = xpos + 30 + (k - 8) * 43
                            ypos2 = 166
                        End If


                        selectThis = False
                        If game.EditObj.UnitSelected = loop12 Then selectThis = True

                        ' The highlight block stays 48×44 while icons are only 43 px apart, so the
                        ' blocks of neighbouring group members overlap by 5 px and join into one
                        ' band.
                        If game.Data.UnitObj(loop12).TransportCounter > -1 And game.Data.UnitObj(loop12).Regime = game.Data.Turn Then
                            DrawMod.DrawBlock(g, xpos2 - 4, ypos2 - 4, 48, 44, 255, 255, 255, 100)
                        End If

                        game.CustomBitmapObj.DrawUnit(loop12, selectThis, g, xpos2, ypos2, True, -1, -1, -1, False, -1)
                        If game.Data.Round = 0 Then
                            txt = game.Data.UnitObj(loop12).Name
                            txt = txt & vbCrLf
                            If game.Data.UnitObj(loop12).Historical > -1 Then
                                txt = txt & game.Data.HistoricalUnitObj(game.Data.UnitObj(loop12).Historical).Name
                                txt = txt & vbCrLf
                                txt = txt & "HIS-ID = " & game.Data.HistoricalUnitObj(game.Data.UnitObj(loop12).Historical).ID.ToString
                                txt = txt & vbCrLf
                            End If
                            AddMouse(New Rectangle(xpos2, ypos2, 37, 37), "UNIT INFO", txt, -1, -1)
                        Else
                            If game.EditObj.UnitSelected = loop12 Then
                                AddMouse(New Rectangle(xpos2, ypos2, 37, 37), "SELECTED UNIT", "You are currently viewing this unit.", 10000 + loop12, -1)
                            Else
                                AddMouse(New Rectangle(xpos2, ypos2, 37, 37), "OTHER UNIT", "Click for details.", 10000 + loop12, -1)
                            End If
                        End If


                        ' Own units attached to this transport are found by a full rescan from
                        ' slot 0 and drawn straight after it, as in the default strip layout.
                        If game.Data.UnitObj(loop12).TransportCounter > -1 And game.Data.UnitObj(loop12).Regime = game.Data.Turn Then
                            uid = loop12
                            For loop13 = 0 To b
                                loop12 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(loop13)
                                If game.HandyFunctionsObj.CanWeSeeUnit(loop12, game.Data.Turn) > 0 And spc(loop13) = False Then
                                    If game.Data.UnitObj(loop12).attachedTo = uid And game.Data.UnitObj(loop12).Regime = game.Data.Turn Then

                                        k = k + 1
                                        spc(loop13) = True
                                        If k <= 7 Then
                                            xpos2 = xpos + 30 + k * 43
                                            ypos2 = 125
                                        Else
                                            xpos2 = xpos + 30 + (k - 8) * 43
                                            ypos2 = 166
                                        End If


                                        selectThis = False
                                        If game.EditObj.UnitSelected = loop12 Then selectThis = True

                                        ' Every attached unit drawn here gets the group highlight,
                                        ' whatever its own transport state.
                                        DrawMod.DrawBlock(g, xpos2 - 4, ypos2 - 4, 48, 44, 255, 255, 255, 100)


                                        game.CustomBitmapObj.DrawUnit(loop12, selectThis, g, xpos2, ypos2, True, -1, -1, -1, False, -1)
                                        If game.Data.Round = 0 Then
                                            txt = game.Data.UnitObj(loop12).Name
                                            txt = txt & vbCrLf
                                            If game.Data.UnitObj(loop12).Historical > -1 Then
                                                txt = txt & game.Data.HistoricalUnitObj(game.Data.UnitObj(loop12).Historical).Name
                                                txt = txt & vbCrLf
                                                txt = txt & "HIS-ID = " & game.Data.HistoricalUnitObj(game.Data.UnitObj(loop12).Historical).ID.ToString
                                                txt = txt & vbCrLf
                                            End If
                                            AddMouse(New Rectangle(xpos2, ypos2, 37, 37), "UNIT INFO", txt, -1, -1)
                                        Else
                                            If game.EditObj.UnitSelected = loop12 Then
                                                AddMouse(New Rectangle(xpos2, ypos2, 37, 37), "SELECTED UNIT", "You are currently viewing this unit.", 10000 + loop12, -1)
                                            Else
                                                AddMouse(New Rectangle(xpos2, ypos2, 37, 37), "OTHER UNIT", "Click for details.", 10000 + loop12, -1)
                                            End If
                                        End If

                                    End If
                                End If
                            Next loop13

                        End If

                    End If

                End If
            Next loop9
        End If
    End Sub

    ''' <summary>
    ''' Builds the extra tab for the view mode. tabNr 2, 3 or 4 selects ExtraTabEvent2..4; any other
    ''' value uses ExtraTabEvent. The mode then depends on RuleVar(440) and that event number: a
    ''' message text panel, a location item table when the event is -2, or output from the event's
    ''' bottom text.
    ''' </summary>
    Sub DrawViewModeExtra(ByVal g As System.Drawing.Graphics, ByVal tabNr As Integer)
        Dim ta, eventid, loop8, loop11, sublistid As Integer
        Dim ter As System.Drawing.SizeF
        ' xoff centres a 1024-wide layout; for w=1280 it is 128, and for w=1920 it is 448.
        Dim xoff As Integer = CInt((w - 1024) / 2)

        ta = game.Data.ExtraTabEvent
        If tabNr = 2 Then
            ta = game.Data.ExtraTabEvent2
        End If
        If tabNr = 3 Then
            ta = game.Data.ExtraTabEvent3
        End If
        If tabNr = 4 Then
            ta = game.Data.ExtraTabEvent4
        End If
        eventid = -1
        ' The optional side panel event comes from RuleVar(450) and is used only on screens at
        ' least 1920 px wide.
        If game.Data.RuleVar(450) > 0 And game.ScreenWidth >= 1920 Then
            eventid = CInt(Val(game.Data.RuleVar(450)))
        End If
        If game.Data.RuleVar(440) < 1 Then

            DrawMod.DrawBlockGradient2(g, xoff + 6, 5, 1012, 210, game.BradatroCol1, game.BradatroCol2)
            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, xoff + 6, 5, 1012, 210, -1, -1)
            ' The event runs and the panel is built only while extraTabId is 0, ta is a real event
            ' and some regime has the turn. This branch needs nothing from the selected hex.
            If extraTabId = 0 And ta >= 0 And game.Data.Turn > -1 Then
                Dim loopLim As Integer = 2
                Dim tempMessCounter As Integer = game.Data.RegimeObj(game.Data.Turn).MessCounter
                ' The event is expected to add a message for the current regime, so MessCounter is
                ' compared before and after. If no message was added, an error box is shown and
                ' slot 0 is displayed; otherwise the newest message, at index MessCounter, becomes
                ' the panel text.
                game.EventRelatedObj.DoCheckSpecificEvent(ta, 0, 0, 0, 0, 0, 0, 0, 0, False)
                If game.Data.RegimeObj(game.Data.Turn).MessCounter = tempMessCounter Then
                    MsgBox("Error!!! The event called specified by ExecSetExtraTabEvent did not generate a message for our current regime.")
                    loopLim = 0
                Else
                    loopLim = game.Data.RegimeObj(game.Data.Turn).MessCounter
                End If
                Dim txt As String
                txt = game.Data.RegimeObj(game.Data.Turn).MessString(loopLim)

                extraTabId = AddSubPart(New DynamicArea(game, 1000, 200, txt, OwnBitmap, xoff + 12, 10, True, False, False), xoff + 12, 10, 1000, 200, 0)

                ' Putting MessCounter back to its earlier value leaves the event's message out of
                ' the regime's message count, so the text shows only in this tab.
                If game.Data.RegimeObj(game.Data.Turn).MessCounter > tempMessCounter Then
                    game.Data.RegimeObj(game.Data.Turn).MessCounter = tempMessCounter
                End If
            End If
        ElseIf ta = -2 Then
            Dim lid As Integer = -1
            ' The location is read from map 0, not from MapSelected; no selected hex leaves lid at
            ' -1.
            If game.SelectX > -1 Then lid = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location
            If lid > -1 Then
                ' RuleVar(404) holds a string list ID, which GetStringListByID turns into an index
                ' into StringListObj. Column 0 of each row holds an item type id, and column 1
                ' holds its display name.
                Dim lb As Integer = CInt(game.Data.RuleVar(404))
                Dim lid2 As Integer = game.HandyFunctionsObj.GetStringListByID(lb)
                rlist5obj = New ListClass
                rlist5obj.add("ITEM TYPE", -1, "PRESENT", "LOC IN", "LOC OUT", "CONSUMED", -1, Nothing, -1)
                Dim pres As Integer
                Dim tf, cq As Integer
                Dim locid As Integer
                Dim aid As Integer
                Dim txt As String
                Dim loc2 As Integer
                ' The loop runs 0 To Length inclusive, so Length is treated as the last row index.
                For loop8 = 0 To game.Data.StringListObj(lid2).Length
                    aid = CInt(Val(game.Data.StringListObj(lid2).Data(loop8, 0)))
                    ' A location without an item list gets an empty one here, so FindNr can run;
                    ' this changes the location's data as a side effect of drawing.
                    If IsNothing(game.Data.LocObj(lid).items) Then game.Data.LocObj(lid).items = New ItemList
                    ' FindNr gives -1 when the location holds none of this item, leaving the
                    ' present amount at 0; otherwise the list's Weight entry is the amount
                    ' present.
                    pres = game.Data.LocObj(lid).items.list.FindNr(aid, -1, -1, -1, -1, -1)
                    tf = 0
                    If pres > -1 Then
                        tf = game.Data.LocObj(lid).items.list.Weight(pres)
                    End If
                    Dim inpres As Integer = 0
                    Dim outpres As Integer = 0
                    Dim cons As Integer = 0
                    Dim spentpres As Integer = 0
                    ' The location log is summed per item: LogData3 of type 102 entries goes to
                    ' the in total, type 101 to the out total, type 103 to consumed, and type 202
                    ' to spent. Entries for other item ids or types are ignored.
                    For loop11 = 0 To game.Data.LocObj(lid).LogCounter
                        If game.Data.LocObj(lid).LogType(loop11) = 102 And game.Data.LocObj(lid).LogData1(loop11) = aid Then
                            inpres += game.Data.LocObj(lid).LogData3(loop11)
                        End If
                        If game.Data.LocObj(lid).LogType(loop11) = 101 And game.Data.LocObj(lid).LogData1(loop11) = aid Then
                            outpres += game.Data.LocObj(lid).LogData3(loop11)
                        End If
                        If game.Data.LocObj(lid).LogType(loop11) = 103 And game.Data.LocObj(lid).LogData1(loop11) = aid Then
                            cons += game.Data.LocObj(lid).LogData3(loop11)
                        End If
                        If game.Data.LocObj(lid).LogType(loop11) = 202 And game.Data.LocObj(lid).LogData1(loop11) = aid Then
                            spentpres += game.Data.LocObj(lid).LogData3(loop11)
                        End If
                    Next
                    txt = game.Data.StringListObj(lid2).GetData(0, aid, 1)
                    ' The int variables are reused as column values: cq is present, loc2 is in,
                    ' locid is out, pres is consumed and tf is spent, matching the header row's
                    ' PRESENT, LOC IN, LOC OUT and CONSUMED.
                    cq = tf
                    loc2 = inpres
                    locid = outpres
                    pres = cons
                    tf = spentpres
                    ' A row appears when any amount is positive. If spent is positive, it is added
                    ' in brackets after the in amount; for example, in 5 with spent 3 shows
                    ' "5(3)". A row where only spent is positive still appears, as "0(n)", while
                    ' items with every amount at zero are left out.
                    If (cq > 0 Or loc2 > 0 Or locid > 0 Or pres > 0) And tf < 1 Then

                        rlist5obj.add(txt, -1, cq.ToString, loc2.ToString, locid.ToString, pres.ToString, -1, Nothing, -1)
                    Else
                        If cq > 0 Or loc2 > 0 Or locid > 0 Or pres > 0 Or tf > 0 Then
                            rlist5obj.add(txt, -1, cq.ToString, loc2.ToString & "(" & tf.ToString & ")", locid.ToString, pres.ToString, -1, Nothing, -1)
                        End If
                    End If
                Next loop8

                ' The list sits 500×144 at y 59 under the title drawn at y 41. Its id goes to
                ' rlist5id, not extraTabId, so this branch never changes extraTabId.
                rlist5id = AddSubPart(New ListSubPartClass(rlist5obj, 8, 500, -1, game, False, "", False, False, 0, True, 350, False, OwnBitmap, xoff, 59, True, Nothing, 16), xoff, 59, 500, 144, 0)
                DrawMod.DrawTextColouredBradatro(g, "LOCATION ITEMS", game.BradatroFont8b, xoff + 7, 41, Color.White, False)
            Else
                DrawMod.DrawTextColouredBradatro(g, "NO LOCATION SELECTED", game.BradatroFont8b, xoff + 7, 41, Color.White, False)
            End If
        Else


            ' AreaX/AreaY are pointed at the selected hex while the event runs and then restored,
            ' so the event sees that hex without the editor's area changing. The selected unit is
            ' passed as an event argument, and the event's output is read back from UDSbottomText.
            Dim tempx As Integer = game.EditObj.AreaX
            Dim tempy As Integer = game.EditObj.AreaY
            game.EditObj.AreaX = game.SelectX
            game.EditObj.AreaY = game.SelectY
            game.EventRelatedObj.DoCheckSpecificEvent(ta, 0, 0, game.EditObj.UnitSelected, 0, 0, 0, 0, 0, False)
            game.EditObj.AreaX = tempx
            game.EditObj.AreaY = tempy
            ' The bottom panel is 1280 wide and starts 128 px left of xoff. With w=1280 that puts
            ' it at x 0, covering the full window width.
            extraTabId = AddSubPart(New UDSPartClass(game, 1280, 210, game.EditObj.UDSbottomText, OwnBitmap, -128 + xoff, 7, True, False, False, False, False, False), xoff - 128, 7, 1280, 210, 1)
            ' The side panel event runs with the same save, point and restore of AreaX/AreaY. Its
            ' 154-wide part goes just right of the main panel: for w=1920, the main panel spans
            ' 320..1600 and the side panel 1616..1770.
            If eventid > 0 Then
                tempx = game.EditObj.AreaX
                tempy = game.EditObj.AreaY
                game.EditObj.AreaX = game.SelectX
                game.EditObj.AreaY = game.SelectY
                game.EventRelatedObj.DoCheckSpecificEvent(eventid, 0, 0, game.EditObj.UnitSelected, 0, 0, 0, 0, 0, False)
                game.EditObj.AreaX = tempx
                game.EditObj.AreaY = tempy
                smallTabId = AddSubPart(New UDSPartClass(game, 154, 210, game.EditObj.UDSbottomText, OwnBitmap, 16 + xoff + 1280 - 128, 7, True, False, False, False, False, False), xoff + 16 + 1280 - 128, 7, 154, 210, 1)
            End If

        End If
    End Sub

End Class
