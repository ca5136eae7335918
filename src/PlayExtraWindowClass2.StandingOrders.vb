' Draws the standing-orders panel for the currently selected unit in one of two layouts, chosen by
' a rule variable and the edit object's left/right-click mode. The 1024-wide layout paints framed
' read-outs of the retreat, supply, air-intercept, replacement and intercept-fire settings and
' registers a mouse-over help area for each. The 1280 layout builds groups of TextButtonPartClass2
' sub-parts, one per selectable value, and stores their handles in the SOmode, SOretr, SOsup,
' SOrepl and SOintercept arrays. Both layouts draw anything only for units whose regime is the
' current turn's or an ally's, or during round 0. The same proceed test decides which code each
' mouse area or button receives.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass


    ''' <summary>
    ''' Paints the standing-order read-outs for the selected unit, or hands the whole job to
    ''' StandingOrders1280 when rule 701 is on and left/right-click mode is active.
    ''' </summary>
    Sub StandingOrders(ByVal g As Graphics)
        'standing orders
        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
            StandingOrders1280(g)
        Else

            Dim s As SizeF = New SizeF
            ' Centres a 1024-pixel layout inside the window width w. For example, w = 1280 gives
            ' (1280 - 1024) / 2 = 128.
            Dim xfix As Integer = CInt((w - 1024) / 2)



            ' Holds 0 when nothing may be shown, 1 for the turn's own regime (or any unit in round
            ' 0), and 2 for an allied unit that is not the turn's own.
            Dim proceed As Integer = 0
            If game.EditObj.UnitSelected > -1 Then
                ' Order matters here: the allied test runs first and the own-regime/round-0 test
                ' then overrides it. An own unit therefore ends at 1, not 2.
                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) = True Then proceed = 2
                If game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Or game.Data.Round = 0 Then proceed = 1
                If proceed > 0 Then
                    Dim stxt As String
                    DrawMod.DrawBlockGradient2(g, xfix + 325, 5, 104, 21, game.BradatroCol1, game.BradatroCol2)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, xfix + 325, 5, 105, 22, -1, -1)
                    ' Shows the retreat threshold as 100 minus SODefendPercent, so SODefendPercent
                    ' 75 prints "RETR = 25%". Str gives positive numbers a leading space, which
                    ' Trim removes.
                    stxt = "RETR = " & Trim(Str(100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent)) & "%"
                    DrawMod.DrawTextColouredBradatro(g, stxt, game.BradatroFont5, xfix + 340 + 5, 5 + 5, Color.White, False)
                    ' The code passed to AddMouse is 0 for allied-not-own units and a box-specific
                    ' number (2, 3, 4, 6, 7) otherwise. The variable is also reused below for half
                    ' a text width.
                    Dim antiHack As Integer
                    If proceed = 2 Then
                        antiHack = 0
                    Else
                        antiHack = 2
                    End If
                    AddMouse(New Rectangle(xfix + 325, 5, 105, 22), "RETREAT PERCENTAGE", "If 100% unit is ordered to fight to the last man." & vbCrLf & "If 25% then unit retreats once losses reach 25%" & vbCrLf & "If you set this for a HQ, the setting will be automaticly copied by" & vbCrLf & "ALL subordinate units. So if you change your top HQ, all subordinate units settings will be changed.", antiHack, -1)
                    DrawMod.DrawBlockGradient2(g, xfix + 325, 30, 104, 21, game.BradatroCol1, game.BradatroCol2)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, xfix + 325, 30, 105, 22, -1, -1)

                    ' With rule 887 set to 1, the main number is the aggregated supply request and
                    ' the unit's own setting follows in brackets.
                    If game.Data.RuleVar(887) = 1 Then
                        stxt = "SUPL = " & Trim(Str(game.HandyFunctionsObj.GetAggregatedSupplyRequest(game.EditObj.UnitSelected, -1))) & "%"
                        stxt = stxt & "(" & game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent.ToString & "%)"
                    Else
                        stxt = "SUPL = " & Trim(Str(game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent)) & "%"
                    End If

                    s = g.MeasureString(stxt, game.BradatroFont5)
                    ' Half the measured text width is used for centring. The box spans xfix+325 to
                    ' xfix+430, so its middle is about xfix+377 = 372 + 5. A 60-pixel text gives
                    ' 30 and starts at xfix+347.
                    antiHack = CInt(s.Width / 2)

                    DrawMod.DrawTextColouredBradatro(g, stxt, game.BradatroFont5, xfix + 372 - antiHack + 5, 30 + 5, Color.White, False)
                    ' This overwrites the half-width, so the centred text must be drawn before
                    ' this point.
                    If proceed = 2 Then
                        antiHack = 0
                    Else
                        antiHack = 3
                    End If

                    AddMouse(New Rectangle(xfix + 325, 30, 105, 22), "SUPPLY REQUEST PERCENTAGE", "If 100% unit will ask all that it optimally needs." & vbCrLf & "If 50% only half of that." & vbCrLf & "Warning! At the 50% level the unit will not recover readiness." & vbCrLf & "The percentage number shows the cumulative effect of supply settings for the unit and its HQ’s. The number without brackets is the effective percentage after cumulative effects. The number in brackets is the actual specific setting for this unit.", antiHack, -1)

                    ' Each optional row below adds 25 while the box is 22 high, so rows stack at
                    ' 55, 80 and 105 and later boxes move up when earlier ones are absent.
                    Dim currentTopLevel As Integer = 55
                    'check if air superiority fighter
                    If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.UnitSelected, False, False, False) = True Then
                        DrawMod.DrawBlockGradient2(g, xfix + 325, 55, 104, 21, game.BradatroCol1, game.BradatroCol2)
                        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, xfix + 325, 55, 105, 22, -1, -1)
                        stxt = "INTC = " & Trim(Str(game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop)) & "%"
                        ' A readiness stop of exactly 100 is shown as "DONT INTC" instead of a
                        ' percentage.
                        If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptRdnStop = 100 Then stxt = "DONT INTC"

                        DrawMod.DrawTextColouredBradatro(g, stxt, game.BradatroFont5, xfix + 340 + 5, 55 + 5, Color.White, False)
                        If proceed = 2 Then
                            antiHack = 0
                        Else
                            antiHack = 4
                        End If

                        AddMouse(New Rectangle(xfix + 325, 55, 105, 22), "INTERCEPT PERCENTAGE", "If 75% unit will only intercept if at >75 readiness pts." & vbCrLf & "If 50% it will intercept if >50 readiness pts." & vbCrLf & "Keep in mind bombers and transporters never intercept.", antiHack, -1)
                        currentTopLevel += 25
                    End If

                    ' The replacement row needs rule 337 and is left out when HasUnitNavySF
                    ' reports true for the unit.
                    If game.Data.RuleVar(337) > 0 And game.HandyFunctionsObj.HasUnitNavySF(game.EditObj.UnitSelected) = False Then
                        'replacement percentage
                        DrawMod.DrawBlockGradient2(g, xfix + 325, currentTopLevel, 104, 21, game.BradatroCol1, game.BradatroCol2)
                        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, xfix + 325, currentTopLevel, 105, 22, -1, -1)
                        Dim stxt4 As String
                        ' Under rule 887 the aggregated value 0 reads "DISBAND" and 999 reads
                        ' "PRIORITY". The bracket shows the unit's own SOReplacementPercent, with
                        ' 999 shown as "(PRIO)".
                        If game.Data.RuleVar(887) = 1 Then
                            stxt = "RPL = " & Trim(Str(game.HandyFunctionsObj.GetAggregatedReplacementRequest(game.EditObj.UnitSelected, -1))) & "%"
                            If game.HandyFunctionsObj.GetAggregatedReplacementRequest(game.EditObj.UnitSelected, -1) = 0 Then stxt = "DISBAND"
                            If game.HandyFunctionsObj.GetAggregatedReplacementRequest(game.EditObj.UnitSelected, -1) = 999 Then stxt = "PRIORITY"
                            If game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = 999 Then
                                stxt = stxt & "(PRIO)"
                            Else
                                stxt = stxt & "(" & game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent.ToString & "%)"
                            End If
                        Else
                            ' Without aggregation the unit's own value is shown directly, with 0
                            ' and 999 mapped to the same special labels.
                            stxt = "RPL = " & Trim(Str(game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent)) & "%"
                            If game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = 0 Then stxt = "DISBAND"
                            If game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = 999 Then stxt = "PRIORITY RPL"
                        End If

                        s = g.MeasureString(stxt, game.BradatroFont5)
                        antiHack = CInt(s.Width / 2)


                        DrawMod.DrawTextColouredBradatro(g, stxt, game.BradatroFont5, xfix + 372 - antiHack + 5, currentTopLevel + 5, Color.White, False)
                        If proceed = 2 Then
                            antiHack = 0
                        Else
                            antiHack = 6
                        End If

                        stxt4 = "If 75% unit will only start requesting replacements if below 75%." & vbCrLf & "If 50% it will only start requesting replacements if below 50%" & vbCrLf
                        ' The disbanding help line is included only while rule 977 is below 1.
                        If game.Data.RuleVar(977) < 1 Then
                            stxt4 = stxt4 & "If at 'DISBANDING' status it is at 0% replacement level and it will never request replacements." & vbCrLf
                        End If
                        stxt4 = stxt4 & "If at 'PRIORITY RPL' status it will be at 100% replacement level but get precedence above no-priority units." & vbCrLf & "The number presented is the cumulative effect of the units settings and its HQs." & vbCrLf & "The number between brackets is this units setting."

                        AddMouse(New Rectangle(xfix + 325, currentTopLevel, 105, 22), "REPLACEMENT PERCENTAGE", stxt4, antiHack, -1)
                        currentTopLevel += 25
                    End If


                    'intercept fire
                    If game.Data.RuleVar(428) > 0 And (game.HandyFunctionsObj.GetMaxDirectRange(game.EditObj.UnitSelected, 0) > 0 Or game.HandyFunctionsObj.GetMaxArtRange(game.EditObj.UnitSelected, 0) > 0) Then
                        DrawMod.DrawBlockGradient2(g, xfix + 325, currentTopLevel, 104, 21, game.BradatroCol1, game.BradatroCol2)
                        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, xfix + 325, currentTopLevel, 105, 22, -1, -1)

                        stxt = "INTC = " & Trim(Str(game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire)) & "%"
                        Dim antiHack_str As String = ""

                        ' Maps SOInterceptFire into 20-point bands, checked from the top down. For
                        ' example, 65 fails the 100 and 80 tests, passes the 60 test and reads
                        ' "INTC IF GOOD SHOT+". Values below 20 read "ALWAYS INTERCEPT".
                        If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 100 Then
                            antiHack_str = "NEVER INTERCEPT"
                        ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 80 Then
                            antiHack_str = "INTC IF TOP SHOT"
                        ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 60 Then
                            antiHack_str = "INTC IF GOOD SHOT+"
                        ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 40 Then
                            antiHack_str = "INTC IF AVG SHOT+"
                        ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 20 Then
                            antiHack_str = "INTC IF BAD SHOT+"
                        Else
                            antiHack_str = "ALWAYS INTERCEPT"
                        End If
                        stxt = antiHack_str

                        DrawMod.DrawTextColouredBradatro(g, stxt, game.BradatroFont5, xfix + 320 + 10, currentTopLevel + 5, Color.White, False)
                        If proceed = 2 Then
                            antiHack = 0
                        Else
                            antiHack = 7
                        End If

                        ' This mouse area starts at xfix+320 and is 115 wide, slightly wider than
                        ' the frame drawn at xfix+325 with width 105.
                        AddMouse(New Rectangle(xfix + 320, currentTopLevel, 115, 22), "INTERCEPT FIRE LIMITATION", "Determines if Unit will participate in Intercept Fire on moving enemy. Here the limit can be set. To save ammo or to avoid exposure you can for example order a unit to only do Intercept Fire if the shot is Excellent. Or just good... ", antiHack, -1)

                        currentTopLevel += 25
                    End If
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds the clickable standing-order columns for the 1280 layout. Every button is a
    ''' TextButtonPartClass2 whose handle is kept in an SO array indexed by its slot.
    ''' </summary>
    Sub StandingOrders1280(ByVal g As Graphics)
        'standing orders
        Dim stxt2, stxt3, stxt5 As String

        Dim s As SizeF = New SizeF
        Dim xfix As Integer = CInt((w - 1280) / 2)
        Dim percent As Integer
        ' All columns use 17-pixel rows. Starting at 212 - 17 * 5 = 127, a five-row column ends at
        ' y = 212.
        Dim nextRowHeight As Integer = 17
        Dim supplyPercFromSetting As Integer
        xfix = 0
        xfix = xfix + 177
        Dim proceed As Integer = 0
        If game.EditObj.UnitSelected > -1 Then
            ' This uses the same proceed rule as the 1024 layout: 2 for allied-not-own, 1 for own
            ' or round 0, and 0 otherwise.
            If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) = True Then proceed = 2
            If game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Or game.Data.Round = 0 Then proceed = 1
            If proceed > 0 Then
                'first row
                Dim subLeft As Integer = xfix + 319 + 1 - 75
                Dim subTOP As Integer = 212 - nextRowHeight * 5
                Dim subwidth As Integer = 70

                ' The move-mode column exists only under rule 484. It has a header row plus two
                ' double-height buttons: Combat at 144 and March at 178.
                If game.Data.RuleVar(484) > 0 Then

                    DrawMod.DrawBlock(g, subLeft, subTOP, subwidth, nextRowHeight * 5, 0, 0, 0, 128)
                    stxt2 = "MOVE MODE"
                    DrawMod.DrawTextColouredBradatroCenter(g, stxt2, game.BradatroFont5, subLeft + CInt(subwidth / 2), subTOP + 2, Color.White, False)

                    subTOP += nextRowHeight


                    For i As Integer = 1 To 2
                        If i = 1 Then stxt2 = "Combat" : stxt5 = "The best mode to chose if the Unit can find itself under fire at any time." & vbCrLf & "To switch to Combat Mode is free of cost."
                        If i = 2 Then stxt2 = "March" : stxt5 = "In march mode Road Movement costs only half the AP. However if Unit is under fire in this mode it takes a heavy penalty." & vbCrLf & "To switch to March Mode costs 25AP."
                        ' When an auto-move destination is set (autoMoveX above -1), its
                        ' coordinates are appended to both buttons' help text.
                        If game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveX > -1 Then stxt5 = stxt5 & vbCrLf & "Auto-move destination: " & CStr(game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveX) & "," & CStr(game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveY) & "."
                        Dim locked, selected As Boolean
                        locked = False
                        selected = False
                        ' The button matching moveMode (0 combat, 1 march) is marked selected, and
                        ' its help text gets a "currently in" line.
                        If i = 1 And game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 0 Then selected = True : stxt5 = "Unit is currently in COMBAT MODE." & vbCrLf & stxt5
                        If i = 2 And game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 1 Then selected = True : stxt5 = "Unit is currently in MARCH MODE." & vbCrLf & stxt5
                        ' March is locked when the unit's lowest AP is under 25, unless it is
                        ' already in march mode. Attached units lock both buttons. A lock replaces
                        ' the help text with the reason.
                        If i = 2 And game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected, False) < 25 And selected = False Then locked = True : stxt5 = "You do not have the required 25AP to switch to March Mode."
                        If game.Data.UnitObj(game.EditObj.UnitSelected).attachedTo > -1 Then locked = True : stxt5 = "You cannot change the move mode of attached (transported) Units."

                        ' The last AddSubPart argument is 0 for locked buttons and 1 otherwise.
                        If locked = True Then
                            SOmode(i) = AddSubPart(New TextButtonPartClass2(2, stxt2, subwidth, stxt5, BackBitmap, subLeft, subTOP, locked, selected, nextRowHeight * 2, 13, Nothing), subLeft, subTOP, subwidth, nextRowHeight * 2, 0)
                        Else
                            SOmode(i) = AddSubPart(New TextButtonPartClass2(2, stxt2, subwidth, stxt5, BackBitmap, subLeft, subTOP, locked, selected, nextRowHeight * 2, 13, Nothing), subLeft, subTOP, subwidth, nextRowHeight * 2, 1)
                        End If
                        subTOP += nextRowHeight * 2
                    Next
                End If

                subLeft = xfix + 319 + 1
                subTOP = 212 - nextRowHeight * 5
                subwidth = 70
                DrawMod.DrawBlock(g, subLeft, subTOP, subwidth, nextRowHeight * 5, 0, 0, 0, 128)
                stxt2 = "MAX LOSS"
                DrawMod.DrawTextColouredBradatroCenter(g, stxt2, game.BradatroFont5, subLeft + CInt(subwidth / 2), subTOP + 2, Color.White, False)
                subTOP += nextRowHeight

                ' The four retreat buttons are 100, 75, 50 and 25. The one selected is where 100 -
                ' SODefendPercent equals the value, so SODefendPercent 50 selects the 50% button.
                For i As Integer = 1 To 4
                    If i = 1 Then percent = 100
                    If i = 2 Then percent = 75
                    If i = 3 Then percent = 50
                    If i = 4 Then percent = 25

                    Dim locked, selected As Boolean
                    locked = False
                    selected = False

                    If 100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent = percent Then selected = True
                    stxt2 = percent.ToString & "%"
                    stxt5 = "Retreat at " & percent.ToString & "% losses/retreats suffered."

                    SOretr(i) = AddSubPart(New TextButtonPartClass2(2, stxt2, subwidth, stxt5, BackBitmap, subLeft, subTOP, locked, selected, nextRowHeight, 13, Nothing), subLeft, subTOP, subwidth, nextRowHeight, 1)
                    subTOP += nextRowHeight
                Next

                ' The supply column starts 79 pixels right of MAX LOSS. Its backdrop is four rows
                ' high: a header plus three buttons.
                subLeft = xfix + 319 + subwidth + 4 + 5
                subTOP = 212 - nextRowHeight * 5
                subwidth = 70
                DrawMod.DrawBlock(g, subLeft, subTOP, subwidth, nextRowHeight * 4, 0, 0, 0, 128)
                stxt2 = "SUPPLY LIM."
                DrawMod.DrawTextColouredBradatroCenter(g, stxt2, game.BradatroFont5, subLeft + CInt(subwidth / 2), subTOP + 2, Color.White, False)
                subTOP += nextRowHeight

                For i As Integer = 1 To 3
                    If i = 1 Then percent = 100
                    If i = 2 Then percent = 75
                    If i = 3 Then percent = 50
                    ' Each button's label shows what GetAggregatedSupplyRequest returns for the
                    ' candidate value. Selection, however, compares the unit's raw SOSupReqPercent
                    ' with the candidate.
                    supplyPercFromSetting = game.HandyFunctionsObj.GetAggregatedSupplyRequest(game.EditObj.UnitSelected, percent)

                    Dim locked, selected As Boolean
                    locked = False
                    selected = False

                    If game.Data.UnitObj(game.EditObj.UnitSelected).SOSupReqPercent = percent Then selected = True
                    stxt2 = supplyPercFromSetting.ToString & "%"
                    stxt5 = "Unit only allowed to receive " & supplyPercFromSetting.ToString & "% of supplies requested."

                    SOsup(i) = AddSubPart(New TextButtonPartClass2(2, stxt2, subwidth, stxt5, BackBitmap, subLeft, subTOP, locked, selected, nextRowHeight, 13, Nothing), subLeft, subTOP, subwidth, nextRowHeight, 1)
                    subTOP += nextRowHeight
                Next

                ' Like the 1024 layout, the replacement column needs rule 337 and is skipped when
                ' HasUnitNavySF reports true. It sits above the supply column, from y = 5, with a
                ' seven-row backdrop.
                If game.Data.RuleVar(337) > 0 And game.HandyFunctionsObj.HasUnitNavySF(game.EditObj.UnitSelected) = False Then

                    subLeft = xfix + 319 + subwidth + 4 + 5
                    subTOP = 5
                    subwidth = 70
                    DrawMod.DrawBlock(g, subLeft, subTOP, subwidth, nextRowHeight * 7, 0, 0, 0, 128)
                    stxt2 = "REPL.LIM."
                    DrawMod.DrawTextColouredBradatroCenter(g, stxt2, game.BradatroFont5, subLeft + CInt(subwidth / 2), subTOP + 2, Color.White, False)
                    subTOP += nextRowHeight

                    ' The slot values 999, 100, 75, 50, 25 and 0 follow the encoding used
                    ' elsewhere in this file: 999 means priority and 0 means disband.
                    For i As Integer = 1 To 6
                        If i = 1 Then percent = 999
                        If i = 2 Then percent = 100
                        If i = 3 Then percent = 75
                        If i = 4 Then percent = 50
                        If i = 5 Then percent = 25
                        If i = 6 Then percent = 0
                        supplyPercFromSetting = game.HandyFunctionsObj.GetAggregatedReplacementRequest(game.EditObj.UnitSelected, percent)

                        Dim locked, selected As Boolean
                        locked = False
                        selected = False

                        If game.Data.UnitObj(game.EditObj.UnitSelected).SOReplacementPercent = percent Then selected = True
                        stxt2 = supplyPercFromSetting.ToString & "%"
                        ' The special labels win over the percentage when either the slot or the
                        ' aggregated result is 999 or 0.
                        If i = 1 Or supplyPercFromSetting = 999 Then stxt2 = "PRIO"
                        If i = 6 Or supplyPercFromSetting = 0 Then stxt2 = "DISBAND"

                        stxt5 = "Unit only receives Replacement Troops if strength drops belows " & supplyPercFromSetting.ToString & "% of its ideal TOE."
                        If i = 1 Then stxt5 = "Units receives replacements before all non-priority Units. If strength drops belows 100% of its ideal TOE."
                        If i = 6 Then stxt5 = "Disband the unit by returning the troops to higher HQ."

                        ' With rule 977 at 1 or more, slot 6 (disband) is neither created nor
                        ' given a row, so the column ends after slot 5 with no gap.
                        If game.Data.RuleVar(977) < 1 Or i < 6 Then
                            SOrepl(i) = AddSubPart(New TextButtonPartClass2(2, stxt2, subwidth, stxt5, BackBitmap, subLeft, subTOP, locked, selected, nextRowHeight, 13, Nothing), subLeft, subTOP, subwidth, nextRowHeight, 1)
                            subTOP += nextRowHeight
                        End If
                    Next
                End If


                ' The intercept-fire column shares its left edge with MAX LOSS but runs from y =
                ' 5, above it. Its header is drawn even when the unit has no ranged weapons.
                subLeft = xfix + 319 + 1
                subTOP = 5
                subwidth = 70
                DrawMod.DrawBlock(g, subLeft, subTOP, subwidth, nextRowHeight * 7, 0, 0, 0, 128)
                stxt2 = "INTC.FIRE"
                DrawMod.DrawTextColouredBradatroCenter(g, stxt2, game.BradatroFont5, subLeft + CInt(subwidth / 2), subTOP + 2, Color.White, False)
                subTOP += nextRowHeight
                If game.Data.RuleVar(428) > 0 And (game.HandyFunctionsObj.GetMaxDirectRange(game.EditObj.UnitSelected, 0) > 0 Or game.HandyFunctionsObj.GetMaxArtRange(game.EditObj.UnitSelected, 0) > 0) Then
                    ' The loop counts down, so "Always" (slot 6) is placed at the top and "Never"
                    ' (slot 1) at the bottom. Handles are still stored by slot number.
                    For i As Integer = 6 To 1 Step -1
                        If i = 1 Then percent = 100 : stxt2 = "Never" : stxt3 = stxt2
                        If i = 2 Then percent = 80 : stxt2 = "Top Shots" : stxt3 = "Top"
                        If i = 3 Then percent = 60 : stxt2 = "Good Shots" : stxt3 = "Good+"
                        If i = 4 Then percent = 40 : stxt2 = "Avg Shots" : stxt3 = "Avg+"
                        If i = 5 Then percent = 20 : stxt2 = "Bad Shots" : stxt3 = "Bad+"
                        If i = 6 Then percent = 0 : stxt2 = "Always" : stxt3 = stxt2
                        supplyPercFromSetting = game.HandyFunctionsObj.GetAggregatedSupplyRequest(game.EditObj.UnitSelected, percent)

                        Dim locked, selected As Boolean
                        locked = False
                        selected = False

                        ' A button is selected only when SOInterceptFire equals its value exactly,
                        ' so values off the 20-point grid select none of them.
                        If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire = percent Then selected = True
                        stxt5 = "Unit is allowed to use Intercept Fire if it concerns '" & stxt2 & "' or better. Which means it has to have at least " & percent.ToString & "% effectiveness of its weapon."
                        If i = 1 Then stxt5 = "Unit is forbidden to use Intercept Fire."
                        If i = 6 Then stxt5 = "Unit is always allowed to use Intercept Fire."

                        ' The short form in stxt3 (for example "Good+") is the button label, while
                        ' stxt2 appears only in the help text.
                        SOintercept(i) = AddSubPart(New TextButtonPartClass2(2, stxt3, subwidth, stxt5, BackBitmap, subLeft, subTOP, locked, selected, nextRowHeight, 13, Nothing), subLeft, subTOP, subwidth, nextRowHeight, 1)
                        subTOP += nextRowHeight
                    Next
                Else
                    ' Without ranged weapons the column shows a grey two-line notice in its third
                    ' and fourth rows instead of buttons.
                    stxt2 = "No ranged"
                    DrawMod.DrawTextColouredBradatroCenter(g, stxt2, game.BradatroFont5, subLeft + CInt(subwidth / 2), subTOP + 2 + nextRowHeight * 2, Color.LightGray, False)
                    stxt2 = "weapons"
                    DrawMod.DrawTextColouredBradatroCenter(g, stxt2, game.BradatroFont5, subLeft + CInt(subwidth / 2), subTOP + 2 + nextRowHeight * 3, Color.LightGray, False)

                End If
            Else
                ' A unit that is neither own, allied nor in round 0 gets one 145 by 205 backdrop
                ' marked "Non-Friendly Unit". Only this layout draws that notice.
                Dim subLeft As Integer
                Dim subTOP As Integer
                subLeft = xfix + 319 + 1
                subTOP = 5
                DrawMod.DrawBlock(g, subLeft, subTOP, 145, 205, 0, 0, 0, 128)
                stxt2 = "Non-Friendly"
                DrawMod.DrawTextColouredBradatroCenter(g, stxt2, game.BradatroFont5, subLeft + 75, 90, Color.LightGray, False)
                stxt2 = "Unit"
                DrawMod.DrawTextColouredBradatroCenter(g, stxt2, game.BradatroFont5, subLeft + 75, 105, Color.LightGray, False)
            End If
        End If
    End Sub

End Class
