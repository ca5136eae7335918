' Draws two panels of the extra play window onto the supplied Graphics: an officer panel for the
' selected unit and a combat panel listing the target hex's units and the attacking units.
' OfficerTab1280 reads the selected unit and its historical record, then draws the staff ratios,
' the combat bonus, the political value, a strip of historical-variable icons and the officer's
' hand cards. CombatTab either hands over to CombatTab1280 or draws the two unit grids itself.
' Both register clickable regions with AddMouse. Hand cards use ids 5000 and up, which line up
' with the shared cardhover field; units use ids 10000 plus the unit number, the portrait uses 50,
' and the unit already being viewed uses 0.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    Sub OfficerTab1280(ByVal g As Graphics)
        Dim t As Int32
        Dim a As Int32
        Dim b As Int32
        Dim c As Int32
        Dim d As Int32
        Dim e As Int32
        Dim i As Int32 'index
        Dim f As String             'general purpose tempstring
        Dim ua As Int32
        Dim ub As Single
        Dim uc As Single
        Dim ud As Single
        Dim ue As Int32
        Dim uf As Int32
        Dim size As SizeF = Nothing
        Dim j As Integer            'count staff
        Dim m As Integer            'count staff
        Dim n As Integer
        Dim o As Integer
        Dim p As Coordinate
        Dim ug As Int32
        Dim uh As Int32
        Dim q As Integer        'count staff
        Dim ui As Int32
        Dim r As Int32
        Dim s As Int32
        Dim uj As Int32
        Dim x As Integer
        Dim xx As Integer
        Dim y As Integer
        Dim k As Integer
        Dim uk As Single
        Dim ul As Single
        Dim z As Integer
        Dim aa As Integer
        Dim um As Int32
        Dim bool As Boolean
        Dim showVar As Boolean
        Dim p1 As Integer
        Dim p2 As Integer
        Dim u As Int32
        Dim NameArea As TextAreaClass2
        Dim NameBitmap As Bitmap
        Dim dummyBitmap As Bitmap

        Dim w As Int32 = 650
        Dim card As Int32

        ' Index of the selected unit, or -1 when nothing is selected; x below stays -1 unless a
        ' selected unit has a historical record.
        i = game.EditObj.UnitSelected

        x = -1
        If i > -1 Then x = game.Data.UnitObj(i).Historical

        ' p.x acts as a visibility level, and the panel is only drawn when it exceeds 1. Own
        ' units, round 0 and play without fog of war get the full value 3; other units use the
        ' recon-minus-hide result for the current turn.
        If i > -1 Then
            If (game.Data.UnitObj(i).Regime = game.Data.Turn) Or (game.Data.Round = 0) Or (game.Data.FOWOn = False) Then
                p.x = 3
            Else
                p = game.HandyFunctionsObj.GetReconMinusHide(i, game.Data.Turn, False)
            End If
        Else
            p.x = 3
        End If
        If p.x > 1 Then
            If x > -1 Then
                ' Without a commander sprite, only the staff-to-troops ratio box is drawn at y
                ' 190, and the rest of the officer panel is skipped.
                If game.Data.HistoricalUnitObj(x).CommanderSpriteID < 0 Then
                    j = game.HandyFunctionsObj.GetStaffPoints(i)
                    m = game.HandyFunctionsObj.GetStaffNeeded(i)
                    ' Guards the j / m divisions below against a unit that needs no staff.
                    If m = 0 Then m = 1
                    DrawMod.DrawBlockGradient2(g, w + 5, 730 - 540, 79, 20, game.BradatroCol1, game.BradatroCol2)
                    DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, w + 5, 731 - 540, 80, 19, -1, -1)
                    ' The ratio is rounded to two decimals, so 150 staff points against 100 needed
                    ' shows "S:T = 1.5".
                    f = Trim(Str(Math.Round(j / m, 2)))
                    DrawMod.DrawTextColouredBradatro(g, "S:T = " & f, game.BradatroFont5, w + 10, 735 - 540, Color.White, False)
                    AddMouse(New Rectangle(w + 10, 731 - 540, 80, 20), "STAFF : TROOPS RATIO", "If above 1 there is a full staff complement." & vbCrLf & "If below 1 there is not enough staff" & vbCrLf & "to command all troops. see details tab.", -1, -1)
                Else
                    j = game.HandyFunctionsObj.GetStaffPoints(i)
                    m = game.HandyFunctionsObj.GetStaffNeeded(i)
                    If m = 0 Then m = 1
                    n = Math.Round(40 * (j / m))
                    If n > 80 Then n = 80
                    o = game.Data.HistoricalUnitObj(x).StaffSize
                    n = Math.Round(40 * (o / m))
                    If n > 80 Then n = 80
                    ' s becomes the officer's skill bonus in percent. It is zero for HQ types 6
                    ' and above when RuleVar(927) is set, and is scaled down when the staff needed
                    ' exceeds the officer's StaffSize.
                    If (game.Data.UnitObj(i).Historical > -1) Then
                        If game.Data.HistoricalUnitObj(x).StaffSize > 0 Then
                            If (game.Data.HistoricalUnitObj(x).Type < 6) Or (game.Data.RuleVar(927) = 0) Then
                                If m > game.Data.HistoricalUnitObj(x).StaffSize Then
                                    ' For example, CombatMod 20 with StaffSize 50 and m = 100
                                    ' gives 20 * 0.5 = 10. s is an Int32, so fractional results
                                    ' are rounded on assignment.
                                    s = game.Data.HistoricalUnitObj(x).CombatMod * Math.Min(1, (game.Data.HistoricalUnitObj(x).StaffSize / m)) ' officer skill increases staff bonus up to max of officer bonus
                                Else
                                    s = game.Data.HistoricalUnitObj(x).CombatMod
                                End If
                            Else
                                s = 0
                            End If
                        End If
                    End If
                    ' q sums each subformation's staff points times quantity. ua sums the same
                    ' points weighted by XP / 100, by the type's StaffCombatMod and by the staff
                    ' ratio capped at 1; ua is an Int32, so each addition is rounded.
                    If game.Data.UnitObj(i).SFCount > -1 Then
                        For a = 0 To game.Data.UnitObj(i).SFCount
                            q += game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(a)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(i).SFList(a)).Qty
                            ' sf with XP = 100% contribute their staff pts * combatmod% to staff combat
                            ua += ((game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(a)).Type).StaffPts * game.Data.SFObj(game.Data.UnitObj(i).SFList(a)).Qty) * (game.Data.SFObj(game.Data.UnitObj(i).SFList(a)).Xp / 100)) * game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(i).SFList(a)).Type).StaffCombatMod * Math.Min(1, (j / m))
                        Next
                    End If
                    ' p1 is the XP-based staff bonus in percent. For example, StaffPts 5 with Qty
                    ' 2 gives q = 10; at XP 50, StaffCombatMod 0.2 and a full ratio, ua = 1, so p1
                    ' = 10.
                    If q > 0 Then p1 = Math.Round(100 * (ua / q)) Else p1 = 0
                    ' Continuing the example with s = 10, p2 = round(10 * 1.10) = 11.
                    p2 = Math.Round((p1) * ((100 + s) / 100)) ' adding in the officers bonus
                    ' The base staff bonus scales with the staff ratio capped at 1; with
                    ' RuleVar(140) = 0.1 and a full ratio it adds 10 to both p1 and p2, giving 20
                    ' and 21.
                    p1 += CInt(100 * game.Data.RuleVar(140) * Math.Min(1, j / m)) ' add basic staff bonus if any
                    o = Math.Round(game.HandyFunctionsObj.GetStaffCombatMod(i))
                    p2 += CInt(100 * game.Data.RuleVar(140) * Math.Min(1, j / m)) ' add basic staff bonus if any
                    ' Positive totals get an explicit "+" sign; zero and negative totals are
                    ' printed as they are.
                    If p2 > 0 Then
                        DrawMod.DrawTextColouredBradatro(g, "+" & Trim(Str(p2)) & "%", game.BradatroFont12, w + 5, 190 - 87, Color.White, False)
                    Else
                        DrawMod.DrawTextColouredBradatro(g, Trim(Str(p2)) & "%", game.BradatroFont12, w + 5, 190 - 87, Color.White, False)
                    End If
                    ' z and aa take the base bonus back out so that the tooltip can show its
                    ' parts: in the example z = 10 and aa = 11, while the total shown is 21.
                    z = p1 - CInt(100 * game.Data.RuleVar(140) * Math.Min(1, j / m))
                    aa = ((100 + s) / 100) * (p1 - CInt(100 * game.Data.RuleVar(140) * Math.Min(1, j / m)))
                    ' When RuleVar(976) is below 1, the tooltip text depends on whether the
                    ' officer skill line applies, using the same type and RuleVar(927) test as s
                    ' above. Otherwise a shorter text without the skill step is used.
                    If game.Data.RuleVar(976) < 1 Then
                        If (game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).Type < 6) Or (game.Data.RuleVar(927) = 0) Then
                            AddMouse(New Rectangle(w + 5, 190 - 87, 80, 30), "", "Total combat bonus for units" & vbCrLf & "under direct command of this officer." & vbCrLf & "Base bonus for full staff complement: " & Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, j / m)))) & "%." & vbCrLf & "Staff bonus (based on staff XP) is: " & Trim(Str(z)) & "%. " & vbCrLf & "Staff bonus is increased with " & Trim(Str(s)) & "% for officer skill." & vbCrLf & "Resulting in a modified staff bonus of " & Trim(Str(aa)) & "%." & vbCrLf & "Base bonus and modified staff bonus are added up. " & vbCrLf & "And results in " & Trim(Str(p2)) & "% total bonus.", -1, -1)
                        Else
                            AddMouse(New Rectangle(w + 5, 190 - 87, 80, 30), "", "Total combat bonus for units" & vbCrLf & "under direct command of this HQ." & vbCrLf & "Keep in mind that officers in HQs above the lowest level do not give any combat bonus." & vbCrLf & "Base bonus for full staff complement: " & Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, j / m)))) & "%." & vbCrLf & "Staff bonus (based on staff XP) is: " & Trim(Str(z)) & "%. " & vbCrLf & "Base bonus and staff bonus are added up. " & vbCrLf & "And results in " & Trim(Str(p2)) & "% total bonus.", -1, -1)
                        End If
                    Else
                        AddMouse(New Rectangle(w + 5, 190 - 87, 80, 30), "", "Total combat bonus for units" & vbCrLf & "under direct command of this officer." & vbCrLf & "Base bonus for full staff complement: " & Trim(Str(CInt(100 * game.Data.RuleVar(140) * Math.Min(1, j / m)))) & "%." & vbCrLf & "Staff bonus (based on staff XP) is: " & Trim(Str(z)) & "%. " & vbCrLf & "Base bonus and modified staff bonus are added up. " & vbCrLf & "And results in " & Trim(Str(p2)) & "% total bonus.", -1, -1)
                    End If

                    ' The political value and officer-to-staff boxes only appear when RuleVar(976)
                    ' is below 1.
                    If game.Data.RuleVar(976) < 1 Then
                        DrawMod.DrawBlockGradient2(g, w + 5, 140, 79, 20, game.BradatroCol1, game.BradatroCol2)
                        DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, w + 5, 141, 80, 19, -1, -1)
                        f = game.Data.HistoricalUnitObj(x).PP.ToString
                        DrawMod.DrawTextColouredBradatro(g, "POL = " & f, game.BradatroFont5, w + 10, 145, Color.White, False)
                        AddMouse(New Rectangle(w + 10, 141, 80, 20), "POLITICAL VALUE", "A negative political value is the cost in PP to replace this officer." & vbCrLf & "A positive political value is the cost to appoint the officer.", -1, -1)
                        DrawMod.DrawBlockGradient2(g, w + 5, 165, 79, 20, game.BradatroCol1, game.BradatroCol2)
                        DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, w + 5, 166, 80, 19, -1, -1)
                        ' Max(1, j) avoids division by zero when no staff is present; StaffSize 50
                        ' with j = 100 shows "O:S = 0.5".
                        f = Trim(Str(Math.Round(game.Data.HistoricalUnitObj(x).StaffSize / Math.Max(1, j), 2)))
                        DrawMod.DrawTextColouredBradatro(g, "O:S = " & f, game.BradatroFont5, w + 10, 170, Color.White, False)
                        AddMouse(New Rectangle(w + 10, 166, 80, 20), "OFFICER : STAFF RATIO", "If above 1 the officer can command more staff without penalty." & vbCrLf & "If below 1 the officer has to much staff for his ability." & vbCrLf & "Maximum staff points officer can command = " & Trim(Str(game.Data.HistoricalUnitObj(x).StaffSize)) & "." & vbCrLf & "Current staff points under command = " & Trim(Str(j)), -1, -1)
                    End If

                    DrawMod.DrawBlockGradient2(g, w + 5, 190, 79, 20, game.BradatroCol1, game.BradatroCol2)
                    DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, w + 5, 191, 80, 19, -1, -1)
                    f = Trim(Str(Math.Round(j / m, 2)))
                    DrawMod.DrawTextColouredBradatro(g, "S:T = " & f, game.BradatroFont5, w + 10, 195, Color.White, False)
                    AddMouse(New Rectangle(w + 10, 191, 80, 20), "STAFF : TROOPS RATIO", "If above 1.0 ratio the minimum staff complement is present." & vbCrLf & "If below 1.0 there is not enough staff to command all troops. see details tab.", -1, -1)
                    ' The portrait region uses mouse id 50, the same id as the officer info area
                    ' registered further down.
                    DrawMod.DrawOfficer(g, x, w, 5, 95, 105)
                    AddMouse(New Rectangle(w, 5, 95, 105), "OFFICER PORTRAIT", "Click to get full stats and biography", 50, -1)

                    ' bool records whether at least one historical variable can be shown. A
                    ' variable counts when it has a NATO symbol or small picture, its type is not
                    ' flagged "1" in TempString(1400 + type), and its small picture name does not
                    ' contain "trans.".
                    bool = False
                    For y = 0 To game.Data.HistoricalUnitObj(x).HisVarCount
                        If ((game.Data.HistoricalUnitObj(x).HisVarCount >= y) And ((game.Data.HistoricalUnitObj(x).HisVarNato(y) > 0) Or (game.Data.HistoricalUnitObj(x).HisVarSmall(y) > -1))) Then
                            showVar = True
                            If (game.Data.HistoricalUnitObj(x).HisVarType(y) <= 99) Then
                                If (game.Data.TempString(1400 + game.Data.HistoricalUnitObj(x).HisVarType(y)) = "1") Then
                                    showVar = False
                                End If
                            End If
                            If (game.Data.HistoricalUnitObj(x).HisVarSmall(y) > -1) Then
                                If InStr(game.Data.SmallPicName(game.Data.HistoricalUnitObj(x).HisVarSmall(y)), "trans.") > 0 Then ' check if transparent.PNG smallpic
                                    showVar = False
                                End If
                            End If
                            If showVar = True Then bool = True
                        End If
                    Next
                    ' For Product values below 4, any nonzero GetVisibleHisVar result forces the
                    ' icon strip even when the scan above found nothing.
                    If ((game.Data.Product < 4) And (Not game.HandyFunctionsObj.GetVisibleHisVar(x) = 0)) Then bool = True

                    ' d is the width available for the name strip and the cards: 465 plus any
                    ' screen width beyond 1280, so a 1920-wide screen gives 1105.
                    d = 465 + Math.Max(0, game.ScreenWidth - 1280)
                    ' The description text replaces the icon strip when RuleVar(879) is off, when
                    ' no variables are visible, or when none passed the scan above.
                    If (game.Data.RuleVar(879) < 1) Or (game.HandyFunctionsObj.GetVisibleHisVar(x) < 1) Or (bool = False) Then
                        ' The two leading line breaks push the description below the commander
                        ' name, which is drawn at y 15 over the same area.
                        f = vbCrLf & vbCrLf
                        f += game.Data.HistoricalUnitObj(x).Descript
                        NameArea = New TextAreaClass2(game, 340, 5, game.BradatroFont13, f, 12, Me.BackBitmap, w + 110, -7, True, False, 0, False, 0, 0, 0, 0, True, False, False, True, False)
                        NameBitmap = NameArea.Paint
                        DrawMod.DrawSimple(g, NameBitmap, w + 110, -7)
                        AddMouse(New Rectangle(w + 105, 5, 280, 100), "OFFICER INFO", "Click to get full stats and biography", 50, -1)
                        DrawMod.DrawTextColouredBradatro(g, game.Data.HistoricalUnitObj(x).CommanderName, game.BradatroFont6, w + 125, 15, Color.White, False)
                    Else
                        ' In the icon layout the name box is shallow and at most 600 wide, and the
                        ' name moves right to x offset 365 to leave room for the icons.
                        NameArea = New TextAreaClass2(game, Math.Min(600, d), 2, game.BradatroFont13, "", 8, Me.BackBitmap, w + 110, -2, True, False, 0, False, 0, 0, 0, 0, True, False, False, True, False)
                        NameBitmap = NameArea.Paint
                        DrawMod.DrawSimple(g, NameBitmap, w + 110, -2)
                        AddMouse(New Rectangle(w + 105, 5, Math.Min(600, d), 45), "OFFICER INFO", "Click to get full stats and biography", 50, -1)
                        DrawMod.DrawTextColouredBradatro(g, game.Data.HistoricalUnitObj(x).CommanderName, game.BradatroFont6, w + 365, 15, Color.White, False)
                        ' Icon slots start at x offset 110 and step 35 until 425, so at most nine
                        ' icons fit. k starts at 0 and walks through the variables; y = -42 lifts
                        ' the strip toward the top edge.
                        xx = 110
                        um = 0
                        y = -1 - 41
                        Do Until xx >= 425
                            ' Running past HisVarCount ends the loop by forcing xx to its limit.
                            If game.Data.HistoricalUnitObj(x).HisVarCount >= k Then
                                showVar = True
                                If (game.Data.HistoricalUnitObj(x).HisVarType(k) <= 99) Then
                                    If (game.Data.TempString(1400 + game.Data.HistoricalUnitObj(x).HisVarType(k)) = "1") Then
                                        showVar = False
                                    End If
                                End If
                                If (game.Data.HistoricalUnitObj(x).HisVarSmall(k) > -1) Then
                                    If InStr(game.Data.SmallPicName(game.Data.HistoricalUnitObj(x).HisVarSmall(k)), "trans.") > 0 Then ' check if transparent.PNG smallpic
                                        showVar = False
                                    End If
                                End If
                                ' The filter is the same one used in the scan above, so the strip
                                ' shows exactly the variables that the scan counted.
                                If (showVar = True) And ((game.Data.HistoricalUnitObj(x).HisVarNato(k) > 0) Or (game.Data.HistoricalUnitObj(x).HisVarSmall(k) > -1)) Then
                                    DrawMod.DrawBlockGradient2(g, w + xx + 35, 51 + y, 2, 41, game.BradatroCol3, game.BradatroCol2)
                                    f = Trim(Str(game.Data.HistoricalUnitObj(x).HisVarValue(k)))
                                    size = g.MeasureString(f, game.BradatroFont8b)
                                    ' Centres the value text on the slot: the slot centre is xx +
                                    ' 18, and half the measured text width is subtracted.
                                    ua = w + xx + 18 - (size.Width / 2)
                                    DrawMod.DrawTextColouredBradatro(g, f, game.BradatroFont8b, ua, 73 + y, Color.White, False)

                                    ' A small picture takes precedence over a NATO symbol. The
                                    ' NATO index is checked against the array bound, and an
                                    ' out-of-range symbol leaves only the value and divider drawn.
                                    If game.Data.HistoricalUnitObj(x).HisVarSmall(k) > -1 Then
                                        dummyBitmap = BitmapStore.GetBitmap(game.Data.SmallPicNr(game.Data.HistoricalUnitObj(x).HisVarSmall(k)), 0)
                                        DrawMod.DrawSimple(g, dummyBitmap, ua, 54 + y)
                                    Else
                                        If game.Data.HistoricalUnitObj(x).HisVarNato(k) <= game.NATO.GetUpperBound(0) Then
                                            dummyBitmap = BitmapStore.GetBitmap(game.NATO(game.Data.HistoricalUnitObj(x).HisVarNato(k)), 0)
                                            DrawMod.DrawSimple(g, dummyBitmap, ua, 54 + y)
                                        End If
                                    End If

                                    ' Variable tooltips from TempString(1200 + type) are
                                    ' registered only when viewing a unit of the regime whose turn
                                    ' it is.
                                    If game.Data.Turn = game.Data.UnitObj(i).Regime Then
                                        AddMouse(New Rectangle(ua, 54 + y, 35, 50), "", game.Data.TempString(1200 + game.Data.HistoricalUnitObj(x).HisVarType(k)), -1, -1)
                                    End If

                                    ' Only icons that were actually drawn take up a slot; skipped
                                    ' variables advance k but not xx.
                                    xx = xx + 35
                                    um += 1
                                End If
                            Else
                                xx = 425
                            End If
                            k += 1
                        Loop
                        xx = 110
                    End If

                    NameArea = Nothing
                    ' z = 1 allows the hand cards to be shown. That happens with fog of war off,
                    ' for own or allied units, with no unit selected, or in round 0.
                    z = 0
                    If game.Data.FOWOn = 0 Then z = 1
                    If i > -1 Then
                        If game.Data.Turn = game.Data.UnitObj(i).Regime Then z = 1
                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(i).Regime, False) Then z = 1
                    End If
                    If i = -1 Then z = 1
                    If game.Data.Round = 0 Then z = 1
                    ' Card spacing divides the available width by the card count, capped at 107.
                    ' With d = 465 and eight cards (HandCardCounter 7) the spacing is 58, so the
                    ' 105-wide cards overlap.
                    s = game.Data.HistoricalUnitObj(x).HandCardCounter + 1
                    u = d / Math.Max(1, s)
                    If u > 107 Then u = 107
                    If z = 1 Then
                        ' paint the hand cards
                        card = -1
                        bool = False
                        ' cardhover encodes the highlighted card. Values of 7000 and up pick a
                        ' deck card (cardhover - 7000); values from 5000 pick a hand card and are
                        ' clamped to the last card in hand; lower values leave card at -1.
                        If cardhover < 7000 Then
                            If cardhover - 5000 > game.Data.HistoricalUnitObj(x).HandCardCounter Then
                                cardhover = game.Data.HistoricalUnitObj(x).HandCardCounter + 5000
                            End If
                            If cardhover >= 5000 Then
                                card = game.Data.HistoricalUnitObj(x).HandCard(cardhover - 5000)
                            End If
                        Else
                            card = game.Data.HistoricalUnitObj(x).DeckCard(cardhover - 7000)
                            bool = True
                        End If
                        ' At most sixteen cards, indexes 0 to 15, are drawn, however many the hand
                        ' holds.
                        o = Math.Min(15, game.Data.HistoricalUnitObj(x).HandCardCounter)
                        ug = w + 110
                        uh = 570 - 506
                        For a = 0 To o
                            Dim bool2 As Boolean = False
                            ' The highlight is matched by card id, so every hand card sharing the
                            ' hovered id is drawn through DrawMod.Draw with the 0.2 arguments
                            ' instead of DrawSimple.
                            If card = game.Data.HistoricalUnitObj(x).HandCard(a) Then bool2 = True
                            If bool2 = True Then
                                dummyBitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(i).Regime, game.Data.HistoricalUnitObj(x).HandCard(a), -1, 2, False, 0)
                                DrawMod.Draw(g, dummyBitmap, ug, uh, 0.2, 0.2, 0.2, 1)
                            Else
                                dummyBitmap = game.CustomBitmapObj.DrawActionCardBradatro2(game.Data.UnitObj(i).Regime, game.Data.HistoricalUnitObj(x).HandCard(a), -1, 2, False, 0)
                                DrawMod.DrawSimple(g, dummyBitmap, ug, uh)
                            End If
                            ' The id 5000 + a matches the hand-card range that cardhover decodes
                            ' above.
                            AddMouse(New Rectangle(ug, uh, 105, 147), "HAND CARD", game.Data.ActionCardObj(game.Data.HistoricalUnitObj(x).HandCard(a)).Title & vbCrLf & "Click it to select it.", 5000 + a, -1)
                            ' Cards advance by the spacing u, not by their width, which produces
                            ' the overlapping fan.
                            ug += u
                        Next
                    End If
                End If

            End If
        End If
    End Sub
    Sub CombatTab(ByVal g As Graphics)
        Dim t As Int32
        Dim a, b As Int32
        Dim c, d As Int32
        Dim e As Int32
        Dim i As Int32 'index
        Dim ua As Int32
        Dim ub As Single
        Dim uc As Single
        Dim ud As Single
        Dim f As Int32
        Dim ue As String
        Dim g2 As Int32
        Dim g1 As Integer
        Dim uf As Int32
        Dim size As SizeF = Nothing
        Dim ug As Int32
        Dim counter As Int32
        Dim bool As Boolean
        Dim uh As Coordinate
        Dim ui As Int32
        Dim uj As Int32
        Dim h As Int32
        Dim k As Int32
        Dim n As Int32 'landscapeobj counter
        Dim q As Int32
        Dim p As Int32
        Dim uk As Int32
        Dim x As Integer
        Dim y As Integer
        Dim bo As Integer
        Dim bp As Integer
        Dim ul As Single
        Dim bu As Integer
        Dim j As Int32
        Dim bz As Integer
        Dim ca As Integer
        Dim cb As Integer
        Dim o As Int32

        ' When RuleVar(701) is set and left/right click mode is on, the whole tab is drawn by
        ' CombatTab1280 instead.
        If (game.Data.RuleVar(701) > 0) And (game.EditObj.useLeftRightClickMode = True) Then
            CombatTab1280(g)
        Else

            ' p is the horizontal anchor, shifted by half of the width beyond 1024; here w comes
            ' from the class, so w = 1280 gives 708.
            p = 580 + ((w - 1024) / 2)
            e = 0
            DrawMod.DrawTextColouredBradatro(g, "TARGET", game.BradatroFont4, p - 90, 35, Color.White, False)
            DrawMod.DrawTextColouredBradatro(g, "HEX", game.BradatroFont4, p - 80, 55, Color.White, False)
            DrawMod.DrawTextColouredBradatro(g, "ATTACKING", game.BradatroFont4, p - 105, 140, Color.White, False)
            DrawMod.DrawTextColouredBradatro(g, "UNITS", game.BradatroFont4, p - 85, 160, Color.White, False)

            ' The landscape type, sprite and unit count of the target hex decide whether the unit
            ' grid is drawn. UnitCounter is the last list index, so -1 means an empty hex.
            c = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).LandscapeType
            uj = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).SpriteNr
            f = -1
            d = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter

            ' The first pass only counts the units visible to the current turn; f stays -1 when
            ' none can be seen.
            For b = 0 To d
                k = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(b)
                If game.HandyFunctionsObj.CanWeSeeUnit(k, game.Data.Turn) > 0 Then f += 1
            Next
            ' Unit icons are drawn only when the hex has a valid landscape and sprite and at least
            ' one visible unit; otherwise only the empty framed box is painted.
            If (c > -1) And (uj > -1) And (f > -1) Then
                n = game.Data.LandscapeTypeObj(c).BasicPicID(uj)
                DrawMod.DrawLeather(g, p + 20, 5, 410, 110)
                DrawMod.DrawBlockGradient2(g, p + 20, 5, 399, 99, game.BradatroCol1, game.BradatroCol2)
                DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, p + 20, 5, 400, 100, -1, -1)
                j = f
                f = -1
                d = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitCounter
                ' The second pass numbers only visible units, so hidden units leave no gaps in the
                ' grid.
                For a = 0 To d
                    k = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.TargetX, game.EditObj.TargetY).UnitList(a)
                    If game.HandyFunctionsObj.CanWeSeeUnit(k, game.Data.Turn) > 0 Then
                        f += 1
                        bool = False
                        ' Units fill rows of eight at 48-pixel steps. The ninth visible unit (f =
                        ' 8) starts the second row at y 55, back at x = p + 30.
                        If f <= 7 Then
                            q = p + 30 + (f * 48)
                            bo = 10
                        Else
                            q = p + 30 + ((f - 8) * 48)
                            bo = 55
                        End If
                        ' The selected unit is drawn highlighted and gets mouse id 0. The other
                        ' units get 10000 plus their unit number so that a click can select them.
                        If game.EditObj.UnitSelected = k Then
                            bool = True
                        End If
                        game.CustomBitmapObj.DrawUnit(k, bool, g, q, bo, True, -1, -1, -1, False, -1)
                        If game.EditObj.UnitSelected = k Then
                            AddMouse(New Rectangle(q, bo, 37, 37), "TARGET UNIT", "You are currently viewing this unit.", 0, -1)
                        Else
                            AddMouse(New Rectangle(q, bo, 37, 37), "TARGET UNIT", "Click for details.", 10000 + k, -1)

                        End If
                    End If
                Next
            Else
                If (c > -1) And (uj > -1) Then n = game.Data.LandscapeTypeObj(c).BasicPicID(uj)
                DrawMod.DrawLeather(g, p + 20, 5, 410, 110)
                DrawMod.DrawBlockGradient2(g, p + 20, 5, 399, 99, game.BradatroCol1, game.BradatroCol2)
                DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, p + 20, 5, 400, 100, -1, -1)
            End If
            p = 580 + ((w - 1024) / 2)
            e = 0
            f = -1
            ' TempUnitList.counter is the last valid index, so this loop leaves f equal to
            ' counter, which is -1 for an empty attacker list.
            d = game.EditObj.TempUnitList.counter

            For b = 0 To d
                k = game.EditObj.TempUnitList.unr(b)
                f += 1
            Next
            ' The attacking-units box is always drawn, even when no units are listed.
            DrawMod.DrawLeather(g, p + 20, 110, 410, 110)
            DrawMod.DrawBlockGradient2(g, p + 20, 110, 399, 99, game.BradatroCol1, game.BradatroCol2)
            DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, p + 20, 110, 400, 100, -1, -1)

            ' Attackers use the same eight-per-row grid as the target units, with rows at y 115
            ' and 160. Every listed unit is drawn, without a visibility check.
            If f > -1 Then
                j = f
                f = -1
                d = game.EditObj.TempUnitList.counter
                For a = 0 To d
                    k = game.EditObj.TempUnitList.unr(a)
                    f += 1
                    bool = False
                    If f <= 7 Then
                        q = p + 30 + (f * 48)
                        bo = 115
                    Else
                        q = p + 30 + ((f - 8) * 48)
                        bo = 160
                    End If
                    If game.EditObj.UnitSelected = k Then
                        bool = True
                    End If
                    game.CustomBitmapObj.DrawUnit(k, bool, g, q, bo, True, -1, -1, -1, False, -1)
                    If game.EditObj.UnitSelected = k Then
                        AddMouse(New Rectangle(q, bo, 37, 37), "ATTACKING UNIT", "You are currently viewing this unit.", 0, -1)
                    Else
                        AddMouse(New Rectangle(q, bo, 37, 37), "ATTACKING UNIT", "Click for details.", 10000 + k, -1)
                    End If
                Next
            End If

        End If
    End Sub
End Class
