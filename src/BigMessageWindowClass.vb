Public Class BigMessageWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Sub-part id of the close text button; this id and the other sub-part ids below use 0 for
    ''' "not added", which is what the guards at the top of ViewMessage test before removing.
    ''' </summary>
    Dim okid As Integer
    Dim ok2id As Integer
    Dim tbacknr As Integer
    Dim oktextid As Integer
    Dim noteid As Integer
    Dim note2id As Integer
    Dim cloudid As Integer
    Dim orderid As Integer
    Dim orderidb As Integer
    Dim Pic1Id As Integer
    Dim TAid As Integer

    ''' <summary>
    ''' Index into dyn.element of the option shown in the decide button, not a list position; -1
    ''' makes the next ViewMessage pick the first listed option.
    ''' </summary>
    Dim detailnr As Integer
    ''' <summary>
    ''' Message index selected in the bundle list; -1 makes ViewMessage fall back to coreMessage.
    ''' </summary>
    Dim detailnr2 As Integer

    Dim OptionsList5id As Integer
    ''' <summary>
    ''' Option list for the shown message; each entry stores the element index of its option, so a
    ''' click hands back a value usable as detailnr.
    ''' </summary>
    Dim OptionsList5Obj As ListClass
    Dim OptionsList6id As Integer
    ''' <summary>
    ''' Bundle list; each entry stores a message index, so a click or arrow key hands back a value
    ''' that becomes both detailnr2 and FromMessage.
    ''' </summary>
    Dim OptionsList6Obj As ListClass

    ''' <summary>
    ''' Message currently shown; -1 means there is nothing to show and ViewMessage draws only the
    ''' frame.
    ''' </summary>
    Dim FromMessage As Integer
    ''' <summary>
    ''' Message the popup opened on. It stays fixed while FromMessage follows bundle browsing. Its
    ''' MesGroup selects the bundle, and the MesChosen entry of FromMessage decides whether
    ''' options show as decided.
    ''' </summary>
    Dim coreMessage As Integer
    ''' <summary>
    ''' Parsed form of the shown message text, rebuilt on every ViewMessage; the decide click reads
    ''' option cost, event and temp values from it, so it must belong to the message on screen.
    ''' </summary>
    Dim dyn As DynamicData

    ''' <summary>
    ''' Both selections start at -1 so the first ViewMessage defaults the option to the first one
    ''' and the bundle row to the opening message.
    ''' </summary>
    Public Sub New(ByRef TGame As GameClass)
        MyBase.New(TGame, 960, 750, 8)
        FromMessage = TGame.EditObj.FromMessage
        coreMessage = FromMessage
        detailnr2 = -1
        detailnr = -1
        ViewMessage()
    End Sub

    ''' <summary>
    ''' Sub-parts are checked before plain mouse regions; a sub-part's own tooltip wins, then its
    ''' Descript text, and only a point outside all sub-parts reaches the mouse regions.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        MyBase.HandleToolTip(x, y)
        Dim n As Integer
        Dim i As Integer
        If SubPartCounter > -1 Then
            For n = 0 To SubPartCounter
                If x > SubPartX(n) And x < SubPartX(n) + SubPartW(n) Then
                    If y > SubPartY(n) And y < SubPartY(n) + SubPartH(n) Then
                        game.EditObj.TipButton = False
                        SubPartList(n).HandleToolTip(x - SubPartX(n), y - SubPartY(n))
                        ' The flag is cleared just before the call so a true value here can only
                        ' come from this sub-part.
                        If game.EditObj.TipButton = True Then
                            Exit Sub
                        End If
                        SubPartList(n).DescriptInfo(x - SubPartX(n), y - SubPartY(n))
                        If SubPartList(n).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(n).Descript
                            Exit Sub
                        End If
                    End If
                End If
            Next
        End If

        For n = 0 To MouseCounter
            If x > MouseRect(n).X And x < MouseRect(n).X + MouseRect(n).Width Then
                If y > MouseRect(n).Y And y < MouseRect(n).Y + MouseRect(n).Height Then 'And data is not 0
                    ' Title and text are set for any hit region, but the tip is only switched on
                    ' when the region carries data above 0.
                    If MouseData(n) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(n)
                    game.EditObj.TipText = MouseText(n)
                    Exit For
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the whole popup for FromMessage, detailnr and detailnr2. Buttons and the text area
    ''' are removed and re-added each time, while the two lists are refreshed in place when they
    ''' already exist, which keeps them as the same sub-parts between calls.
    ''' </summary>
    Sub ViewMessage()
        If okid > 0 Then RemoveSubPart(okid) : okid = 0
        If ok2id > 0 Then RemoveSubPart(ok2id) : ok2id = 0
        If orderid > 0 Then RemoveSubPart(orderid) : orderid = 0
        If orderidb > 0 Then RemoveSubPart(orderidb) : orderidb = 0


        If TAid > 0 Then RemoveSubPart(TAid) : TAid = 0

        ClearMouse()
        NewBackGroundAndClearAll(960, 750, 8)

        Dim g As Graphics
        Dim n As Integer

        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawMessFrame(OwnBitmap, g, 0, 0, 960, 750)
        ' The clean framed background is kept before anything else is drawn, so DrawFrame below
        ' can restore from it.
        BackBitmap = OwnBitmap.Clone

        If FromMessage = -1 Then
            g.Dispose()
            Exit Sub
        End If

        DrawMod.DrawBlockGradient(g, 660, 40, 150, 420, Color.FromArgb(96, 0, 0, 0), Color.FromArgb(0, 0, 0, 0))
        DrawMod.drawLineDot(g, 660, 40, 660, 460, Color.White, 1)
        DrawMod.drawLineDot(g, 660, 460, 860, 460, Color.White, 1)
        ' The message sound is stopped and restarted on every rebuild, including after a click on
        ' an option.
        If Len(game.Data.RegimeObj(game.Data.Turn).MessWav(FromMessage)) > 0 Then
            SoundMod.STopEventWave()
            SoundMod.PlayEventWave(game.AppPath & "sound/" & game.Data.RegimeObj(game.Data.Turn).MessWav(FromMessage), game.EditObj)
        End If

        dyn = New DynamicData(game.Data.RegimeObj(game.Data.Turn).MessString(FromMessage))
        OptionsList5Obj = New ListClass

        Dim listString As String
        Dim n2 As Integer
        Dim action As Integer
        Dim k As Integer
        Dim j As Integer
        j = -1
        k = -1

        ' A MesChosen value above 0 is the element index of the option already taken; only that
        ' one option is listed, prefixed with DECIDED. Otherwise every option field is listed.
        If game.Data.RegimeObj(game.Data.Turn).MesChosen(FromMessage) > 0 Then
            For n = 0 To dyn.elementCounter
                If dyn.element(n).type = DynamicType.OptionField And n = game.Data.RegimeObj(game.Data.Turn).MesChosen(FromMessage) Then
                    k = k + 1
                    ' The first listed option becomes the default selection; j is its position in
                    ' the list. For example, with option fields at elements 2 and 5 and detailnr
                    ' 5, j ends at 1.
                    If detailnr = -1 Then
                        detailnr = n
                    End If
                    If detailnr = n Then
                        j = k
                    End If
                    If dyn.element(n).optionpp > 0 Then
                        listString = "DECIDED: " & dyn.element(n).optiontitle & "#" & dyn.element(n).optiontext & "#" & dyn.element(n).optionpp.ToString & "PP"
                    Else
                        listString = "DECIDED: " & dyn.element(n).optiontitle & "#" & dyn.element(n).optiontext & "#" & dyn.element(n).optionpp.ToString & "PP"

                    End If
                    OptionsList5Obj.add(listString, n)
                End If
            Next
        Else
            For n = 0 To dyn.elementCounter
                If dyn.element(n).type = DynamicType.OptionField Then
                    k = k + 1
                    If detailnr = -1 Then
                        detailnr = n
                    End If
                    If detailnr = n Then
                        j = k
                    End If
                    If dyn.element(n).optionpp > 0 Then
                        listString = dyn.element(n).optiontitle & "#" & dyn.element(n).optiontext & "#" & dyn.element(n).optionpp.ToString & "PP"
                    Else
                        listString = dyn.element(n).optiontitle & "#" & dyn.element(n).optiontext & "#" & dyn.element(n).optionpp.ToString & "PP"

                    End If
                    OptionsList5Obj.add(listString, n)
                End If
            Next
        End If


        ' ListCount is -1 for an empty list here, so a message without options leaves any existing
        ' option list untouched. That is why callers that switch messages remove it first.
        If OptionsList5Obj.ListCount > -1 Then
            If OptionsList5id > 0 Then
                SubPartList(SubpartNr(OptionsList5id)).Refresh(OptionsList5Obj, j)
                SubPartFlag(SubpartNr(OptionsList5id)) = True
            Else
                OptionsList5id = AddSubPart(New BigListSubPartClass(OptionsList5Obj, 4, 565, j, game, False, "", False, True, 0, False, 50, False, OwnBitmap, 50, 550), 50, 550, 565, 160)
            End If
        End If


        'OK
        okid = AddSubPart(New TextButtonPartClass("CLOSE", 150, "Click to close this message popup.", OwnBitmap, 680, 400, False, False, 30, 13, game.BradatroFont4), 680, 400, 150, 30, 1)
        ok2id = AddSubPart(New BradatroButtonPartClass(game.BACKBUTTON, 0, "Exit this message popup [ESC]", OwnBitmap, 894, 24, 0, 35), 894, 24, 32, 32, 1)
        j = Int((270 - action) / 16)


        Dim diff As Integer = 0
        ' With no options the text area takes the room of the option list: 120 pixels more height.
        If OptionsList5Obj.ListCount = -1 Then
            diff = 120
        End If
        If game.Data.RegimeObj(game.Data.Turn).MesStyle(FromMessage) = 3 Then
            TAid = AddSubPart(New DynamicArea(game, 565, 510 + diff, game.Data.RegimeObj(game.Data.Turn).MessString(FromMessage), OwnBitmap, 50, 20, False, False, False), 50, 20, 565, 510 + diff)
        Else
            ' The line count is the available height divided by 17-pixel rows. With diff 0 it is
            ' Int(493/17) = 29 rows, 493 pixels high; with diff 120 it is Int(613/17) = 36 rows,
            ' 612 pixels high.
            TAid = AddSubPart(New TextAreaClass2(game, 565, Int((510 + diff - 17) / 17), game.BradatroFont8, "[tab]Message," & game.Data.RegimeObj(game.Data.Turn).MessString(FromMessage) & "[/tab]", 17, OwnBitmap, 50, 20, False, False, 0, False, 0, 0, 0, 0, True, True, False, True, False), 50, 20, 565, Int((510 + diff - 17) / 17) * 17)
        End If


        ' Only one of orderid and orderidb is set per rebuild. The clickable orderid is used when
        ' the message is undecided and the selected option costs no more than the regime's points;
        ' for example, cost 30 with 25 points shows the greyed orderidb.
        If OptionsList5Obj.ListCount > -1 Then
            If game.Data.RegimeObj(game.Data.Turn).MesChosen(FromMessage) > 0 Then
                orderidb = AddSubPart(New TextButtonPartClass("DECIDE (" & dyn.element(detailnr).optionpp.ToString & "PP)", 250, "You have already made a decision.", OwnBitmap, 640, 600 + 5, True, False, 60, 13, game.BradatroFont3), 640, 600 + 5, 250, 60, 0)
            Else
                If dyn.element(detailnr).optionpp <= game.Data.RegimeObj(game.Data.Turn).ResPts Then
                    orderid = AddSubPart(New TextButtonPartClass("DECIDE (" & dyn.element(detailnr).optionpp.ToString & "PP)", 250, "Click to make the selected decision.", OwnBitmap, 640, 600 + 5, False, False, 60, 13, game.BradatroFont3), 640, 600 + 5, 250, 60, 1)
                Else
                    orderidb = AddSubPart(New TextButtonPartClass("DECIDE (" & dyn.element(detailnr).optionpp.ToString & "PP)", 250, "You do not have the PP needed to take this decision.", OwnBitmap, 640, 600 + 5, True, False, 60, 13, game.BradatroFont3), 640, 600 + 5, 250, 60, 0)
                End If
            End If
        Else
            orderidb = AddSubPart(New TextButtonPartClass("DECIDE", 250, "No decision available with report you are viewing right now.", OwnBitmap, 640, 600 + 5, True, False, 60, 13, game.BradatroFont3), 640, 600 + 5, 250, 60, 0)

        End If

        OptionsList6Obj = New ListClass

        Dim bundleDyn As DynamicData
        Dim has As Boolean
        j = -1
        k = -1
        ' The bundle is always chosen by coreMessage's group, not by FromMessage, so browsing to
        ' another member keeps the same list.
        If detailnr2 = -1 Then
            detailnr2 = coreMessage
        End If

        For n = 0 To game.Data.RegimeObj(game.Data.Turn).MessCounter
            ' Messages with a negative group belong to no bundle and are skipped.
            If game.Data.RegimeObj(game.Data.Turn).MesGroup(n) > -1 Then
                If game.Data.RegimeObj(game.Data.Turn).MesGroup(n) = game.Data.RegimeObj(game.Data.Turn).MesGroup(coreMessage) Then
                    k = k + 1
                    If detailnr2 = -1 Then
                        detailnr2 = 0
                    End If
                    If detailnr2 = n Then
                        j = k
                    End If
                    ' Names of one character or less fall back to the full message text as the row
                    ' label.
                    If game.Data.RegimeObj(game.Data.Turn).MesName(n).Length > 1 Then
                        listString = game.Data.RegimeObj(game.Data.Turn).MesName(n)
                    Else
                        listString = game.Data.RegimeObj(game.Data.Turn).MessString(n)
                    End If


                    has = False
                    ' Each bundle member is parsed only to see whether it holds any option field.
                    ' Members with options get SMALLCHAR1 while undecided (MesChosen 0) and
                    ' SMALLCHAR2 once decided; members without options get no icon.
                    bundleDyn = New DynamicData(game.Data.RegimeObj(game.Data.Turn).MessString(n))
                    For n2 = 0 To bundleDyn.elementCounter
                        If bundleDyn.element(n2).type = DynamicType.OptionField Then
                            has = True
                        End If
                    Next

                    If has Then
                        If game.Data.RegimeObj(game.Data.Turn).MesChosen(n) = 0 Then
                            OptionsList6Obj.add(listString, n, "", "", "", "", -1, BitmapStore.GetBitmap(game.SMALLCHAR1))
                        Else
                            OptionsList6Obj.add(listString, n, "", "", "", "", -1, BitmapStore.GetBitmap(game.SMALLCHAR2))
                        End If
                    Else
                        OptionsList6Obj.add(listString, n)
                    End If
                End If
            End If
        Next

        ' Since ListCount is -1 when empty, the bundle list and its heading only appear when the
        ' group has more than one message.
        If OptionsList6Obj.ListCount > 0 Then
            DrawMod.DrawTextColouredBradatro(g, "REPORT BUNDLE", game.BradatroFont4, 680, 175, Color.White)
            If OptionsList6id > 0 Then
                SubPartList(SubpartNr(OptionsList6id)).Refresh(OptionsList6Obj, j)
                SubPartFlag(SubpartNr(OptionsList6id)) = True
            Else
                OptionsList6id = AddSubPart(New ListSubPartClass(OptionsList6Obj, 9, 180, j, game, False, "", False, True, 0, False, 50, False, OwnBitmap, 680, 200), 680, 200, 180, 160, 0)
            End If
        End If

        DrawMod.DrawTextColouredBradatro(g, "POLITICAL POINTS", game.BradatroFont4, 680, 102, Color.White)
        Dim x2 As Integer = 680
        Dim y2 As Integer = 125
        DrawMod.DrawBlockGradient2(g, x2 + 5, y2 - 1, 79, 20, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x2 + 5, y2, 80, 19)
        ' Trim strips the leading space Str gives non-negative numbers.
        listString = Trim(Str(game.Data.RegimeObj(game.Data.Turn).ResPts))
        DrawMod.DrawTextColouredBradatro(g, listString & "PP", game.BradatroFont5, x2 + 10, y2 + 4, Color.White)
        AddMouse(New Rectangle(x2 + 10, y2, 80, 20), "Available political points")
        g.Dispose()

    End Sub

    ''' <summary>
    ''' Arrow down and up (key codes 40 and 38) move the bundle selection and show that message,
    ''' following the same steps as a bundle list click. Escape (27) stops the sound and asks for
    ''' the overlay to be removed.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim n As Integer
        Dim windowReturn As New WindowReturnClass 'ingevuld met extra command
        If nr = 40 Then
            SubPartList(SubpartNr(OptionsList6id)).ShiftDown()
            detailnr2 = SubPartList(SubpartNr(OptionsList6id)).GetSelect()

            ' The text area and option list are removed before switching messages, so ViewMessage
            ' builds them new for the next message rather than keeping the old list when the new
            ' message has no options.
            RemoveSubPart(TAid) : TAid = 0
            RemoveSubPart(OptionsList5id) : OptionsList5id = 0
            FromMessage = detailnr2
            ' The old option index belongs to the previous message's elements, so it is reset to
            ' let ViewMessage pick that message's first option.
            detailnr = -1
            SubPartFlag(SubpartNr(OptionsList6id)) = True
            SubPartFlag(n) = True
            ViewMessage()

            windowReturn.SetFlag(True)
            Return windowReturn
        ElseIf nr = 38 Then
            SubPartList(SubpartNr(OptionsList6id)).ShiftUp()
            detailnr2 = SubPartList(SubpartNr(OptionsList6id)).GetSelect()
            detailnr = -1

            RemoveSubPart(TAid) : TAid = 0
            RemoveSubPart(OptionsList5id) : OptionsList5id = 0
            FromMessage = detailnr2
            SubPartFlag(SubpartNr(OptionsList6id)) = True
            SubPartFlag(n) = True
            ViewMessage()

            windowReturn.SetFlag(True)
            Return windowReturn
        ElseIf nr = 27 Then
            SoundMod.STopEventWave()
            windowReturn.AddCommand(6, 0) 'remove overlay
            windowReturn.SetFlag(True)
            Return windowReturn
        End If
        Return windowReturn
    End Function

    ''' <summary>
    ''' The point must lie strictly inside a sub-part, so edge pixels miss. Only the first sub-part
    ''' whose id matches a case handles the click; a hit on any other sub-part lets the loop go on.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim n As Integer
        Dim multiple As Boolean
        Dim windowReturn As New WindowReturnClass 'ingevuld met extra command

        Dim data As String

        Dim number As Integer
        Dim has As Boolean

        If SubPartCounter > -1 Then
            For n = 0 To SubPartCounter
                If x > SubPartX(n) And x < SubPartX(n) + SubPartW(n) Then
                    If y > SubPartY(n) And y < SubPartY(n) + SubPartH(n) Then
                        Select Case SubPartID(n)
                            Case TAid
                                SubPartList(n).Click(x - SubPartX(n), y - SubPartY(n), 1)
                                SubPartFlag(n) = True
                                windowReturn.SetFlag(True)
                                Return windowReturn
                            Case orderid
                                'add ordercommand
                                SoundMod.STopEventWave()

                                Dim startCounter As Integer = game.Data.RegimeObj(game.Data.Turn).MessCounter

                                ' Points are charged from dyn, the message currently on screen,
                                ' using the option held in detailnr.
                                game.Data.RegimeObj(game.Data.Turn).ResPts -= dyn.element(detailnr).optionpp
                                ' The decision is recorded on the bundle-selected message
                                ' (detailnr2), the shown message whose MesChosen the decided check
                                ' at the top of ViewMessage reads. A stored value of 0 counts as
                                ' undecided.
                                game.Data.RegimeObj(game.Data.Turn).MesChosen(detailnr2) = detailnr

                                ' The area coordinates are cleared before the option's event runs.
                                game.EditObj.AreaX = -1
                                game.EditObj.AreaY = -1
                                ' The option's event is run with eight of its temp values, passed
                                ' in the order 0, 1, 4, 5, 9, 7, 8, 10.
                                game.EventRelatedObj.DoCheckSpecificEvent(dyn.element(detailnr).optionevent, _
                                                                          dyn.element(detailnr).optiontempvar(0), _
                                                                          dyn.element(detailnr).optiontempvar(1), _
                                                                          dyn.element(detailnr).optiontempvar(4), _
                                                                          dyn.element(detailnr).optiontempvar(5), _
                                                                          dyn.element(detailnr).optiontempvar(9), _
                                                                          dyn.element(detailnr).optiontempvar(7), _
                                                                          dyn.element(detailnr).optiontempvar(8), _
                                                                          dyn.element(detailnr).optiontempvar(10))


                                ' The message count is compared with its value before the event.
                                ' If the event added messages, the newest one is handed on through
                                ' FromMessage with command 5,14 instead of closing the popup.
                                If game.Data.RegimeObj(game.Data.Turn).MessCounter > startCounter Then
                                    game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                    game.EditObj.PopupValue = 0
                                    windowReturn.AddCommand(5, 14)
                                Else
                                    windowReturn.AddCommand(6, 0) 'remove overlay
                                    windowReturn.SetFlag(True)
                                    Return windowReturn
                                End If


                                windowReturn.SetFlag(True)
                                Return windowReturn

                            Case OptionsList5id
                                ' The returned value is the option's element index; -1 means no
                                ' row was hit and nothing changes.
                                number = SubPartList(n).Click(x - SubPartX(n), y - SubPartY(n), 1)
                                SubPartFlag(n) = True
                                If number > -1 Then
                                    ' Only the option changes and FromMessage stays the same, so
                                    ' the rebuild keeps the text and bundle list and refreshes the
                                    ' option list and decide button.
                                    detailnr = number
                                    ViewMessage()
                                End If
                                windowReturn.SetFlag(True)
                                Return windowReturn
                            Case OptionsList6id
                                number = SubPartList(n).Click(x - SubPartX(n), y - SubPartY(n), 1)
                                SubPartFlag(n) = True
                                If number > -1 Then
                                    ' The returned value is a message index, used both as the
                                    ' bundle selection and as the message to show.
                                    detailnr2 = number

                                    RemoveSubPart(TAid) : TAid = 0
                                    RemoveSubPart(OptionsList5id) : OptionsList5id = 0
                                    FromMessage = detailnr2
                                    detailnr = -1

                                    ViewMessage()
                                End If
                                windowReturn.SetFlag(True)
                                Return windowReturn
                            Case okid, ok2id
                                SoundMod.STopEventWave()
                                windowReturn.AddCommand(6, 0) 'remove overlay
                                windowReturn.SetFlag(True)
                                Return windowReturn
                        End Select
                    End If
                End If
            Next
            ' A miss on every handled sub-part returns the flag false.
            windowReturn.SetFlag(False)
            Return windowReturn
        Else
            windowReturn.SetFlag(False)
            Return windowReturn
        End If
    End Function


End Class
