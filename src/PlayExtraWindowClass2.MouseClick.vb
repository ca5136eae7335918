Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass
    ''' <summary>
    ''' Handles one click on the unit panel. Fixed mouse regions are checked first, then
    ''' subparts. The first region that handles the click returns, and the flag tells the caller
    ''' whether to redraw.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        ' res collects the commands and the flag handed back to the caller. Two branches replace
        ' it with the map window's result from UdsClickUnit, and they add their redraw commands
        ' only after that replacement.
        Dim res As WindowReturnClass
        ' Go walks the fixed mouse regions from 0 to MouseCounter. Later, i walks the subparts and
        ' j is the option position inside a standing-order row.
        Dim Go As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        ' Map holds the map index of the HQ, or of the unit carrying it, during the HQ jump of
        ' case 1. The depot cases read map 0 directly instead.
        Dim Map As Integer
        Dim tempval As Integer
        Dim tempval2 As Integer
        Dim TempCoord As Coordinate
        Dim co As OrderResult
        Dim tempnr As Integer
        Dim tempcoordlist As CoordList
        Dim tempstring As String

        Dim o As Integer
        Dim p As Integer
        Dim q As Integer
        Dim r As Integer
        Dim horpos As Integer
        Dim vertpos As Integer
        Dim posstart As Integer
        Dim s As Integer
        Dim MapObj2 As MapWindowClass2
        Dim t As Integer
        Dim MapObj3 As MapWindowClass2
        Dim ColorMain As System.Windows.Forms.ColorDialog

        ' LocationIndexTMP holds the location found on the selected hex of map 0 in the depot mode
        ' cases 201 to 205. Loc_TypeTMP receives that location's type.
        Dim LocationIndexTMP As Integer
        Dim Loc_TypeTMP As Integer
        Dim factorX As Integer
        Dim factorA As Integer
        Dim factorB As Integer
        Dim CounterLineHistId As Integer
        Dim ColorUnit As Drawing.Color

        Dim countervar As Integer
        Dim countervar2 As Integer
        Dim countervar3 As Integer
        Dim countervar4 As Integer
        Dim AutoProcessLoopCounter As Integer
        Dim tempint As Integer
        Dim tempint4 As Integer
        Dim tempint10 As Integer
        Dim tempint11 As Integer
        Dim tempint12 As Integer
        Dim tempint13 As Integer
        Dim tempivar As Integer

        ' A new result is built for every click, so no command queued by an earlier click can
        ' reach the caller again.
        res = New WindowReturnClass

        ' While the battle timer runs, every click is ignored and the flag is not set.
        If game.EditObj.BattleTimerActive = True Then
            ' Nothing in EditObj or the game data is touched on this path, so no selection, order
            ' or mode can change while the timer runs.
            Return res
        End If
        ' MouseCounter is inclusive. Regions with MouseData 0 or below are skipped, and the
        ' bounds are strict, so a click on an edge misses. An unhandled hit falls through to
        ' the next rectangle and then to the subparts.
        For Go = 0 To MouseCounter
            ' The depot mode boxes drawn by DrawLocInfo1280 register 201 to 205 here, or -1 for an
            ' inert box, and -1 fails this test. The stat hotspots there pass 0 in the same
            ' argument, so they fail it too and only carry tooltips.
            If MouseData(Go) > 0 Then
                ' For a region with X 22 and Width 75, x from 23 to 96 is a hit, while x 22 or x
                ' 97 misses. The vertical test works the same way with Y and Height.
                If x > MouseRect(Go).X And x < MouseRect(Go).X + MouseRect(Go).Width Then
                    If y > MouseRect(Go).Y And y < MouseRect(Go).Y + MouseRect(Go).Height Then
                        ' A click with any other button skips every mouse region and reaches the
                        ' subpart section below, which does not check the button.
                        If b = 1 Then
                            ' The range tests run from the largest base down. A value of
                            ' 9999000 or more also passes the 99000 and 10000 tests, so moving
                            ' a branch earlier would send clicks to the wrong action. Here
                            ' MouseData minus 9999000 is a subformation index, so 9999003
                            ' selects SF 3. Clicking the selected SF again clears the
                            ' selection to -1.
                            If MouseData(Go) >= 9999000 Then
                                ' If neither the editor (Round 0) nor an allied or own turn
                                ' applies, nothing is returned here. The value then matches no
                                ' Select case, and the scan moves on to the next rectangle.
                                If game.Data.Round = 0 Or game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(game.EditObj.UnitSelected).Regime, False) Then
                                    ' Only redraw target 68 is queued here, against the four
                                    ' targets queued when the selected unit itself changes.
                                    res.AddCommand(CommandEnumType.RedrawScreen, 68)
                                    ' Comparing before storing turns a second click on the same
                                    ' subformation into a toggle. For 9999003 with SFSelected
                                    ' already 3, the result is -1. With SFSelected 1, the result
                                    ' is 3.
                                    If game.EditObj.SFSelected = MouseData(Go) - 9999000 Then
                                        game.EditObj.SFSelected = -1
                                    Else
                                        game.EditObj.SFSelected = MouseData(Go) - 9999000
                                    End If
                                    ' dostuff runs after the new SFSelected is stored, so it works
                                    ' from the updated selection.
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                End If
                            ElseIf MouseData(Go) >= 99000 Then
                                'select by sequence nr
                                For tempint = 0 To game.Data.UnitObj(game.EditObj.UnitSelected).SFCount
                                    ' In this range MouseData minus 99000 is a sequence number
                                    ' stored in SFList, not a list index. The loop converts it
                                    ' to an index: 99012 selects the tempint where
                                    ' SFList(tempint) = 12. The loop runs from 0 to SFCount
                                    ' inclusive. If no entry matches, SFSelected keeps its old
                                    ' value and the description popup still opens.
                                    If game.Data.UnitObj(game.EditObj.UnitSelected).SFList(tempint) = MouseData(Go) - 99000 Then
                                        ' The loop does not stop at the first match. If two
                                        ' entries held the same sequence number, the later index
                                        ' would be kept.
                                        game.EditObj.SFSelected = tempint
                                    End If
                                Next
                                'use desc popup
                                DrawMod.TGame.EditObj.PopupValue = 6
                                ' The description popup uses PopupValue 6, with PopUpRefresh
                                ' registered as its delegate.
                                res.AddCommand(CommandEnumType.Popup, 14)
                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                res.SetFlag(True)
                                ' This path sets SFSelected but does not call dostuff. It hands
                                ' back only the popup command and the flag.
                                Return res
                            ElseIf MouseData(Go) >= 10000 Then
                                'attempt to select unit
                                tempint10 = MouseData(Go) - 10000
                                ' Within this branch MouseData is at least 10000, so tempint10 is
                                ' at least 0. For example, 10005 names unit 5 and 10000 names unit
                                ' 0.
                                If tempint10 > -1 Then
                                    ' Clicking the unit that is already selected does nothing
                                    ' here.
                                    If tempint10 <> game.EditObj.UnitSelected Then 'if changing to another unit
                                        ' With RuleVar(701) set, selection goes through the
                                        ' map window's UdsClickUnit. Otherwise the unit is
                                        ' selected and centred directly. If no MapWindowClass2
                                        ' is open, this click selects nothing and the scan
                                        ' continues.
                                        If game.Data.RuleVar(701) > 0 Then
                                            ' GetWindow returns the open MapWindowClass2 or
                                            ' Nothing. Only a non-Nothing window is used, and the
                                            ' Nothing case lets the scan continue.
                                            MapObj3 = formref.Screeny.GetWindow(GetType(MapWindowClass2))
                                            If Not IsNothing(MapObj3) Then
                                                ' OldUnit has to be saved before UnitSelected is
                                                ' overwritten, or the previous selection is lost.
                                                game.EditObj.OldUnit = game.EditObj.UnitSelected
                                                ' UdsClickUnit is called after UnitSelected already
                                                ' holds the new unit. Its hex, map and unit
                                                ' arguments come from that unit's own X, Y and Map
                                                ' fields.
                                                game.EditObj.UnitSelected = tempint10
                                                ' res is replaced by the map window's result, so the
                                                ' redraw commands are added after this call.
                                                ' Commands added to the earlier res would be
                                                ' dropped.
                                                res = MapObj3.UdsClickUnit(game.Data.UnitObj(tempint10).X, game.Data.UnitObj(tempint10).Y, game.Data.UnitObj(tempint10).Map, True)
                                                ' The same four targets, 12, 67, 68 and 9, are
                                                ' queued by the direct selection below, by the HQ
                                                ' jump of case 1 and by a confirmed rename.
                                                res.AddCommand(CommandEnumType.RedrawScreen, 12)
                                                res.AddCommand(CommandEnumType.RedrawScreen, 67)
                                                res.AddCommand(CommandEnumType.RedrawScreen, 68)
                                                res.AddCommand(CommandEnumType.RedrawScreen, 9)
                                                dostuff()
                                                res.SetFlag(True)
                                                Return res
                                            End If
                                        Else
                                            ' Unlike the map window path, OldUnit is not written
                                            ' here, so it keeps whatever value it held before this
                                            ' click.
                                            game.EditObj.UnitSelected = tempint10
                                            ' The coordinate list is emptied here too, as in the
                                            ' HQ jump of case 1, before the map is centred.
                                            game.EditObj.TempCoordList = New CoordList
                                            ' CenterOnXY receives the new unit's X and Y, read
                                            ' after UnitSelected has been changed, so the view
                                            ' moves to the clicked unit and not to the old one.
                                            game.HandyFunctionsObj.CenterOnXY(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, False, -1, -1)
                                            res.AddCommand(CommandEnumType.RedrawScreen, 12)
                                            res.AddCommand(CommandEnumType.RedrawScreen, 67)
                                            res.AddCommand(CommandEnumType.RedrawScreen, 68)
                                            res.AddCommand(CommandEnumType.RedrawScreen, 9)
                                            dostuff()
                                            res.SetFlag(True)
                                            Return res
                                        End If
                                    End If
                                End If
                            ElseIf MouseData(Go) >= 9000 And MouseData(Go) < 9999 Then
                                ' For 9000 to 9998, MouseData minus 9000 is the slot in the
                                ' historical unit's HandCard list, so 9002 opens HandCard(2).
                                game.EditObj.PopupValue = 2
                                ' The historical record comes from the currently selected unit,
                                ' not from anything stored in the clicked region. The card list
                                ' read is therefore the hand of the unit on the panel.
                                tempint = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
                                ' HandCard receives the value stored in that slot, not the slot
                                ' number. PopupValue was set to 2 just above, so the popup is
                                ' opened for a card.
                                game.EditObj.HandCard = game.Data.HistoricalUnitObj(tempint).HandCard(MouseData(Go) - 9000)
                                ' Popup command 14 is also queued by the description popup
                                ' (PopupValue 6) and by code 50 (PopupValue 4). Only the
                                ' PopupValue set beforehand differs between these paths.
                                res.AddCommand(CommandEnumType.Popup, 14)
                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                res.SetFlag(True)
                                Return res
                            ElseIf MouseData(Go) >= 7000 And MouseData(Go) < 9000 Then
                                ' cardsel keeps the raw MouseData value, not a slot number.
                                ' Clicking the same card again clears it to -1.
                                If cardsel = MouseData(Go) Then
                                    ' -1 marks that no card is selected. dostuff then runs with
                                    ' the cleared value.
                                    cardsel = -1
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                Else
                                    ' A click on 7004 while 7002 was selected moves the selection
                                    ' straight to 7004, with no separate clear step.
                                    cardsel = MouseData(Go)
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                End If
                            ElseIf MouseData(Go) >= 5000 And MouseData(Go) < 7000 Then
                                ' With RuleVar(701) set and left/right-click mode on, one
                                ' click in the 5000 range opens the card popup at once. Here
                                ' cardsel minus 5000 is the hand slot, so 5002 gives
                                ' HandCard(2). Otherwise the click only toggles the selection,
                                ' as in the 7000 range.
                                If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode Then
                                    ' cardsel is stored even though the popup opens at once. It
                                    ' therefore holds the clicked code afterwards, just as a plain
                                    ' toggle click would leave it.
                                    cardsel = MouseData(Go)
                                    tempint = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
                                    ' For 5003 the slot is 3, so HandCard takes the card value
                                    ' held in HandCard(3) of the selected unit's historical
                                    ' record.
                                    game.EditObj.HandCard = game.Data.HistoricalUnitObj(tempint).HandCard(cardsel - 5000)
                                    tempint12 = game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCard(cardsel - 5000)
                                    game.EditObj.PopupValue = 2
                                    res.AddCommand(CommandEnumType.Popup, 14)
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    res.SetFlag(True)
                                    Return res
                                End If

                                ' When the rule or the click mode is off, a first click on 5002
                                ' selects it and a second click on 5002 clears it. The card popup
                                ' then comes from the playcardid button, which reads cardsel minus
                                ' 5000.
                                If cardsel = MouseData(Go) Then
                                    cardsel = -1
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                Else
                                    cardsel = MouseData(Go)
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                End If
                            ElseIf MouseData(Go) = 50 Then
                                ' Code 50 opens popup 4 with HandCard reset to 0, so the popup
                                ' does not receive a card value left over from an earlier click.
                                game.EditObj.PopupValue = 4
                                game.EditObj.HandCard = 0
                                res.AddCommand(CommandEnumType.Popup, 14)
                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                res.SetFlag(True)
                                Return res
                            ElseIf MouseData(Go) = 40 Then
                                ' Renaming happens only after the Yes/No confirmation. The
                                ' screen redraws are queued only on Yes, but dostuff runs
                                ' either way.
                                If MsgBox("Renaming might cause double names or other confusion. Are you sure you want to rename the unit?", MsgBoxStyle.YesNo, "Rename a Unit") = MsgBoxResult.Yes Then
                                    ' The historical index is read before either prompt, so the
                                    ' counter prompt below can offer the existing counter text as
                                    ' its default.
                                    tempint10 = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
                                    ' The prompt starts filled with the unit's current name, so
                                    ' pressing OK without typing stores the same name again.
                                    tempstring = InputBox("Give New Name for Unit", "Rename a Unit", game.Data.UnitObj(game.EditObj.UnitSelected).Name)
                                    ' Names are cut to 25 characters, so a 30-character entry
                                    ' keeps its first 25.
                                    If Len(tempstring) > 25 Then
                                        ' Left keeps the leading characters. For a 30-character
                                        ' entry, characters 26 to 30 are dropped before the blank
                                        ' test below.
                                        tempstring = Left(tempstring, 25)
                                    End If
                                    ' InputBox returns an empty string on Cancel. That, or an
                                    ' all-blank entry, leaves the name unchanged. The
                                    ' historical unit's name is updated only when the unit has
                                    ' a historical unit (Historical > -1).
                                    If Trim(tempstring) <> "" Then
                                        ' A unit with Historical -1 gets only its own Name
                                        ' changed, because there is no historical record to
                                        ' update.
                                        If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                                            game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).Name = tempstring
                                        End If
                                        game.Data.UnitObj(game.EditObj.UnitSelected).Name = tempstring
                                    End If
                                    ' With no historical unit the prompt starts empty. Whatever is
                                    ' typed is then not stored, because the test below finds no
                                    ' historical record to hold it.
                                    tempstring = InputBox("Give New Counter Text (max 5 characters)", "Rename a Unit", If(tempint10 > -1, game.Data.HistoricalUnitObj(tempint10).CounterString, ""))
                                    ' The counter text is cut to 5 characters. Blank input
                                    ' keeps the old text.
                                    If Len(tempstring) > 5 Then
                                        tempstring = Left(tempstring, 5)
                                    End If
                                    If Trim(tempstring) <> "" Then
                                        If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                                            ' CounterString lives only on the historical record,
                                            ' unlike Name, which also exists on the unit itself.
                                            game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).CounterString = tempstring
                                        End If

                                    End If
                                    res.AddCommand(CommandEnumType.RedrawScreen, 12)
                                    res.AddCommand(CommandEnumType.RedrawScreen, 67)
                                    res.AddCommand(CommandEnumType.RedrawScreen, 68)
                                    res.AddCommand(CommandEnumType.RedrawScreen, 9)
                                End If
                                ' dostuff also runs after a No answer, so the panel is rebuilt
                                ' even when nothing was renamed.
                                dostuff()
                                res.SetFlag(True)
                                Return res
                            End If
                            ' Fixed button ids are handled here. An unmatched value lets the
                            ' scan go on to the next rectangle.
                            Select Case MouseData(Go)
                                Case 1
                                    ' Here the unit's regime is passed first and the turn second,
                                    ' the reverse of the 9999000 branch. Outside the editor, a
                                    ' failed test returns nothing and the scan continues.
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) Or game.Data.Round = 0 Then
                                        ' An HQ value of -1 means the unit has no HQ. The click
                                        ' then changes nothing and the scan moves on to the next
                                        ' region.
                                        tempint10 = game.Data.UnitObj(game.EditObj.UnitSelected).HQ
                                        If tempint10 > -1 Then
                                            'attempt to switch to HQ
                                            If game.Data.UnitObj(tempint10).X > -1 Then
                                                tempint12 = tempint10
                                                game.SelectX = game.Data.UnitObj(tempint10).X
                                                game.SelectY = game.Data.UnitObj(tempint10).Y
                                            Else
                                                tempint12 = game.Data.UnitObj(tempint10).OnBoard
                                                game.SelectX = game.Data.UnitObj(game.Data.UnitObj(tempint10).OnBoard).X
                                                game.SelectY = game.Data.UnitObj(game.Data.UnitObj(tempint10).OnBoard).Y
                                            End If
                                            Map = game.Data.UnitObj(tempint12).Map
                                            ' Rotates the hex's unit list one step per pass
                                            ' until the HQ sits in slot 0. Each pass takes the
                                            ' last entry (index UnitCounter), shifts every other
                                            ' entry up one place and puts the saved entry at
                                            ' slot 0. Example: with [A, B, HQ] and UnitCounter
                                            ' 2, one pass gives [HQ, A, B] and the loop stops.
                                            ' The loop ends only when tempint12 (the HQ, or the
                                            ' unit carrying it) reaches slot 0 in the hex at
                                            ' SelectX, SelectY.
                                            Do While game.Data.MapObj(Map).HexObj(game.SelectX, game.SelectY).UnitList(0) <> tempint12
                                                ' The last entry is saved first because the shift
                                                ' below overwrites every slot from UnitCounter down
                                                ' to 1.
                                                tempint11 = game.Data.MapObj(Map).HexObj(game.SelectX, game.SelectY).UnitList(game.Data.MapObj(Map).HexObj(game.SelectX, game.SelectY).UnitCounter)
                                                ' Map stays the map of the HQ or its carrier on
                                                ' every pass, so only that map's hex is searched
                                                ' and reordered.
                                                Map = game.Data.UnitObj(tempint12).Map
                                                If game.Data.MapObj(Map).HexObj(game.SelectX, game.SelectY).UnitCounter > 0 Then
                                                    ' Copying from the top down moves each entry before
                                                    ' its source slot is overwritten. With UnitCounter
                                                    ' 2, slot 1 goes into slot 2, then slot 0 into slot
                                                    ' 1.
                                                    For countervar = game.Data.MapObj(Map).HexObj(game.SelectX, game.SelectY).UnitCounter To 1 Step -1
                                                        game.Data.MapObj(Map).HexObj(game.SelectX, game.SelectY).UnitList(countervar) = game.Data.MapObj(Map).HexObj(game.SelectX, game.SelectY).UnitList(countervar - 1)
                                                    Next countervar
                                                End If
                                                ' The saved last entry fills slot 0, which completes
                                                ' one rotation step before the Do While test runs
                                                ' again.
                                                game.Data.MapObj(Map).HexObj(game.SelectX, game.SelectY).UnitList(0) = tempint11
                                            Loop
                                            ' UnitSelected becomes the HQ itself even when its
                                            ' carrier was the unit moved to slot 0.
                                            game.EditObj.UnitSelected = tempint10
                                            ' The temporary coordinate list is cleared so the
                                            ' previous unit's overlay does not stay on the map.
                                            game.HandyFunctionsObj.SetcornerXY2(-1, -1, False)
                                            game.EditObj.TempCoordList = New CoordList
                                            ' With RuleVar(701) set, the map window handles the HQ
                                            ' as if its hex had been clicked. Without the rule,
                                            ' only the redraws below are queued.
                                            If game.Data.RuleVar(701) > 0 Then
                                                MapObj2 = formref.Screeny.GetWindow(GetType(MapWindowClass2))
                                                If Not IsNothing(MapObj2) Then
                                                    res = MapObj2.UdsClickUnit(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, game.Data.UnitObj(game.EditObj.UnitSelected).Map, True)
                                                    ' The list is emptied again after UdsClickUnit, so
                                                    ' any coordinates that call stored in it are dropped
                                                    ' before the redraw.
                                                    game.EditObj.TempCoordList = New CoordList
                                                    res.AddCommand(CommandEnumType.RedrawScreen, 12)
                                                    res.AddCommand(CommandEnumType.RedrawScreen, 67)
                                                    res.AddCommand(CommandEnumType.RedrawScreen, 68)
                                                    res.AddCommand(CommandEnumType.RedrawScreen, 9)
                                                    dostuff()
                                                    res.SetFlag(True)
                                                    Return res
                                                End If
                                            Else
                                                ' This path does not centre the map on the HQ,
                                                ' whereas the direct unit selection above does call
                                                ' CenterOnXY.
                                                res.AddCommand(CommandEnumType.RedrawScreen, 12)
                                                res.AddCommand(CommandEnumType.RedrawScreen, 67)
                                                res.AddCommand(CommandEnumType.RedrawScreen, 68)
                                                res.AddCommand(CommandEnumType.RedrawScreen, 9)
                                                dostuff()
                                                res.SetFlag(True)
                                                Return res
                                            End If
                                            ' This is reached when RuleVar(701) is set but no
                                            ' map window is open. The selection has already
                                            ' moved to the HQ, but no redraw is queued.
                                            res.SetFlag(True)
                                            Return res
                                        End If
                                    End If
                                Case 2
                                    ' Only the selected unit is changed, and only in the
                                    ' editor or on its owner's turn. The defend percent steps
                                    ' 0 → 25 → 50 → 75 → 0, and any other stored value resets
                                    ' to 0.
                                    For tempint10 = 0 To game.Data.UnitCounter
                                        ' Only the selected unit can match, so the loop changes at
                                        ' most one unit, and only in the editor or on that unit's
                                        ' own side's turn.
                                        If tempint10 = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(tempint10).Regime = game.Data.Turn) Then
                                            ' Example: a stored 75 falls to the Else branch and
                                            ' becomes 0. A stored 30 also becomes 0.
                                            If game.Data.UnitObj(tempint10).SODefendPercent = 0 Then
                                                game.Data.UnitObj(tempint10).SODefendPercent = 25
                                            ElseIf game.Data.UnitObj(tempint10).SODefendPercent = 25 Then
                                                game.Data.UnitObj(tempint10).SODefendPercent = 50
                                            ElseIf game.Data.UnitObj(tempint10).SODefendPercent = 50 Then
                                                game.Data.UnitObj(tempint10).SODefendPercent = 75
                                            Else
                                                game.Data.UnitObj(tempint10).SODefendPercent = 0
                                            End If
                                        End If
                                    Next tempint10
                                    ' Every unit in the selected unit's HQ chain then copies
                                    ' its defend percent. This loop has no regime or round
                                    ' test.
                                    For tempint10 = 0 To game.Data.UnitCounter
                                        ' The chain copy runs even when the loop above changed
                                        ' nothing. A click that was refused above can therefore
                                        ' still push the selected unit's current value to every
                                        ' unit in its chain.
                                        If game.HandyFunctionsObj.IsUnitInHQChain(tempint10, game.EditObj.UnitSelected) Then
                                            game.Data.UnitObj(tempint10).SODefendPercent = game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent
                                        End If
                                    Next
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                Case 3 'mode support req
                                    ' An HQ's supply request, like other units', needs the
                                    ' editor or its own turn. The
                                    ' value steps 50 → 75 → 100 → 50, and any other value
                                    ' becomes 50.
                                    If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ And (game.Data.Round = 0 Or game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn) Then
                                        ' Example: 75 becomes 100 and 100 becomes 50. A stored 60
                                        ' also becomes 50.
                                        If game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75
                                        ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 100
                                        Else
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50
                                        End If
                                    Else
                                        ' The non-HQ loop repeats the same cycle under the same
                                        ' round and turn test, so both branches give identical
                                        ' values for a unit.
                                        For tempint10 = 0 To game.Data.UnitCounter
                                            If tempint10 = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(tempint10).Regime = game.Data.Turn) Then
                                                If game.Data.UnitObj(tempint10).SOSupReqPercent = 50 Then
                                                    game.Data.UnitObj(tempint10).SOSupReqPercent = 75
                                                ElseIf game.Data.UnitObj(tempint10).SOSupReqPercent = 75 Then
                                                    game.Data.UnitObj(tempint10).SOSupReqPercent = 100
                                                Else
                                                    game.Data.UnitObj(tempint10).SOSupReqPercent = 50
                                                End If
                                            End If
                                        Next tempint10
                                    End If
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                Case 4
                                    ' When neither the editor nor the owner's turn applies, or
                                    ' when the unit has no air subformation, nothing returns here
                                    ' and the scan goes on to the next region.
                                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                        ' Only units with an air subformation have this order.
                                        ' The readiness stop steps down 100 → 75 → 50 → 25 →
                                        ' 100. Any value other than 25, 50 or 75 becomes 75,
                                        ' including 100.
                                        If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.UnitSelected, False, False, False) Then
                                            ' Example: 25 wraps back to 100. From 100 the Else
                                            ' branch gives 75, so a full round is 100, 75, 50, 25,
                                            ' 100.
                                            If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 25 Then
                                                game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 100
                                            ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 50 Then
                                                game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 25
                                            ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 75 Then
                                                game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 50
                                            Else
                                                game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 75
                                            End If
                                            dostuff()
                                            res.SetFlag(True)
                                            Return res
                                        End If
                                    End If
                                Case 7
                                    ' Example: 60 becomes 80, and 100 falls to the Else branch and
                                    ' becomes 0. A stored 33, as stand2 can leave it, also becomes
                                    ' 0.
                                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                        ' Intercept fire steps up in 20s, 0 → 20 → 40 → 60 →
                                        ' 80 → 100 → 0. Any other value resets to 0.
                                        If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 0 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 20
                                        ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 20 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 40
                                        ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 40 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 60
                                        ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 60 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 80
                                        ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 80 Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 100
                                        Else
                                            game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 0
                                        End If
                                        dostuff()
                                        res.SetFlag(True)
                                        Return res
                                    End If
                                Case 6
                                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                        For tempint10 = 0 To game.Data.UnitCounter
                                            ' The outer test has already checked the same round
                                            ' and turn conditions for the selected unit, so this
                                            ' inner test adds nothing for it. Example of the
                                            ' cycle: a stored 999 is not in the list and becomes
                                            ' 75, which then steps down 50, 25, 0 and back to 100.
                                            If tempint10 = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(tempint10).Regime = game.Data.Turn) Then
                                                ' Replacement percent cycles 100 → 999 → 75 → 50 →
                                                ' 25 → 0 → 100. Any value not in that list becomes
                                                ' 75.
                                                If game.Data.UnitObj(tempint10).SOReplacementPercent = 0 Then
                                                    game.Data.UnitObj(tempint10).SOReplacementPercent = 100
                                                ElseIf game.Data.UnitObj(tempint10).SOReplacementPercent = 25 Then
                                                    game.Data.UnitObj(tempint10).SOReplacementPercent = 0
                                                ElseIf game.Data.UnitObj(tempint10).SOReplacementPercent = 50 Then
                                                    game.Data.UnitObj(tempint10).SOReplacementPercent = 25
                                                ElseIf game.Data.UnitObj(tempint10).SOReplacementPercent = 75 Then
                                                    game.Data.UnitObj(tempint10).SOReplacementPercent = 50
                                                ElseIf game.Data.UnitObj(tempint10).SOReplacementPercent = 100 Then
                                                    game.Data.UnitObj(tempint10).SOReplacementPercent = 999
                                                Else
                                                    game.Data.UnitObj(tempint10).SOReplacementPercent = 75
                                                End If
                                                ' With RuleVar(977) set, 0 is skipped, so 25 goes to
                                                ' 0 and is then raised to 100.
                                                If game.Data.RuleVar(977) > 0 Then
                                                    ' The adjustment runs after the cycle step, so with
                                                    ' the rule on, a stored 25 goes to 0 and is raised
                                                    ' to 100 within the same click.
                                                    If game.Data.UnitObj(tempint10).SOReplacementPercent = 0 Then
                                                        game.Data.UnitObj(tempint10).SOReplacementPercent = 100
                                                    End If
                                                End If
                                            End If
                                        Next tempint10
                                        dostuff()
                                        res.SetFlag(True)
                                        Return res
                                    End If
                                Case 5
                                    ' Only HQs can change colour. Alpha is fixed at 255, only
                                    ' the RGB parts are stored, and Cancel keeps the old
                                    ' colour.
                                    If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                                        ' A new ColorDialog is created on each click and starts on
                                        ' the unit's current colour, built from its stored Red,
                                        ' Green and Blue.
                                        ColorMain = New System.Windows.Forms.ColorDialog
                                        ColorMain.Color = Drawing.Color.FromArgb(255, game.Data.UnitObj(game.EditObj.UnitSelected).Red, game.Data.UnitObj(game.EditObj.UnitSelected).Green, game.Data.UnitObj(game.EditObj.UnitSelected).Blue)
                                        ' ShowDialog blocks until the dialog closes. Only an OK
                                        ' result copies the chosen colour back into the unit.
                                        If ColorMain.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                            game.Data.UnitObj(game.EditObj.UnitSelected).Blue = ColorMain.Color.B
                                            game.Data.UnitObj(game.EditObj.UnitSelected).Green = ColorMain.Color.G
                                            game.Data.UnitObj(game.EditObj.UnitSelected).Red = ColorMain.Color.R
                                        End If
                                        ' The dialog is disposed on both OK and Cancel, before
                                        ' dostuff runs and the redraw is queued.
                                        ColorMain.Dispose()
                                        dostuff()
                                        ' Only redraw target 12 is queued here, unlike the four
                                        ' targets used when the selected unit changes.
                                        res.AddCommand(CommandEnumType.RedrawScreen, 12)
                                        res.SetFlag(True)
                                        Return res
                                    End If
                                Case 101 'set subviewmode
                                    ' Cases 101 to 104 map straight to sub-view modes 0 to 3.
                                    game.EditObj.SetSubViewMode = 0
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                Case 102
                                    game.EditObj.SetSubViewMode = 1
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                Case 103
                                    game.EditObj.SetSubViewMode = 2
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                Case 104
                                    game.EditObj.SetSubViewMode = 3
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                Case 201 'construct base
                                    ' The location index comes from Location2 of the selected
                                    ' hex on map 0, so that hex must hold a valid location.
                                    LocationIndexTMP = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
                                    ' These cases check neither the turn nor the owner themselves.
                                    ' DrawLocInfo1280 adds the 201 to 205 hotspots only when
                                    ' CanEditSB is True, which needs the hex's Regime to equal
                                    ' Turn. It also gives -1 to the active mode and to every box
                                    ' of a fixed base, so a click here always chooses a new mode.
                                    Loc_TypeTMP = game.Data.LocObj(LocationIndexTMP).Type
                                    ' Modes 1 and 2 restore StructuralPts to their
                                    ' start-of-turn value. Modes 3 to 5 set them to 0.
                                    game.Data.LocObj(LocationIndexTMP).supplyBaseMode = 1
                                    ' Example: a base in Destroy mode with startTurnStructuralPts
                                    ' 40 had StructuralPts set to 0 when Destroy was chosen.
                                    ' Choosing Regular afterwards puts it back to 40.
                                    game.Data.LocObj(LocationIndexTMP).StructuralPts = game.Data.LocObj(LocationIndexTMP).startTurnStructuralPts
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                Case 202 'construct depot1
                                    LocationIndexTMP = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
                                    Loc_TypeTMP = game.Data.LocObj(LocationIndexTMP).Type
                                    ' Build-Up, mode 2, restores structural points the same way as
                                    ' Regular.
                                    game.Data.LocObj(LocationIndexTMP).supplyBaseMode = 2
                                    game.Data.LocObj(LocationIndexTMP).StructuralPts = game.Data.LocObj(LocationIndexTMP).startTurnStructuralPts
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                Case 203 'construct depot2
                                    LocationIndexTMP = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
                                    Loc_TypeTMP = game.Data.LocObj(LocationIndexTMP).Type
                                    game.Data.LocObj(LocationIndexTMP).supplyBaseMode = 3
                                    ' Deplete and the two modes after it clear StructuralPts at
                                    ' once. The next draw in DrawLocInfo1280 then shows 0%
                                    ' structure and a +0 logistical bonus, because the bonus
                                    ' scales with StructuralPts.
                                    game.Data.LocObj(LocationIndexTMP).StructuralPts = 0
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                Case 204 'construct depot3
                                    LocationIndexTMP = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
                                    Loc_TypeTMP = game.Data.LocObj(LocationIndexTMP).Type
                                    ' Evacuate, mode 4, clears structural points like Deplete.
                                    game.Data.LocObj(LocationIndexTMP).supplyBaseMode = 4
                                    game.Data.LocObj(LocationIndexTMP).StructuralPts = 0
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                Case 205 'construct depot4
                                    LocationIndexTMP = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
                                    Loc_TypeTMP = game.Data.LocObj(LocationIndexTMP).Type
                                    ' Destroy, mode 5, clears structural points like Deplete. The
                                    ' value comes back only when Regular or Build-Up is chosen.
                                    game.Data.LocObj(LocationIndexTMP).supplyBaseMode = 5
                                    game.Data.LocObj(LocationIndexTMP).StructuralPts = 0
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                            End Select
                        End If
                    End If
                End If
            End If
        Next Go


        'subparts
        If SubPartCounter > -1 Then
            ' Subparts are tested in index order, and most hits return at once, so where parts
            ' overlap the lower index wins. Edges are outside, as with the mouse rectangles.
            ' The MouseData branches above need button 1, but this section handles any button
            ' and always passes 1 to Click.
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        ' j runs from 0 to 9 and is the option position in each standing-order
                        ' row. Indexes 0 to 9 of SOmode, SOretr, SOsup, SOintercept and SOrepl
                        ' are read.
                        j = 0
                        ' For each j, the five arrays are compared in the order SOmode, SOretr,
                        ' SOsup, SOintercept, SOrepl, and the first hit that returns wins. A
                        ' subpart id that matches none of them up to j = 9 goes on to the Select
                        ' Case below.
                        Do
                            If SOmode(j) = SubPartID(i) Then
                                ' In SOmode, j = 1 asks for combat move (moveMode 0) and j = 2
                                ' for march move (moveMode 1). Each warning is shown once.
                                ' After that, answer 1 is set and PopUpRefresh runs directly,
                                ' with no dialog.
                                If j = 1 And Not game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 0 Then
                                    ' dc4_temp_warning1done lives in EditObj and is also used by
                                    ' the stand1 button for a lone unit. A warning seen there
                                    ' therefore suppresses this one, and the reverse is also true.
                                    If game.EditObj.dc4_temp_warning1done = False Then
                                        game.EditObj.dc4_temp_warning1done = True
                                        tempstring = "GO TO COMBAT MOVE MODE" & vbNewLine
                                        tempstring = tempstring & "Remember it will cost 25AP to switch back to March Move Mode. Are you sure?"
                                        game.EditObj.PopupValue = 10  'use the question popup with parameter
                                        game.EditObj.QuestionText = tempstring
                                        game.EditObj.AnswerCount = 2
                                        game.EditObj.AnswerText(1) = "Yes"
                                        game.EditObj.AnswerTextMouseOver(1) = ""
                                        game.EditObj.AnswerText(2) = "No"
                                        game.EditObj.AnswerTextMouseOver(2) = ""
                                        game.EditObj.warningshown = True
                                        ' goToCombatMove and goToMarchMove are set as a pair, so
                                        ' exactly one of them is True when PopUpRefresh runs.
                                        goToCombatMove = True
                                        goToMarchMove = False
                                        res.AddCommand(CommandEnumType.Popup, 10)
                                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                        res.SetFlag(True)
                                        Return res
                                    Else
                                        ' AnswerChosen 1 is the "Yes" slot in the answer layout
                                        ' used above. Calling PopUpRefresh directly then acts on
                                        ' the order as a confirmed popup would.
                                        game.EditObj.AnswerChosen = 1
                                        goToCombatMove = True
                                        goToMarchMove = False
                                        Call PopUpRefresh()
                                        res.SetFlag(True)
                                        Return res
                                    End If
                                End If
                                ' This block is skipped both when the unit is already in march
                                ' mode and when the AP test below fails. Either way the click ends
                                ' at the plain redraw.
                                If j = 2 And Not game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 1 Then
                                    ' March mode needs at least 25 AP on the lowest unit. With
                                    ' less, the click falls through to a plain redraw and the
                                    ' mode stays the same.
                                    If game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected, False) >= 25 Then
                                        ' dc4_temp_warning2done is likewise shared with the march
                                        ' branch of the stand1 button for a lone unit.
                                        If game.EditObj.dc4_temp_warning2done = False Then
                                            game.EditObj.dc4_temp_warning2done = True
                                            tempstring = "GO TO MARCH MOVE MODE" & vbNewLine
                                            tempstring = tempstring & "Switching to March Move Mode costs 25AP. Are you sure?"
                                            game.EditObj.PopupValue = 10  'use the question popup with parameter
                                            game.EditObj.QuestionText = tempstring
                                            game.EditObj.AnswerCount = 2
                                            game.EditObj.AnswerText(1) = "Yes"
                                            game.EditObj.AnswerTextMouseOver(1) = ""
                                            game.EditObj.AnswerText(2) = "No"
                                            game.EditObj.AnswerTextMouseOver(2) = ""
                                            game.EditObj.warningshown = True
                                            goToCombatMove = False
                                            goToMarchMove = True
                                            res.AddCommand(CommandEnumType.Popup, 10)
                                            game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                            res.SetFlag(True)
                                            Return res
                                        Else
                                            game.EditObj.AnswerChosen = 1
                                            goToCombatMove = False
                                            goToMarchMove = True
                                            Call PopUpRefresh()
                                            res.SetFlag(True)
                                            Return res
                                        End If
                                    End If
                                End If
                                ' Any other SOmode option, or a mode the unit already has,
                                ' only redraws.
                                res.AddCommand(CommandEnumType.RedrawScreen, 12)
                                res.AddCommand(CommandEnumType.RedrawScreen, 9)
                                ' udsReturnFromPopup is set on this redraw path and in the stand
                                ' buttons before dostuff runs. The popup paths above leave it
                                ' unchanged.
                                game.EditObj.udsReturnFromPopup = True
                                dostuff()
                                res.SetFlag(True)
                                Return res
                            End If
                            ' SOretr positions map to defend percents: 1 → 0, 2 → 25, 3 → 50,
                            ' 4 → 75. Other positions leave the value as it is, but it is
                            ' still copied down the HQ chain.
                            If SOretr(j) = SubPartID(i) Then
                                ' Only the selected unit can pass the inner test, and only in the
                                ' editor or on its own side's turn. The chain copy below has no
                                ' such test.
                                For tempint10 = 0 To game.Data.UnitCounter
                                    If tempint10 = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(tempint10).Regime = game.Data.Turn) Then
                                        ' Example: position 3 stores 50. Positions 0 and 5 to 9
                                        ' leave the old value.
                                        If j = 2 Then
                                            game.Data.UnitObj(tempint10).SODefendPercent = 25
                                        ElseIf j = 3 Then
                                            game.Data.UnitObj(tempint10).SODefendPercent = 50
                                        ElseIf j = 4 Then
                                            game.Data.UnitObj(tempint10).SODefendPercent = 75
                                        ElseIf j = 1 Then
                                            game.Data.UnitObj(tempint10).SODefendPercent = 0
                                        End If
                                    End If
                                Next
                                ' The copy runs after the value is set, so the units in the
                                ' selected unit's HQ chain receive the new percent from the same
                                ' click.
                                For tempint10 = 0 To game.Data.UnitCounter
                                    If game.HandyFunctionsObj.IsUnitInHQChain(tempint10, game.EditObj.UnitSelected) Then
                                        game.Data.UnitObj(tempint10).SODefendPercent = game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent
                                    End If
                                Next
                                dostuff()
                                res.SetFlag(True)
                                Return res
                            End If

                            ' SOsup positions: 1 → 100, 2 → 75, every other position → 50.
                            If SOsup(j) = SubPartID(i) Then
                                ' The HQ branch sets the value without the round and turn test
                                ' that the non-HQ loop applies, so an HQ's request changes on any
                                ' turn.
                                If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                                    ' Example: position 1 gives 100 and position 3 gives 50, as do
                                    ' position 0 and positions 4 to 9.
                                    If j = 2 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 75
                                    ElseIf j = 1 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 100
                                    Else
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = 50
                                    End If
                                Else
                                    For tempint10 = 0 To game.Data.UnitCounter
                                        If tempint10 = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(tempint10).Regime = game.Data.Turn) Then
                                            If j = 2 Then
                                                game.Data.UnitObj(tempint10).SOSupReqPercent = 75
                                            ElseIf j = 1 Then
                                                game.Data.UnitObj(tempint10).SOSupReqPercent = 100
                                            Else
                                                game.Data.UnitObj(tempint10).SOSupReqPercent = 50
                                            End If
                                        End If
                                    Next
                                End If
                                dostuff()
                                res.SetFlag(True)
                                Return res
                            End If

                            ' SOintercept positions: 2 → 80, 3 → 60, 4 → 40, 5 → 20, 6 → 0.
                            ' Positions 0, 1 and 7 to 9 give 100.
                            If SOintercept(j) = SubPartID(i) Then
                                ' If this test fails, nothing returns, and the j loop goes on to
                                ' SOrepl and to the later positions.
                                If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                    ' Example: position 4 stores 40, and position 1 stores 100.
                                    If j = 2 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 80
                                    ElseIf j = 3 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 60
                                    ElseIf j = 4 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 40
                                    ElseIf j = 5 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 20
                                    ElseIf j = 6 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 0
                                    Else
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 100
                                    End If
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                End If
                            End If
                            ' SOrepl positions: 1 → 999, 2 → 100, 4 → 50, 5 → 25, 6 → 0, all
                            ' others → 75. Unlike case 6, RuleVar(977) is not checked, so
                            ' position 6 stores 0.
                            If SOrepl(j) = SubPartID(i) Then
                                ' As with SOintercept, a failed test returns nothing, and the j
                                ' loop continues.
                                If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                    For tempint10 = 0 To game.Data.UnitCounter
                                        If tempint10 = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(tempint10).Regime = game.Data.Turn) Then
                                            ' Example: position 3 falls to the Else branch and
                                            ' stores 75, the same as positions 0 and 7 to 9.
                                            If j = 2 Then
                                                game.Data.UnitObj(tempint10).SOReplacementPercent = 100
                                            ElseIf j = 6 Then
                                                game.Data.UnitObj(tempint10).SOReplacementPercent = 0
                                            ElseIf j = 5 Then
                                                game.Data.UnitObj(tempint10).SOReplacementPercent = 25
                                            ElseIf j = 4 Then
                                                game.Data.UnitObj(tempint10).SOReplacementPercent = 50
                                            ElseIf j = 1 Then
                                                game.Data.UnitObj(tempint10).SOReplacementPercent = 999
                                            Else
                                                game.Data.UnitObj(tempint10).SOReplacementPercent = 75
                                            End If
                                        End If
                                    Next tempint10
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                End If
                            End If
                            ' After j = 9 the loop ends, and j plays no part in the Select Case
                            ' below.
                            j += 1
                        Loop Until j > 9
                        ' Each Case field holds the id returned when its subpart was added, so a
                        ' Case matches only while that id is current. This is why extraTabId is
                        ' reassigned below whenever its part is rebuilt.
                        Select Case SubPartID(i)
                            Case stand1
                                ' stand1 works only on the owner's turn, with no editor
                                ' exception. A refused click returns without setting the flag.
                                If game.Data.UnitObj(game.EditObj.UnitSelected).Regime <> game.Data.Turn Then
                                    ' Unlike many fixed-button cases above, this returns at once
                                    ' and stops the subpart scan, so a later overlapping subpart
                                    ' is not tested.
                                    Return res
                                Else
                                    ' From march mode (1), ask before going to combat mode.
                                    ' HQs get a third answer that applies the order to
                                    ' subordinates. Units whose historical unit has more than
                                    ' one sub-unit get "All Parts". A lone unit gets a
                                    ' two-answer warning once, and later clicks apply the
                                    ' order directly.
                                    If game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 1 Then
                                        tempstring = "GO TO COMBAT MOVE MODE" & vbNewLine
                                        tempstring = tempstring & "Remember it will cost 25AP to switch back to March Move Mode. Are you sure?"
                                        game.EditObj.PopupValue = 10  'use the question popup with parameter
                                        game.EditObj.QuestionText = tempstring
                                        ' HQs get the three-answer popup on every click. There is
                                        ' no once-only flag on this path, so the warning repeats
                                        ' each time.
                                        If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                                            game.EditObj.AnswerCount = 3
                                            game.EditObj.AnswerText(1) = "Yes"
                                            game.EditObj.AnswerTextMouseOver(1) = ""
                                            game.EditObj.AnswerText(2) = "No"
                                            game.EditObj.AnswerTextMouseOver(2) = ""
                                            game.EditObj.AnswerText(3) = "Also subordinates"
                                            game.EditObj.AnswerTextMouseOver(3) = "Yes, but apply same order to all direct and non-HQ subordinates."
                                            game.EditObj.warningshown = True
                                        Else
                                            ' A historical unit with more than one sub-unit also
                                            ' gets the popup on every click. Only a lone unit uses
                                            ' the once-only flag.
                                            If game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                                                game.EditObj.AnswerCount = 3
                                                game.EditObj.AnswerText(1) = "Yes"
                                                game.EditObj.AnswerTextMouseOver(1) = ""
                                                game.EditObj.AnswerText(2) = "No"
                                                game.EditObj.AnswerTextMouseOver(2) = ""
                                                game.EditObj.AnswerText(3) = "All Parts"
                                                game.EditObj.AnswerTextMouseOver(3) = "Yes, but also the other parts of this multi-Unit."
                                                game.EditObj.warningshown = True
                                            Else
                                                If game.EditObj.dc4_temp_warning1done = False Then
                                                    game.EditObj.dc4_temp_warning1done = True
                                                    game.EditObj.AnswerCount = 2
                                                    game.EditObj.AnswerText(1) = "Yes"
                                                    game.EditObj.AnswerTextMouseOver(1) = ""
                                                    game.EditObj.AnswerText(2) = "No"
                                                    game.EditObj.AnswerTextMouseOver(2) = ""
                                                    game.EditObj.warningshown = True
                                                Else
                                                    ' After the first warning, a lone unit switches at
                                                    ' once through PopUpRefresh with "Yes" preset, and
                                                    ' no popup is queued.
                                                    game.EditObj.AnswerChosen = 1
                                                    goToCombatMove = True
                                                    goToMarchMove = False
                                                    Call PopUpRefresh()
                                                    res.SetFlag(True)
                                                    Return res
                                                End If
                                            End If
                                        End If
                                        ' The direction flags are set before the popup opens,
                                        ' so PopUpRefresh knows which switch the answer
                                        ' belongs to.
                                        goToCombatMove = True
                                        goToMarchMove = False
                                        ' Popup 10 is queued here with PopupValue 10, while the
                                        ' card and description popups use command 14.
                                        res.AddCommand(CommandEnumType.Popup, 10)
                                        game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                        res.SetFlag(True)
                                        Return res
                                    End If
                                    ' This is reached only when moveMode is not 1. Going from
                                    ' combat to march needs 25 AP. Without it, nothing is
                                    ' asked and the panel just redraws.
                                    If game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 0 Then
                                        ' The AP test comes before any popup text is built, so a
                                        ' unit short of AP gets no question at all.
                                        If game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected, False) >= 25 Then
                                            tempstring = "GO TO MARCH MOVE MODE" & vbNewLine
                                            tempstring = tempstring & "Switching to March Move Mode costs 25AP. Are you sure?"
                                            game.EditObj.PopupValue = 10  'use the question popup with parameter
                                            game.EditObj.QuestionText = tempstring
                                            If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ Then
                                                game.EditObj.AnswerCount = 3
                                                game.EditObj.AnswerText(1) = "Yes"
                                                game.EditObj.AnswerTextMouseOver(1) = ""
                                                game.EditObj.AnswerText(2) = "No"
                                                game.EditObj.AnswerTextMouseOver(2) = ""
                                                game.EditObj.AnswerText(3) = "Also subordinates"
                                                game.EditObj.AnswerTextMouseOver(3) = "Yes, but apply same order to all direct and non-HQ subordinates. If they have the AP."
                                                game.EditObj.warningshown = True
                                            Else
                                                If game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                                                    game.EditObj.AnswerCount = 3
                                                    game.EditObj.AnswerText(1) = "Yes"
                                                    game.EditObj.AnswerTextMouseOver(1) = ""
                                                    game.EditObj.AnswerText(2) = "No"
                                                    game.EditObj.AnswerTextMouseOver(2) = ""
                                                    game.EditObj.AnswerText(3) = "All Parts"
                                                    game.EditObj.AnswerTextMouseOver(3) = "Yes, but also the other parts of this multi-Unit. If they have the AP."
                                                    game.EditObj.warningshown = True
                                                Else
                                                    ' The march warning for a lone unit uses its own
                                                    ' flag, so seeing the combat warning does not
                                                    ' suppress this one.
                                                    If game.EditObj.dc4_temp_warning2done = False Then
                                                        game.EditObj.dc4_temp_warning2done = True
                                                        game.EditObj.AnswerCount = 2
                                                        game.EditObj.AnswerText(1) = "Yes"
                                                        game.EditObj.AnswerTextMouseOver(1) = ""
                                                        game.EditObj.AnswerText(2) = "No"
                                                        game.EditObj.AnswerTextMouseOver(2) = ""
                                                        game.EditObj.warningshown = True
                                                    Else
                                                        game.EditObj.AnswerChosen = 1
                                                        goToCombatMove = False
                                                        goToMarchMove = True
                                                        Call PopUpRefresh()
                                                        res.SetFlag(True)
                                                        Return res
                                                    End If
                                                End If
                                            End If
                                            goToCombatMove = False
                                            goToMarchMove = True
                                            res.AddCommand(CommandEnumType.Popup, 10)
                                            game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                            res.SetFlag(True)
                                            Return res
                                        End If
                                    End If
                                    ' Reached in combat mode without 25 AP, or when moveMode holds
                                    ' a value other than 0 or 1. Only the panel is rebuilt.
                                    game.EditObj.udsReturnFromPopup = True
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                End If
                            Case stand2
                                If Not game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
                                    Return res
                                Else
                                    ' stand2 uses thresholds, not exact values: 100 → 66 → 33
                                    ' → 0 → 100. A step value from case 7 moves as well: 80
                                    ' becomes 33, 40 becomes 0 and 20 becomes 100. Negative
                                    ' values stay unchanged.
                                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 100 Then
                                        ' Example: exactly 66 becomes 33 and 50 becomes 0, so any
                                        ' non-negative value lands on the 100, 66, 33, 0 ring
                                        ' after one click.
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 66
                                    ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 66 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 33
                                    ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 33 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 0
                                    ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 0 Then
                                        game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = 100
                                    End If
                                    ' stand2 changes only the selected unit. There is no unit loop
                                    ' and no HQ chain copy here.
                                    game.EditObj.udsReturnFromPopup = True
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                End If
                            Case stand3
                                If Not game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
                                    Return res
                                Else
                                    ' The same defend cycle as case 2, but not copied to the
                                    ' HQ chain.
                                    For tempint10 = 0 To game.Data.UnitCounter
                                        ' The outer test already requires the unit's side to be on
                                        ' turn, so the inner test passes for the selected unit in
                                        ' any round.
                                        If tempint10 = game.EditObj.UnitSelected And (game.Data.Round = 0 Or game.Data.UnitObj(tempint10).Regime = game.Data.Turn) Then
                                            If game.Data.UnitObj(tempint10).SODefendPercent = 0 Then
                                                game.Data.UnitObj(tempint10).SODefendPercent = 25
                                            ElseIf game.Data.UnitObj(tempint10).SODefendPercent = 25 Then
                                                game.Data.UnitObj(tempint10).SODefendPercent = 50
                                            ElseIf game.Data.UnitObj(tempint10).SODefendPercent = 50 Then
                                                game.Data.UnitObj(tempint10).SODefendPercent = 75
                                            Else
                                                game.Data.UnitObj(tempint10).SODefendPercent = 0
                                            End If
                                        End If
                                    Next tempint10
                                    dostuff()
                                    res.SetFlag(True)
                                    Return res
                                End If
                            Case leftTab1
                                ' The left tabs set extra view numbers 0, 101 and 102.
                                game.EditObj.SetViewModeExtraNr = 0
                                dostuff()
                                res.SetFlag(True)
                                Return res

                            Case leftTab2
                                game.EditObj.SetViewModeExtraNr = 101
                                dostuff()
                                res.SetFlag(True)
                                Return res

                            Case leftTab3
                                game.EditObj.SetViewModeExtraNr = 102
                                dostuff()
                                res.SetFlag(True)
                                Return res

                            Case sfid1
                                ' This toggles without checking the view mode, unlike midTab1,
                                ' which toggles only when mode 0 is already active.
                                game.EditObj.SubformationListMode = Not game.EditObj.SubformationListMode
                                dostuff()
                                res.SetFlag(True)
                                Return res

                            Case sfid3
                                ' pageNr moves one page forward per click, and sfid2 below moves
                                ' it one page back. dostuff then rebuilds from the new page
                                ' number.
                                pageNr += 1
                                dostuff()
                                res.SetFlag(True)
                                Return res

                            Case sfid2
                                ' This mirrors sfid3, with one step back per click.
                                pageNr -= 1
                                dostuff()
                                res.SetFlag(True)
                                Return res

                            Case midTab1
                                ' Clicking the mid tab that is already active (view mode 0)
                                ' toggles the subformation list mode. Coming from another tab
                                ' only switches back.
                                If game.EditObj.SetViewMode = 0 Then
                                    game.EditObj.SubformationListMode = Not game.EditObj.SubformationListMode
                                End If
                                ' The view mode is set after the toggle test, so the test sees the
                                ' mode that was active before this click.
                                game.EditObj.SetViewMode = 0
                                dostuff()
                                res.SetFlag(True)
                                Return res

                            Case midTab2
                                game.EditObj.SetViewMode = 1
                                dostuff()
                                res.SetFlag(True)
                                Return res

                            Case midTab3
                                game.EditObj.SetViewMode = 2
                                dostuff()
                                res.SetFlag(True)
                                Return res

                            Case midTab4
                                game.EditObj.SetViewMode = 3
                                dostuff()
                                res.SetFlag(True)
                                Return res

                            Case midTab5
                                ' midTab5 and midTab6 write SetViewMode4, not SetViewMode, so they
                                ' leave the choice made by the mid tabs above unchanged.
                                game.EditObj.SetViewMode4 = 0
                                dostuff()
                                res.SetFlag(True)
                                Return res

                            Case midTab6
                                game.EditObj.SetViewMode4 = 1
                                dostuff()
                                res.SetFlag(True)
                                Return res

                            Case extraTabId
                                ' Scripted actions run only when RuleVar(440) = 1. Otherwise
                                ' the click is ignored and the flag is not set.
                                If game.Data.RuleVar(440) = 1 Then
                                    ' Click gets coordinates relative to the subpart's top-left
                                    ' corner. For example, x 150 on a part at SubPartX 128 gives
                                    ' 22. A result above 0 is the event number passed to
                                    ' DoCheckSpecificEvent.
                                    tempint = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                    If tempint > 0 Then
                                        ' The popup text is cleared first, so only text
                                        ' written by this event can trigger popup 21.
                                        game.EditObj.UDSpopupText = ""
                                        ' The wait cursor is shown only while the event runs and
                                        ' is set back to Default right after.
                                        formref.Cursor = Cursors.WaitCursor
                                        ' AreaX and AreaY are pointed at the selected hex only
                                        ' while the event runs, then set back. Anything the
                                        ' event reads from them sees the selected hex.
                                        tempint10 = game.EditObj.AreaX
                                        tempint11 = game.EditObj.AreaY
                                        game.EditObj.AreaX = game.SelectX
                                        game.EditObj.AreaY = game.SelectY
                                        ' DoCheckSpecificEvent gets the event number, with every
                                        ' other numeric argument 0 and False. The cues, the popup
                                        ' text and the POPUP key it may leave behind are all read
                                        ' only after it returns.
                                        game.EventRelatedObj.DoCheckSpecificEvent(tempint, 0, 0, 0, 0, 0, 0, 0, 0, False)
                                        game.EditObj.AreaX = tempint10
                                        game.EditObj.AreaY = tempint11
                                        formref.Cursor = Cursors.Default
                                        ' The POPUP key is read after the event has run. The
                                        ' interface cues below are handled only when it is
                                        ' below 1.
                                        tempint13 = Val(game.EventRelatedObj.CheckUDSKey("POPUP", "", 0, 0))
                                        ' Cue 2 only queues redraws. It adds targets 114 and 116
                                        ' when SetViewMode4 is above 100.
                                        If game.EditObj.interfaceCue = 2 And tempint13 < 1 Then
                                            game.EditObj.interfaceCue = 0
                                            If game.EditObj.SetViewMode4 > 100 Then
                                                res.AddCommand(CommandEnumType.RedrawScreen, 12)
                                                res.AddCommand(CommandEnumType.RedrawScreen, 114)
                                                res.AddCommand(CommandEnumType.RedrawScreen, 116)
                                                res.AddCommand(CommandEnumType.RedrawScreen, 9)
                                                res.SetFlag(True)
                                                Return res
                                            Else
                                                res.AddCommand(CommandEnumType.RedrawScreen, 12)
                                                res.AddCommand(CommandEnumType.RedrawScreen, 9)
                                                res.SetFlag(True)
                                                Return res
                                            End If
                                        End If
                                        If game.EditObj.interfaceCue = 3 And tempint13 < 1 Then
                                            game.EditObj.interfaceCue = 0
                                            ' The old bottom part is removed before its
                                            ' replacement is added. extraTabId takes the new id,
                                            ' so later clicks on the new part still reach this
                                            ' Case.
                                            RemoveSubPart(extraTabId)
                                            ' horpos centres a 1024-wide area, and the 1280-wide
                                            ' panel starts 128 to the left of it. With w = 1280,
                                            ' horpos is 128 and the panel starts at x 0. With w
                                            ' = 1920, it starts at x 320. "/" is floating
                                            ' division and the Integer assignment rounds half to
                                            ' even, so w = 1025 gives 0.
                                            horpos = ((w - 1024) / 2)
                                            ' The new part is 1280 by 210 at y 7 and is built from
                                            ' UDSbottomText as the event left it.
                                            extraTabId = AddSubPart(New UDSPartClass(game, 1280, 210, game.EditObj.UDSbottomText, OwnBitmap, horpos - 128, 7, True, False, False, False, False, False), horpos - 128, 7, 1280, 210, 1)
                                            res.SetFlag(True)
                                            Return res
                                        End If
                                        If game.EditObj.interfaceCue = 4 And tempint13 < 1 Then
                                            game.EditObj.interfaceCue = 0
                                            ' Cue 4 also centres the map on the selected hex
                                            ' before rebuilding the bottom panel.
                                            game.HandyFunctionsObj.CenterOnXY(game.SelectX, game.SelectY, True, -1, -1)
                                            RemoveSubPart(extraTabId)
                                            horpos = ((w - 1024) / 2)
                                            extraTabId = AddSubPart(New UDSPartClass(game, 1280, 210, game.EditObj.UDSbottomText, OwnBitmap, horpos - 128, 7, True, False, False, False, False, False), horpos - 128, 7, 1280, 210, 1)
                                            res.SetFlag(True)
                                            res.AddCommand(CommandEnumType.RedrawScreen, 12)
                                            res.AddCommand(CommandEnumType.RedrawScreen, 67)
                                            res.AddCommand(CommandEnumType.RedrawScreen, 68)
                                            res.AddCommand(CommandEnumType.RedrawScreen, 9)
                                            Return res
                                        End If
                                        ' POPUP = 2 opens the road question. DoCardSlot and
                                        ' HandCard are set to -1, so no card is tied to it.
                                        If tempint13 = 2 Then
                                            ' The road question uses PopupValue 1 with popup
                                            ' command 14, not the popup 10 used by the move mode
                                            ' buttons.
                                            game.EditObj.QuestionText = "Road to where?"
                                            game.EditObj.DoCardSlot = -1
                                            game.EditObj.HandCard = -1
                                            game.EditObj.PopupValue = 1  'use the question popup with parameter
                                            res.AddCommand(CommandEnumType.Popup, 14)
                                            game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                            res.SetFlag(True)
                                            Return res
                                        End If
                                        ' Text of length 1 does not open the popup, so an event
                                        ' must leave at least two characters in UDSpopupText.
                                        If game.EditObj.UDSpopupText.Length > 1 Then
                                            game.EditObj.PopupValue = 21
                                            res.AddCommand(CommandEnumType.Popup, 14)
                                            game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                            res.SetFlag(True)
                                            Return res
                                        End If
                                        ' If no cue or popup applied, the cue is cleared so it
                                        ' does not carry over to the next click.
                                        game.EditObj.interfaceCue = 0
                                    End If
                                    ' SubPartFlag marks this part for redraw.
                                    SubPartFlag(i) = True
                                    ' SubPartFlag(i) is also set when Click returned 0 or less, so
                                    ' the part is marked whenever the rule is on.
                                    res.SetFlag(True)
                                    Return res
                                Else
                                    Return res
                                End If
                            Case rlistid
                                tempint = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                ' A result of -1 or below skips the mapping, while 99999 becomes
                                ' -1 before it is stored. The flag below is set either way.
                                If tempint > -1 Then
                                    ' In the list result, 99999 means "no entry" and becomes
                                    ' -1. Results below 0 leave the detail number alone, and
                                    ' detailnr changes only on the troop tab.
                                    If tempint = 99999 Then tempint = -1
                                    If viewingtrooptab Then
                                        detailnr = tempint
                                        DoRefresh()
                                    End If
                                End If
                                res.SetFlag(True)
                                Return res
                            Case rlist4id
                                tempint = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                If tempint > -1 Then
                                    If tempint = 99999 Then tempint = -1
                                    If viewingtrooptab Then
                                        detailnr = tempint
                                        DoRefresh()
                                    End If
                                End If
                                res.SetFlag(True)
                                Return res

                            Case rlist5id
                                tempint = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                If tempint > -1 Then
                                    If tempint = 99999 Then tempint = -1
                                    If viewingtrooptab Then
                                        detailnr = tempint
                                        DoRefresh()
                                    End If
                                End If
                                res.SetFlag(True)
                                Return res

                            Case rlist2id
                                ' Unlike the other lists, this one does not map 99999 to -1. The
                                ' returned index is used as it stands.
                                tempint = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                ' Picking a subformation here also opens its description
                                ' popup.
                                If viewingtrooptab And tempint > -1 Then
                                    ' The same index goes to SFSelected and to detailnr2, so the
                                    ' description popup and the panel refer to the same
                                    ' subformation.
                                    game.EditObj.SFSelected = tempint
                                    detailnr2 = tempint
                                    DrawMod.TGame.EditObj.PopupValue = 6
                                    res.AddCommand(CommandEnumType.Popup, 14)
                                    game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                    res.SetFlag(True)
                                End If
                                ' TopItem is saved on every click, so the list keeps its
                                ' scroll position when the panel is rebuilt.
                                detailnr2Top = CType(SubPartList(i), ListSubPartClass).TopItem
                                ' The flag is set whether or not an entry was picked, so even a
                                ' scroll click causes a refresh.
                                res.SetFlag(True) 'refresh
                                Return res

                            Case rlist3id
                                ' rlist3id writes detailnr3, leaving detailnr as it was.
                                tempint = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                                If tempint > -1 Then
                                    If tempint = 99999 Then tempint = -1
                                    If viewingtrooptab Then
                                        detailnr3 = tempint
                                        DoRefresh()
                                    End If
                                End If
                                res.SetFlag(True)
                                Return res
                            Case playcardid
                                ' The hand is read from the unit selected at click time. If the
                                ' selection changed after the card was picked, the slot is read
                                ' from the new unit's hand.
                                tempint = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
                                ' playcardid subtracts 5000 from cardsel, so it expects a card
                                ' selected from the 5000 range.
                                game.EditObj.HandCard = game.Data.HistoricalUnitObj(tempint).HandCard(cardsel - 5000)
                                tempint4 = game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).HandCard(cardsel - 5000)
                                game.EditObj.PopupValue = 2
                                res.AddCommand(CommandEnumType.Popup, 14)
                                game.EditObj.MyDelegate = AddressOf PopUpRefresh
                                res.SetFlag(True)
                                Return res
                            ' Unknown subpart ids return without setting the flag.
                            Case Else
                                ' A subpart whose id matches no Case ends the method here, so a
                                ' later overlapping subpart is not tested.
                                Return res
                        End Select
                    End If
                End If
            Next i
            ' A click that hit no subpart action clears the flag, so the caller does not
            ' redraw.
            res.SetFlag(False)
            ' Reached when the click fell inside no subpart, or when no mouse region or subpart
            ' handled it.
            Return res
        Else
            ' With no subparts, a click that no mouse region handled returns with the flag
            ' cleared.
            res.SetFlag(False)
            Return res
        End If
    End Function
End Class
