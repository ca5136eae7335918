' Draws the unit information strip of this window for one unit: a dark backing panel, three round
' order buttons (move mode, intercept fire and retreat mode), the unit picture, its name and HQ
' line, and a row of stat columns with icons. How much is shown depends on a visibility level held
' in attackobs.x and moveobs.x. 3 shows everything, 2 shows noisy estimates or "?", and below 2
' mostly "?". Buttons are registered through AddSubPart into the stand1, stand1b, stand2 and
' stand3 fields. Hover and click areas are registered through AddMouse, so the layout coordinates
' here must match those rectangles.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass
    Sub DrawUnitInfo1280(ByVal g As Graphics, ByVal unr As Integer)
        Dim buttonColor As Color, buttonShade As Color, tipText$, yOff%
        Dim moveLogo As Coordinate, estLow As Single, estSpread As Single, estFactor As Single
        Dim num%, rt$, ru$
        Dim iconRect As Rectangle, textSize As SizeF
        textSize = New SizeF
        Dim i%, trounds%
        Dim attackobs As Coordinate, moveobs As Coordinate
        Dim seenCost%(), n%

        Dim x% = 0
        Dim y% = 18


        ' Own units, the setup round (Round 0) and games with fog of war off get the full
        ' visibility level 3. Other units get observation values from GetReconMinusHide, with one
        ' call for the attack view and one for the move view.
        If game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.Round = 0 Or game.Data.FOWOn = False Then
            attackobs.x = 3
            moveobs.x = 3
        Else
            attackobs = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn, False)
            moveobs = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn, True)
        End If

        ' Semi-transparent black panel (alpha 128) behind the whole strip. It is drawn first so
        ' that later text and icons sit on top of it.
        DrawMod.DrawBlock(g, 5, 13, 660, 134, 0, 0, 0, 128)

        'MOVE MODE
        tipText = ""
        Dim ok% = 1
        ' The move-mode button is built only at full visibility, so enemy units under fog never
        ' expose or offer this control.
        If attackobs.x >= 3 Then

            moveLogo = game.HandyFunctionsObj.GetMoveTypeLogo(unr, attackobs, True)

            ' Both logo coordinates must be valid. moveLogo.y is then used as an index into SFObj,
            ' and moveLogo.x is the icon handed to the button.
            If moveLogo.x > -1 And moveLogo.y > -1 Then

                Dim forcefreemm As Boolean = False
                If game.HandyFunctionsObj.CanUnitMoveFreeCheck(unr, True) = True AndAlso game.HandyFunctionsObj.CanUnitMoveFreeCheck(unr, False) = False Then forcefreemm = True

                Dim movetypen As String
                ' A subformation's own MoveType overrides the one from its subformation type; -1
                ' means "not set, use the type's".
                If game.Data.SFObj(moveLogo.y).MoveType > -1 Then
                    movetypen = game.Data.TempString(game.Data.SFObj(moveLogo.y).MoveType)
                Else
                    movetypen = game.Data.TempString(game.Data.SFTypeObj(game.Data.SFObj(moveLogo.y).Type).MoveType)
                End If

                ok = 1
                ' moveMode 0 is combat mode and moveMode 1 is march mode. The tooltip and the
                ' button colour (dark or light grey) follow the mode, and ok drops to 0 when the
                ' switch is not allowed.
                If game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 0 Then
                    buttonColor = Color.Black
                    buttonShade = Color.FromArgb(255, 40, 40, 40)

                    tipText = "Unit is currently in COMBAT MODE." & vbCrLf & "This unit normally moves as '" & movetypen & "'."
                    ' Switching to march needs at least 25 AP on the unit's lowest-AP element. For
                    ' example, a lowest AP of 20 disables the button and explains why in the
                    ' tooltip.
                    If game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected, False) < 25 Then
                        tipText = tipText & vbCrLf & "Unit does not have the required 25 AP to switch to MARCH Mode."
                        ok = 0
                    ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).attachedTo > -1 Then
                        tipText = tipText & vbCrLf & "You cannot change the move mode of attached (transported) Units."
                        ok = 0
                    Else
                        tipText = tipText & vbCrLf & "Click to switch to MARCH Mode. Costs 25 AP."
                    End If

                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).moveMode = 1 Then
                    buttonColor = Color.LightGray
                    buttonShade = Color.FromArgb(255, 160, 160, 160)

                    tipText = "Unit is currently in MARCH MODE." & vbCrLf & "This unit normally moves as '" & movetypen & "'."

                    ' Switching back to combat is free, so in march mode only being attached
                    ' (transported) blocks the button.
                    If game.Data.UnitObj(game.EditObj.UnitSelected).attachedTo > -1 Then
                        tipText = tipText & vbCrLf & "You cannot change the move mode of attached (transported) Units."
                        ok = 0
                    Else
                        tipText = tipText & vbCrLf & "Click to switch to COMBAT Mode. This switch is free of cost."
                    End If
                End If

                ' autoMoveX of -1 means no auto-move target; otherwise the hex coordinates are
                ' appended to the tooltip.
                If game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveX > -1 Then
                    tipText = tipText & vbCrLf & "Auto-move destination: " & game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveX.ToString & "," & game.Data.UnitObj(game.EditObj.UnitSelected).autoMoveY.ToString & "."
                End If

                Dim cd1 As New Rectangle(x + 392, 11 + y, 40, 40)
                ' Disabled and enabled buttons are stored in different fields (stand1b and
                ' stand1), so code that reacts to clicks can tell which one exists.
                If ok = 0 Then
                    stand1b = AddSubPart(New CircleButtonPartClass(moveLogo.x, New Rectangle(0, 0, 35, 17), cd1, buttonColor, buttonShade, tipText, OwnBitmap, cd1.X, cd1.Y, game.Data.SFObj(moveLogo.y).Type, game.Data.SFObj(moveLogo.y).People), cd1.X, cd1.Y, cd1.Width, cd1.Height, ok)
                Else
                    stand1 = AddSubPart(New CircleButtonPartClass(moveLogo.x, New Rectangle(0, 0, 35, 17), cd1, buttonColor, buttonShade, tipText, OwnBitmap, cd1.X, cd1.Y, game.Data.SFObj(moveLogo.y).Type, game.Data.SFObj(moveLogo.y).People), cd1.X, cd1.Y, cd1.Width, cd1.Height, ok)
                End If
            ElseIf moveLogo.x > -1 Then


            End If


        End If

        'SS
        If attackobs.x >= 3 Then

            ' The intercept-fire button appears only when rule variable 428 is positive and the
            ' unit has a direct or artillery range above 0. Otherwise a black circle with "No
            ' ranged" takes its place.
            If game.Data.RuleVar(428) > 0 And (game.HandyFunctionsObj.GetMaxDirectRange(game.EditObj.UnitSelected, False) > 0 Or game.HandyFunctionsObj.GetMaxArtRange(game.EditObj.UnitSelected, False) > 0) Then

                ok = 1
                buttonColor = Color.Black
                buttonShade = Color.FromArgb(255, 40, 40, 40)

                ' SOInterceptFire is bucketed from the top down. For example, 70 fails the 100
                ' check and passes the 66 check, giving CONSERVATIVE. Each bucket picks a 34x36
                ' icon cell 46 pixels further down the sheet.
                If game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 100 Then
                    iconRect = New Rectangle(1, 204 - 65, 34, 36)
                    tipText = "Intercept Fire Mode is NEVER."
                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 66 Then
                    iconRect = New Rectangle(1, 158 - 65, 34, 36)
                    tipText = "Intercept Fire Mode is CONSERVATIVE."
                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 33 Then
                    iconRect = New Rectangle(1, 112 - 65, 34, 36)
                    tipText = "Intercept Fire Mode is REGULAR."
                ElseIf game.Data.UnitObj(game.EditObj.UnitSelected).SOInterceptFire >= 0 Then
                    iconRect = New Rectangle(1, 66 - 65, 34, 36)
                    tipText = "Intercept Fire Mode is TRIGGER HAPPY."
                End If

                ' The three order buttons sit at x+392, x+485 and x+573 on the same row, each
                ' 40x40.
                Dim cd2 As New Rectangle(x + 485, 11 + y, 40, 40)
                stand2 = AddSubPart(New CircleButtonPartClass(game.DC4_FIREMODE, iconRect, cd2, buttonColor, buttonShade, tipText, OwnBitmap, cd2.X, cd2.Y, -1, -1), cd2.X, cd2.Y, cd2.Width, cd2.Height, ok)
            Else
                DrawMod.DrawFilledCircle(g, x + 485, 11 + y, 40, 40, 0, 0, 0, 255)
                DrawMod.DrawTextColouredConsoleCenter(g, "No", game.BradatroFont13, x + 470 + 35, 8 + y + 10, Color.LightGray)
                DrawMod.DrawTextColouredConsoleCenter(g, "ranged", game.BradatroFont13, x + 470 + 35, 8 + y + 25, Color.LightGray)
            End If
        End If

        'RE
        If attackobs.x >= 3 Then
            ok = 1
            buttonColor = Color.Black
            buttonShade = Color.FromArgb(255, 40, 40, 40)

            ' The retreat threshold is 100 minus SODefendPercent. For example, SODefendPercent 25
            ' gives 75, which is STUBBORN. Exact matches are used for 100, 75 and 50, and anything
            ' at or below 25 counts as FLEXIBLE.
            If 100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent = 100 Then
                iconRect = New Rectangle(1, 1, 34, 36)
                tipText = "Retreat Mode is FIGHT TILL LAST MAN."
            ElseIf 100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent = 75 Then
                iconRect = New Rectangle(1, 47, 34, 36)
                tipText = "Retreat Mode is STUBBORN. Authorized after 75% losses."
            ElseIf 100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent = 50 Then
                iconRect = New Rectangle(1, 93, 34, 36)
                tipText = "Retreat Mode is REGULAR. Authorized after 50% losses."
            ElseIf 100 - game.Data.UnitObj(game.EditObj.UnitSelected).SODefendPercent <= 25 Then
                iconRect = New Rectangle(1, 139, 34, 36)
                tipText = "Retreat Mode is FLEXIBLE. Authorized after 25% losses."
            End If


            Dim cd3 As New Rectangle(x + 573, 11 + y, 40, 40)
            stand3 = AddSubPart(New CircleButtonPartClass(game.DC4_DEFMODE, iconRect, cd3, buttonColor, buttonShade, tipText, OwnBitmap, cd3.X, cd3.Y, -1, -1), cd3.X, cd3.Y, cd3.Width, cd3.Height, ok)
        End If

        If True Then
            ' The unit picture is 76x76 at (x+26, y+22). The three AddMouse areas below reuse that
            ' rectangle for the HQ-colour tooltip and click.
            game.CustomBitmapObj.DrawUnitBig(unr, True, g, x + 26, 22 + y, True, -1, -1, -1, False)
            If game.Data.UnitObj(unr).IsHQ = True Then
                ' Only an HQ of the current regime, or any HQ before round 1, gets the clickable
                ' action 5. Other cases get an explanatory tooltip with action -1.
                If game.Data.UnitObj(unr).IsHQ = True And (game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.Round < 1) Then
                    AddMouse(New Rectangle(x + 26, 22 + y, 76, 76), "HQ COLOR", "Click to change color of HQ", 5, -1)
                Else
                    AddMouse(New Rectangle(x + 26, 22 + y, 76, 76), "HQ COLOR", "You can only change the color of your own HQ units.", -1, -1)
                End If
            Else
                AddMouse(New Rectangle(x + 26, 22 + y, 76, 76), "", "You can only change the color of HQs.", -1, -1)
            End If
            ' For foreign units a label under the picture states the move-view visibility level: 3
            ' or more is full, 2 partial, 1 minimal, and anything else none.
            If moveobs.x >= 3 And game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
                DrawMod.DrawTextColouredConsoleCenter(g, "Full info", game.BradatroFont13, x + 26 + (76 \ 2), 18 + y + 76 + 5, Color.LightGray)
            ElseIf moveobs.x >= 2 And game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
                DrawMod.DrawTextColouredConsoleCenter(g, "Partial info", game.BradatroFont13, x + 26 + (76 \ 2), 18 + y + 76 + 5, Color.LightGray)
            ElseIf moveobs.x >= 1 And game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
                DrawMod.DrawTextColouredConsoleCenter(g, "Minimal info", game.BradatroFont13, x + 26 + (76 \ 2), 18 + y + 76 + 5, Color.LightGray)
            ElseIf game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
                DrawMod.DrawTextColouredConsoleCenter(g, "No info", game.BradatroFont13, x + 26 + (76 \ 2), 18 + y + 76 + 5, Color.LightGray)
            End If

            ' "Identified" takes priority over "Spotted", so at most one of the two is drawn on
            ' the second line under the picture.
            If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
                If game.Data.UnitObj(unr).Identified = True Then
                    ru = "+ Identified"
                    DrawMod.DrawTextColouredConsoleCenter(g, ru, game.BradatroFont13, x + 26 + (76 \ 2), 31 + y + 76 + 5, Color.LightGray)
                Else
                    If game.Data.UnitObj(unr).Spotted = True Then
                        ru = "+ Spotted"
                        DrawMod.DrawTextColouredConsoleCenter(g, ru, game.BradatroFont13, x + 26 + (76 \ 2), 31 + y + 76 + 5, Color.LightGray)
                    End If
                End If
            End If
        End If

        ' Everything from here on (name, HQ line and stat columns) is shifted 15 pixels right of
        ' the picture block.
        x += 15


        rt = game.Data.UnitObj(unr).Name
        ' Below visibility 2 the name is hidden as "?", and the same rule hides the HQ name below.
        If attackobs.x < 2 Then rt = "?"
        textSize = g.MeasureString(rt, game.BradatroFont6)
        trounds = 0
        ' The name loses one character at a time until it measures 330 pixels or less, and "..."
        ' is then appended. A name that already fits is left unchanged because trounds stays 0.
        While textSize.Width > 330
            trounds = 1
            rt = Left(rt, Len(rt) - 1)
            textSize = g.MeasureString(rt, game.BradatroFont6)
        End While
        If trounds = 1 Then rt = rt & "..."
        DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont6, x + 110, 14 + y, Color.White, False)

        ' Renaming is offered only to the owner and only when Historical is above -1. The click
        ' area matches the measured width of the name as drawn.
        If game.Data.Turn = game.Data.UnitObj(unr).Regime Then
            If game.Data.UnitObj(unr).Historical > -1 Then
                AddMouse(New Rectangle(x + 110, 14 + y, textSize.Width, 15), "", "Click to change name of unit", 40, -1)
            End If
        End If


        ' A unit with an HQ shows that HQ's name, looked up through UnitObj. A unit without one
        ' shows "(has no HQ)" unless visibility is too low.
        If game.Data.UnitObj(unr).HQ > -1 Then
            rt = "HQ: " & game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Name
            If attackobs.x < 2 Then rt = "HQ: ?"
        Else
            rt = "(has no HQ)"
            If attackobs.x < 2 Then rt = "HQ: ?"
        End If
        DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont8, x + 110, 35 + y, Color.LightGray, False)
        textSize = g.MeasureString(rt, game.BradatroFont8)
        ' The HQ line becomes a jump-to-map link when the unit has an HQ and the selected unit's
        ' regime is allied with or equal to the current turn, or at any time during round 0.
        If (game.Data.UnitObj(unr).HQ > -1 And game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.UnitObj(game.EditObj.UnitSelected).Regime, game.Data.Turn, False) = True) Or game.Data.Round = 0 Then AddMouse(New Rectangle(x + 110, 35 + y, textSize.Width, 15), "HQ", "Click to jump to its map location.", 1, -1)

        'ROW 2
        'movement APs
        Dim skipx% = 42
        Dim posy% = 108
        'position of column
        Dim posx% = x + 72 + 36 - 35 + 4
        If True = True Then
            ' With Product 6 or higher, a positive AP reserve and full visibility, the AP column
            ' shows the lowest AP plus a smaller "+reserve" line beneath it. Otherwise it shows
            ' the lowest AP alone, hidden as "?" at visibility 2 or below.
            If game.Data.Product >= 6 And game.Data.UnitObj(unr).apReserve > 0 And attackobs.x >= 3 Then
                trounds = game.HandyFunctionsObj.GetLowestAp(unr, False)
                rt = Trim(Str(trounds))
                textSize = g.MeasureString(rt, game.BradatroFont8b)
                ' The name posy is used here as the horizontal position of the text, not a
                ' vertical one.
                posy = CInt(x + 72 + 36 + skipx * 0 + (18 - textSize.Width / 2))
                DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont8b, posy, 88 + y, Color.White, False)
                trounds = game.Data.UnitObj(unr).apReserve
                rt = "+" & Trim(Str(trounds))
                textSize = g.MeasureString(rt, game.BradatroFont13)
                posy = CInt(x + 72 + 36 + skipx * 0 + (18 - textSize.Width / 2))
                DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont13, posy, 88 + 16 + y, Color.LightGray, False)
                posx += 35
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONAP1, 0), posx, 60 + 4 + y)
                AddMouse(New Rectangle(posx - 4, 60 + y, 35, 50), "ACTION POINTS", "You have " & game.Data.UnitObj(unr).apReserve.ToString & " AP Reserve points that can help with lowering AP costs for the first Hex moved.", 0, -1)
            Else
                trounds = game.HandyFunctionsObj.GetLowestAp(unr, False)
                rt = Trim(Str(trounds))
                If attackobs.x = 2 Then rt = "?"
                If attackobs.x < 2 Then rt = "?"
                textSize = g.MeasureString(rt, game.BradatroFont8b)
                posy = CInt(x + 72 + 36 + skipx * 0 + (18 - textSize.Width / 2))
                DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont8b, posy, 88 + y, Color.White, False)
                posx += 35
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONAP1, 0), posx, 60 + 4 + y)
                AddMouse(New Rectangle(posx - 4, 60 + y, 35, 50), "ACTION POINTS", "Neccessary for movement and combat.", 0, -1)
            End If

            'determined HQ power
            trounds = game.HandyFunctionsObj.Gethqpow(game.EditObj.UnitSelected, False)
            rt = Str(trounds)
            ' HQ power and both supply modifiers need full visibility. At 2 or below they show
            ' "?".
            If attackobs.x <= 2 Then rt = "?"
            textSize = g.MeasureString(rt, game.BradatroFont8b)
            posy = CInt(x + 72 + 36 + skipx * 1 + (18 - textSize.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont8b, posy, 88 + y, Color.White, False)
            posx += skipx
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONHQPOW, 0), posx, 60 + 4 + y)
            AddMouse(New Rectangle(posx - 4, 60 + y, 35, 50), "HQ POWER", "The % of control power the HQ has over the Unit. Lower than 100% reduces HQ bonuses.", 0, -1)
            'supply consmp per turn
            trounds = game.Data.UnitObj(unr).SupplyConsume
            rt = Trim(Str(trounds))
            If attackobs.x = 2 Then rt = "?"
            If attackobs.x < 2 Then rt = "?"
            textSize = g.MeasureString(rt, game.BradatroFont8b)
            posy = CInt(x + 72 + 36 + skipx * 2 + (18 - textSize.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont8b, posy, 88 + y, Color.White, False)
            posx += skipx
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONSU1, 0), posx, 60 + 4 + y)
            AddMouse(New Rectangle(posx - 4, 60 + y, 35, 50), "SUPPLY CONSUMPTION", "Percentage of supply consumed for optimal functioning.", 0, -1)

            'cbt supply level
            trounds = game.HandyFunctionsObj.GetAverageOffensiveMod_SupplyOnly(game.EditObj.UnitSelected, True, True)
            rt = Str(trounds)
            If attackobs.x <= 2 Then rt = "?"
            textSize = g.MeasureString(rt, game.BradatroFont8b)
            posy = CInt(x + 72 + 36 + skipx * 3 + (18 - textSize.Width / 2))
            ' A non-negative supply modifier is drawn as "OK", nudged 3 pixels left and 1 down.
            ' Negative values, or the hidden "?", are drawn in a warning colour instead: OrangeRed
            ' for attack, LightSteelBlue for defence.
            If trounds >= 0 And rt <> "?" Then
                DrawMod.DrawTextColouredBradatro(g, "OK", game.BradatroFont8b, posy - 3, 88 + 1 + y, Color.White, False)
            Else
                DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont8b, posy, 88 + y, Color.OrangeRed, False)
            End If
            posx += skipx
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONSUPATT, 0), posx, 60 + 4 + y)
            AddMouse(New Rectangle(posx - 4, 60 + y, 35, 50), "SUPPLY ATTACK MODIFIER", "The percentage of effectiveness of the Unit in offensive operations. If below 0 the unit is low on supplies/fuel.", 0, -1)

            'def supply level
            trounds = game.HandyFunctionsObj.GetAverageDefensiveMod_SupplyOnly(game.EditObj.UnitSelected)
            rt = Str(trounds)
            If attackobs.x <= 2 Then rt = "?"
            textSize = g.MeasureString(rt, game.BradatroFont8b)
            posy = CInt(x + 72 + 36 + skipx * 4 + (18 - textSize.Width / 2))
            If trounds >= 0 And rt <> "?" Then
                DrawMod.DrawTextColouredBradatro(g, "OK", game.BradatroFont8b, posy - 3, 88 + 1 + y, Color.White, False)
            Else
                DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont8b, posy, 88 + y, Color.LightSteelBlue, False)
            End If
            posx += skipx
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONSUPDEF, 0), posx, 60 + 4 + y)
            AddMouse(New Rectangle(posx - 4, 60 + y, 35, 50), "SUPPLY DEFENSIVE MODIFIER", "The percentage of effectiveness of the Unit in defensive operations.  If below 0 the unit is low on supplies/fuel.", 0, -1)


            'avg integrity
            Dim brkper% = game.HandyFunctionsObj.GetBreakPercent(unr)
            Dim mypow% = game.HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True)
            ' Battlegroups get a power of 0 and show "BG", dropped 1 pixel, instead of an
            ' integrity percentage.
            If game.HandyFunctionsObj.CheckIsBattlegroup(unr) = True Then mypow = 0
            Dim powbat% = CInt(game.Data.RuleVar(307))
            Dim stpow% = game.HandyFunctionsObj.GetStartPower(unr)
            Dim brk% = CInt(stpow * (brkper / 100))
            ' Integrity is current power over start power, capped at 100. For example, 45 of 60
            ' points gives 75. A start power of 0 shows "100" and avoids dividing by zero.
            If stpow = 0 Then
                rt = "100"
            Else
                rt = Math.Min(100, CInt((mypow / stpow) * 100))
            End If
            yOff = 0
            If game.HandyFunctionsObj.CheckIsBattlegroup(unr) = True Then rt = "BG" : yOff = 1
            If attackobs.x = 2 Then rt = "?"
            If attackobs.x < 2 Then rt = "?"
            textSize = g.MeasureString(rt, game.BradatroFont8b)
            posy = CInt(x + 72 + 36 + skipx * 5 + (18 - textSize.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont8b, posy, 88 + yOff + y, Color.White, False)
            posx += skipx
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONIN1, 0), posx, 60 + 4 + y)
            AddMouse(New Rectangle(posx - 4, 60 + y, 35, 50), "INTEGRITY", "If unit drops below " & Trim(Str(brkper)) & "%" & vbCrLf & "it can break.", 0, -1)
            ' The vigor column exists only when rule variable 399 is positive. When it is absent,
            ' the later columns keep their fixed skipx slots, so a gap is left.
            If game.Data.RuleVar(399) > 0 Then
                'vigor 
                trounds = game.HandyFunctionsObj.GetAverageVigor(unr)
                If attackobs.x = 2 Then
                    game.HandyFunctionsObj.RandomizeForUnit(unr, trounds)
                    ' At visibility 2 the true value is multiplied by a random factor between
                    ' estLow and 2-estLow. estLow is attackobs.y divided by the difference of rule
                    ' variables 56 and 55. For example, estLow 0.6 gives a factor from 0.6 to 1.4,
                    ' so a true 50 shows as 30 to 70, clamped to 0–100. RandomizeForUnit is called
                    ' before each Rnd draw.
                    estLow = attackobs.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                    estSpread = (1.0F - estLow) * 2.0F
                    estFactor = (Rnd() * estSpread) + estLow
                    trounds = Int(trounds * estFactor)
                    If trounds < 0 Then trounds = 0
                    If trounds > 100 Then trounds = 100
                End If
                ' Vigor is shown as ceiling(sqrt(v)*10) capped at 100. For example, vigor 49 shows
                ' 70 and vigor 25 shows 50. The tooltip still reports the raw (possibly estimated)
                ' value held in trounds.
                num = CInt(Math.Ceiling(Math.Ceiling(Math.Sqrt(trounds) * 10)))
                If num > 100 Then num = 100
                rt = Str(num)
                If attackobs.x < 2 Then rt = "?"
                textSize = g.MeasureString(rt, game.BradatroFont8b)
                posy = CInt(x + 72 + 36 + skipx * 6 + (18 - textSize.Width / 2))
                yOff = -1
                DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont8b, posy, 88 + yOff + y, Color.White, False)
                posx += skipx
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONVIGOR, 0), posx, 60 + 4 + y)
                AddMouse(New Rectangle(posx - 4, 60 + y, 35, 50), "MAX READINESS", "Vigor (" & trounds.ToString & ") limits the maximum readiness. Vigor can be recovered by not moving and not initiating combat, preferably without being attacked and outside enemy ZOC and at night.", 0, -1)
            End If

            'avg readiness
            trounds = game.HandyFunctionsObj.GetAverageRdn(unr)
            ' Readiness, experience and morale use the same estimate recipe at visibility 2 and
            ' are hidden below 2. yOff of -1, set for readiness, also lifts the experience,
            ' morale, entrenchment and EP text by one pixel.
            If attackobs.x = 2 Then
                game.HandyFunctionsObj.RandomizeForUnit(unr, trounds)
                estLow = attackobs.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                estSpread = (1.0F - estLow) * 2.0F
                estFactor = (Rnd() * estSpread) + estLow
                trounds = Int(trounds * estFactor)
                If trounds < 0 Then trounds = 0
                If trounds > 100 Then trounds = 100
            End If
            rt = Str(trounds)
            If attackobs.x < 2 Then rt = "?"
            textSize = g.MeasureString(rt, game.BradatroFont8b)
            posy = CInt(x + 72 + 36 + skipx * 7 + (18 - textSize.Width / 2))
            yOff = -1
            DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont8b, posy, 88 + yOff + y, Color.White, False)
            posx += skipx
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONRD1, 0), posx, 60 + 4 + y)
            AddMouse(New Rectangle(posx - 4, 60 + y, 35, 50), "READINESS", "Vital for offensive combat.", 0, -1)
            'avg xp
            trounds = game.HandyFunctionsObj.GetAverageXp(unr)
            If attackobs.x = 2 Then
                game.HandyFunctionsObj.RandomizeForUnit(unr, trounds)
                estLow = attackobs.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                estSpread = (1.0F - estLow) * 2.0F
                estFactor = (Rnd() * estSpread) + estLow
                trounds = Int(trounds * estFactor)
                If trounds < 0 Then trounds = 0
                If trounds > 100 Then trounds = 100
            End If
            rt = Str(trounds)
            If attackobs.x < 2 Then rt = "?"
            textSize = g.MeasureString(rt, game.BradatroFont8b)
            posy = CInt(x + 72 + 36 + skipx * 8 + (18 - textSize.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont8b, posy, 88 + yOff + y, Color.White, False)
            posx += skipx
            ' The varied experience sheet holds nine 32x44 frames. Frame 0 covers up to 10 and
            ' frame 1 covers 11–20. Above 20 the frame is 1+ceiling((xp-20)/5), capped at 8. For
            ' example, xp 33 gives 1+3=4, so the source x is 128.
            If game.Data.Product >= 6 And game.ICONEX1_VARIED > 0 Then

                If trounds <= 10 Then num = 0
                If trounds >= 11 And trounds <= 20 Then num = 1
                If trounds >= 21 Then
                    num = 1 + Val(Math.Ceiling((trounds - 20) / 5))
                End If
                If num < 0 Then num = 0
                If num > 8 Then num = 8
                Dim bmp5 As Bitmap = BitmapStore.GetBitmap(game.ICONEX1_VARIED, 0)
                iconRect = New Rectangle(32 * num, 0, 32, 44)
                DrawMod.DrawSimplePart2(g, bmp5, iconRect, New Rectangle(posx, 60 + 4 + y, 32, 44))
            Else
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONEX1, 0), posx, 60 + 4 + yOff + y)
            End If
            AddMouse(New Rectangle(posx - 4, 60 + y, 35, 50), "EXPERIENCE", "Improves combat stats.", 0, -1)
            'avg mor
            trounds = game.HandyFunctionsObj.GetAverageMor(unr)
            If attackobs.x = 2 Then
                game.HandyFunctionsObj.RandomizeForUnit(unr, trounds)
                estLow = attackobs.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                estSpread = (1.0F - estLow) * 2.0F
                estFactor = (Rnd() * estSpread) + estLow
                trounds = Int(trounds * estFactor)
                If trounds < 0 Then trounds = 0
                If trounds > 100 Then trounds = 100
            End If
            rt = Str(trounds)
            If attackobs.x < 2 Then rt = "?"
            textSize = g.MeasureString(rt, game.BradatroFont8b)
            posy = CInt(x + 72 + 36 + skipx * 9 + (18 - textSize.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont8b, posy, 88 + yOff + y, Color.White, False)
            posx += skipx
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONMO1, 0), posx, 60 + 4 + y)
            ' The morale tooltip adds the base morale from GetAverageBaseMor next to the shown
            ' average.
            AddMouse(New Rectangle(posx - 4, 60 + y, 35, 50), "MORALE", "High morale reduces chance on unit panicking." & vbCrLf & "Base morale is " & game.HandyFunctionsObj.GetAverageBaseMor(unr).ToString & ".", 0, -1)
            'avg entr
            trounds = game.HandyFunctionsObj.GetAverageEntrench(unr)
            ' Entrenchment uses the same noisy estimate but is clamped to 0–999, and its text is
            ' centred with 15 rather than 18.
            If attackobs.x = 2 Then
                game.HandyFunctionsObj.RandomizeForUnit(unr, trounds)
                estLow = attackobs.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                estSpread = (1.0F - estLow) * 2.0F
                estFactor = (Rnd() * estSpread) + estLow
                trounds = Int(trounds * estFactor)
                If trounds < 0 Then trounds = 0
                If trounds > 999 Then trounds = 999
            End If
            rt = Str(trounds)
            If attackobs.x < 2 Then rt = "?"
            textSize = g.MeasureString(rt, game.BradatroFont8b)
            posy = CInt(x + 72 + 36 + skipx * 10 + (15 - textSize.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont8b, posy, 88 + yOff + y, Color.White, False)
            posx += skipx
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONEN1, 0), posx, 60 + 4 + y)
            AddMouse(New Rectangle(posx - 4, 60 + y, 35, 50), "ENTRENCHMENT", "Improves defensive combat stats.", 0, -1)

            'unit engineer points
            trounds = 0
            ' Engineer points are the sum of positive EP over SFList entries 0 through SFCount
            ' inclusive.
            For i = 0 To game.Data.UnitObj(unr).SFCount
                num = game.Data.UnitObj(unr).SFList(i)
                If game.Data.SFObj(num).EP > 0 Then trounds += game.Data.SFObj(num).EP
            Next
            If attackobs.x = 2 Then
                game.HandyFunctionsObj.RandomizeForUnit(unr, 0)
                estLow = attackobs.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                estSpread = (1.0F - estLow) * 2.0F
                estFactor = (Rnd() * estSpread) + estLow
                trounds = Int(trounds * estFactor)
                If i < 0 Then i = 0
                If i > 999 Then i = 999
            End If
            rt = Str(trounds)
            i = 0
            ' EP is shown only at full visibility. The hidden "?" is drawn one pixel lower through
            ' i.
            If attackobs.x < 3 Then rt = "?" : i = 1
            textSize = g.MeasureString(rt, game.BradatroFont8b)
            posy = CInt(x + 72 + 36 + skipx * 11 + (15 - textSize.Width / 2))
            DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont8b, posy, 88 + yOff + y + i, Color.White, False)
            posx += skipx
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONEP, 0), posx, 60 + 4 + y)

            Dim epstring$ = "EP are needed to repair bridges."
            ' seenCost marks bridge EP costs already listed, so each distinct cost appears once in
            ' the tooltip. Indices 1 to 9998 are the only ones written.
            seenCost = New Integer(9999) {}
            For n = 0 To game.Data.RiverTypeCounter
                ' The cost is the river type's modifier times the first bridge's EP cost. For
                ' example, 1.5 x 20 gives 30 EP. Costs of 9999 or more are reported as never
                ' repairable, and costs of 0 or less are left out.
                num = CInt(game.Data.RiverTypeObj(n).BridgeCostModifier * game.Data.BridgeObj(0).EPCost)
                If num >= 9999 Then
                    epstring = epstring & vbCrLf & "Bridge over " & game.Data.RiverTypeObj(n).Name & " can never be repaired. No matter the EP available."
                ElseIf num > 0 Then
                    If seenCost(num) = 0 Then
                        seenCost(num) = 1
                        epstring = epstring & vbCrLf & "Bridge over " & game.Data.RiverTypeObj(n).Name & " can be repaired for " & num.ToString & " EP."
                    End If
                End If
            Next
            AddMouse(New Rectangle(posx - 4, 60 + y, 35, 50), "ENGINEER POINTS", epstring, 0, -1)

            'avg uncertainty roll
            If game.Data.UncertaintyOn = True And game.Data.UnitObj(unr).Regime = game.Data.Turn Then
                If game.Data.UnitObj(unr).uncertaintyRollsCount > 0 Then
                    ' The expected roll is the rounded mean of the recorded rolls. For example, 23
                    ' over 5 rolls gives 5. With no rolls it is 0, which is displayed as "?" with
                    ' a tooltip saying nothing is known yet.
                    num = CInt(game.Data.UnitObj(unr).uncertaintyRolls / game.Data.UnitObj(unr).uncertaintyRollsCount)
                Else
                    num = 0
                End If
                ' Its position reuses textSize from the EP text, so the box drifts slightly with
                ' that text's width. It is drawn as a thin dark bar over a 22x22 block with the
                ' average centred inside.
                posy = CInt(x + 72 + 36 + skipx * 12 + (18 - textSize.Width / 2))
                DrawMod.DrawBlock(g, posy, 62 + y - 3, 22, 4, 60, 60, 0, 255)
                DrawMod.DrawBlock(g, posy, 66 + y - 3, 22, 22, 120, 120, 60, 255)
                rt = num.ToString
                If num = 0 Then rt = "?"
                DrawMod.DrawTextColouredBradatroCenter(g, rt, game.BradatroFont3, posy + 12, 67 + y - 3, System.Drawing.Color.FromArgb(255, 255, 255, 255), False)

                rt = "During uncertainty roll will probably roll a " & num.ToString & "."
                If num = 0 Then rt = "Unit has not yet seen performance in combat and we have no clue at all of what it will probably roll."
                AddMouse(New Rectangle(posy, 62 + y, 22, 16 * 3), "AVERAGE UNCERTAINTY ROLL", rt & vbCrLf & "Based on " & game.Data.UnitObj(unr).uncertaintyRollsCount.ToString & " combat rolls.", 0, -1)
                rt = Str(game.Data.UnitObj(unr).uncertaintyRollsCount)
                If attackobs.x < 2 Then rt = "?"
                textSize = g.MeasureString(rt, game.BradatroFont8b)
                ' The roll count is centred under the box by shifting posy by 11 minus half the
                ' count's measured width.
                posy += (11 - textSize.Width / 2)
                DrawMod.DrawTextColouredBradatro(g, rt, game.BradatroFont8b, posy - 1, 88 + y, Color.LightGray, False)
                posx += skipx
            End If


        End If

    End Sub


End Class
