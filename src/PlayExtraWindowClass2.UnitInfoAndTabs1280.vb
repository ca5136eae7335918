' Draws the unit information panel and the two side tab strips of the play window, as part of a
' WindowClass subclass. DrawUnitInfo paints a 300x100 panel for unit unr: move type logo,
' historical icons, name, HQ line, unit picture and six stat columns. It registers hover and click
' regions with AddMouse next to each element it draws. A recon level decides how much is revealed:
' values may be shown exactly, randomly scaled or replaced by "?". DrawLeftTabs1280 and
' DrawMidTabs1280 stack text buttons through AddSubPart and keep the results in tab fields. They
' mark the button that matches currentView as checked and disable buttons whose content is not
' available.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass



    Public Sub DrawUnitInfo(ByVal g As Graphics, ByVal unr As Integer)
        With game
            ' When RuleVar(701) is positive and left/right click mode is on, DrawUnitInfo1280
            ' draws the whole panel instead and nothing below runs.
            If .Data.RuleVar(701) > 0 And .EditObj.useLeftRightClickMode = True Then Me.DrawUnitInfo1280(g, unr) : Exit Sub

            Dim size As New SizeF
            ' Horizontal offset that centres a 1024-wide layout in the window. With w = 1280, ww =
            ' 128, so the panel's left edge is at 148. Every x position below adds ww.
            Dim ww As Integer = CInt((w - 1024) / 2)

            Dim reconMinusHide As Coordinate
            ' reconMinusHide.x sets how much the panel reveals. Below 2, values show as "?". At
            ' exactly 2, readiness, experience, morale and entrenchment are fuzzed and the rest
            ' show "?". At 3 or more, everything is exact. Own units, round 0 and FOW off always
            ' get 3.
            If .Data.UnitObj(unr).Regime = .Data.Turn Or .Data.Round = 0 Or .Data.FOWOn = False Then
                reconMinusHide.x = 3
            Else
                ' Other units get their level from GetReconMinusHide. Its y part is used further
                ' down as the fuzz strength for the stat columns.
                reconMinusHide = .HandyFunctionsObj.GetReconMinusHide(unr, .Data.Turn, False)
            End If


            ' The background is drawn one pixel smaller than the frame so that the frame's border
            ' surrounds it.
            DrawMod.DrawBlockGradient2(g, ww + 20, 5, 300 - 1, 100 - 1, .BradatroCol1, .BradatroCol2)
            DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, ww + 20, 5, 300, 100, -1, -1)

            'move type logo
            Dim moveTypeLogo As Coordinate = .HandyFunctionsObj.GetMoveTypeLogo(unr, reconMinusHide, True)
            ' moveTypeLogo.x is a bitmap slot and .y is a subformation index. With both set the
            ' unit has a normal move type. With only x set it moves at supply dump speed. With x
            ' at -1 nothing is known and "?" is shown.
            If moveTypeLogo.x > -1 And moveTypeLogo.y > -1 Then
                Dim lowEnoughFuel As Boolean = False
                ' A fuel shortage is flagged when the unit passes CanUnitMoveFreeCheck with True
                ' but fails it with False. The logo then moves up from y 18 to y 10 to make room
                ' for the supplies symbol at y 30.
                If .HandyFunctionsObj.CanUnitMoveFreeCheck(unr, True) = True Then
                    If .HandyFunctionsObj.CanUnitMoveFreeCheck(unr, False) = False Then lowEnoughFuel = True
                End If
                If lowEnoughFuel = True Then
                    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(moveTypeLogo.x, 0), ww + 25, 10)
                    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(.SUPPLIESSYMBOL, 0), ww + 25, 30)
                Else
                    DrawMod.DrawSimple(g, BitmapStore.GetBitmap(moveTypeLogo.x, 0), ww + 25, 18)

                End If
                Dim s As String
                ' The subformation's own MoveType overrides its type's default when it is not -1.
                ' Either index picks the name from TempString.
                If .Data.SFObj(moveTypeLogo.y).MoveType > -1 Then
                    s = .Data.TempString(.Data.SFObj(moveTypeLogo.y).MoveType)
                Else
                    s = .Data.TempString(.Data.SFTypeObj(.Data.SFObj(moveTypeLogo.y).Type).MoveType)
                End If

                If lowEnoughFuel = True Then s &= vbNewLine & "Unit has not enough fuel available which causes movement problems."

                ' The hover region covers the whole logo square, whichever vertical position the
                ' logo was drawn at.
                Me.AddMouse(New Rectangle(ww + 25, 10, 37, 37), "MOVE TYPE", "This unit normally moves as movetype:" & vbNewLine & s, 0, -1)

            ElseIf moveTypeLogo.x > -1 Then
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(moveTypeLogo.x, 0), ww + 25, 18)
                Me.AddMouse(New Rectangle(ww + 25, 10, 37, 37), "SUPPLY DUMP MOVE TYPE", "This unit is overstacked with supply." & vbNewLine & "It moves with supplydump speed.", 0, -1)

            Else
                DrawMod.DrawTextColouredBradatro(g, "?", .BradatroFont8, ww + 42, 23, Color.White, False)
                Me.AddMouse(New Rectangle(ww + 25, 10, 37, 37), "MOVE TYPE UNKNOWN", "We got not enough recon on this unit" & vbNewLine & "and thus cannot determine its move type.", 0, -1)
            End If


            'historical icons here
            Dim totalHisWidth As Integer = 0

            If .Data.UnitObj(unr).Historical > -1 Then

                ' Walks the historical variables backwards, placing each icon left of the previous
                ' one, starting from ww + 320. Only types 0 to 99 whose flag string
                ' TempString(1400 + type) is "1" and that have a small picture are drawn. Each
                ' gets the tooltip TempString(1200 + type).
                For i As Integer = .Data.HistoricalUnitObj(.Data.UnitObj(unr).Historical).HisVarCount To 0 Step -1
                    Dim hisType As Integer = .Data.HistoricalUnitObj(.Data.UnitObj(unr).Historical).HisVarType(i)
                    If hisType >= 0 And hisType <= 99 Then
                        If .Data.TempString(1400 + hisType) = "1" Then
                            Dim sml As Integer = .Data.HistoricalUnitObj(.Data.UnitObj(unr).Historical).HisVarSmall(i)
                            If sml > -1 Then
                                Dim pieceWidth As Integer = BitmapStore.GetWidth(.Data.SmallPicNr(sml), 0)
                                Dim pieceHeight As Integer = BitmapStore.Getheight(.Data.SmallPicNr(sml), 0)

                                totalHisWidth += pieceWidth
                                ' Example: icons 20 and 30 pixels wide land at ww + 300 and ww +
                                ' 270, leaving totalHisWidth at 50.
                                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(.Data.SmallPicNr(sml), 0), ww + 70 + 250 - totalHisWidth, 10)
                                Me.AddMouse(New Rectangle(ww + 70 + 250 - totalHisWidth, 10, pieceWidth, pieceHeight), "", .Data.TempString(1200 + hisType), -1, -1)
                            End If
                        End If
                    End If
                Next i
            End If

            ' The cap keeps at least 110 pixels for the unit name, even if many icons overlap it.
            If totalHisWidth > 120 Then totalHisWidth = 120


            'unit name
            Dim s3 As String = .Data.UnitObj(unr).Name
            If reconMinusHide.x < 2 Then s3 = "?"
            s3 = UCase(s3)
            size = g.MeasureString(s3, .BradatroFont8b)
            Dim addThree As Integer = 0
            ' Trims the name one character at a time until it fits within 230 minus the icon
            ' width, then appends "..." once. With 50 pixels of icons the limit is 180.
            Do Until size.Width <= 230 - totalHisWidth
                addThree = 1
                s3 = Left(s3, Len(s3) - 1)
                size = g.MeasureString(s3, .BradatroFont8b)
            Loop
            If addThree = 1 Then s3 &= "..."
            DrawMod.DrawTextColouredBradatro(g, s3, .BradatroFont8b, ww + 70, 10, Color.White, False)

            ' Renaming is only offered for the player's own units that have a historical entry.
            ' Region id 40 carries the click.
            If .Data.Turn = .Data.UnitObj(unr).Regime Then
                If .Data.UnitObj(unr).Historical > -1 Then
                    'following is a clickable part
                    Me.AddMouse(New Rectangle(ww + 70, 10, size.Width, 15), "", "Click to change name of unit", 40, -1)
                End If
            End If

            'unit HQ
            If .Data.UnitObj(unr).HQ > -1 Then
                s3 = "HQ: " & .Data.UnitObj(.Data.UnitObj(unr).HQ).Name
                ' With low recon, both the HQ name and the "(has no HQ)" text are masked the same
                ' way, so the viewer cannot tell whether an HQ exists.
                If reconMinusHide.x < 2 Then s3 = "HQ: ?"
            Else
                s3 = "(has no HQ)"
                If reconMinusHide.x < 2 Then s3 = "HQ: ?"
            End If
            s3 = UCase(s3)
            DrawMod.DrawTextColouredBradatro(g, s3, .BradatroFont13, ww + 70, 30, Color.White, False)

            size = g.MeasureString(s3, .BradatroFont13)
            ' And binds tighter than Or, so this reads (has HQ and the selected unit's regime is
            ' allied or self) or round 0. In round 0 the jump region is therefore added even when
            ' the unit has no HQ.
            If .Data.UnitObj(unr).HQ > -1 And .HandyFunctionsObj.IsAlliedOrSelf(.Data.UnitObj(.EditObj.UnitSelected).Regime, .Data.Turn, False) = True Or .Data.Round = 0 Then
                Me.AddMouse(New Rectangle(ww + 70, 30, size.Width, 15), "HQ", "Click to jump to its map location.", 1, -1)
            End If


            .CustomBitmapObj.DrawUnit(unr, True, g, ww + 25, 57, True, -1, -1, -1, False, -1)
            If .Data.UnitObj(unr).IsHQ = True Then
                ' The colour click (id 5) is allowed for own HQs, or for any HQ before round 1.
                ' Every other case only gets an explanatory tooltip.
                If .Data.UnitObj(unr).IsHQ = True And (.Data.UnitObj(unr).Regime = .Data.Turn Or .Data.Round < 1) Then
                    Me.AddMouse(New Rectangle(ww + 25, 57, 38, 38), "HQ COLOR", "Click to change color of HQ", 5, -1)
                Else
                    Me.AddMouse(New Rectangle(ww + 25, 57, 38, 38), "HQ COLOR", "You can only change the color of your own HQ units.", -1, -1)
                End If
            Else
                Me.AddMouse(New Rectangle(ww + 25, 57, 38, 38), "", "You can only change the color of HQs.", -1, -1)
            End If

            ' Stat columns are 35 pixels wide, starting at ww + 72. x1 draws the dividers. x2 is
            ' advanced by 35 before each icon, so the first icon lands at ww + 76 and its hover
            ' rectangle at x2 - 4 lines up with the column edge.
            Dim x1 As Integer = 72
            Dim x2 As Integer = ww + 72 - 35 + 4
            DrawMod.DrawBlock(g, ww + x1, 50, 247, 2, .BradatroCol3.R, .BradatroCol3.G, .BradatroCol3.B, 255)
            ' Dividers fall at offsets 72, 107 and so on up to 282: seven lines bounding six
            ' columns.
            Do Until x1 >= 300
                DrawMod.DrawBlockGradient2(g, ww + x1, 51, 2, 50 + 1, .BradatroCol3, .BradatroCol2)
                x1 += 35
            Loop

            Dim s2 As String


            ' The reserve variant needs Product 6 or later, a positive reserve and full recon. It
            ' moves the lowest AP up to y 74 and writes "+reserve" beneath it in the smaller font.
            If .Data.Product >= 6 And .Data.UnitObj(unr).apReserve > 0 And reconMinusHide.x >= 3 Then
                s2 = Trim(Str(.HandyFunctionsObj.GetLowestAp(unr, False)))
                size = g.MeasureString(s2, .BradatroFont8b)
                ' Each value is centred on its column: column start plus 18, minus half the
                ' measured text width.
                x1 = ww + 72 + 0 + 18 - size.Width / 2
                DrawMod.DrawTextColouredBradatro(g, s2, .BradatroFont8b, x1, 74, Color.White, False)

                s2 = "+" & Trim(Str(.Data.UnitObj(unr).apReserve))
                size = g.MeasureString(s2, .BradatroFont13)
                x1 = ww + 72 + 0 + 18 - size.Width / 2
                DrawMod.DrawTextColouredBradatro(g, s2, .BradatroFont13, x1, 89, Color.White, False)

                x2 += 35
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(.ICONAP1, 0), x2, 54)
                Me.AddMouse(New Rectangle(x2 - 4, 50, 35, 50), "ACTION POINTS", "You have " & .Data.UnitObj(unr).apReserve.ToString & " AP Reserve points that can help with lowering AP costs for the first Hex moved.", 0, -1)
            Else

                s2 = Trim(Str(.HandyFunctionsObj.GetLowestAp(unr, False)))
                If reconMinusHide.x = 2 Then s2 = "?"
                If reconMinusHide.x < 2 Then s2 = "?"
                size = g.MeasureString(s2, .BradatroFont8b)
                x1 = ww + 72 + 0 + 18 - size.Width / 2
                DrawMod.DrawTextColouredBradatro(g, s2, .BradatroFont8b, x1, 78, Color.White, False)

                x2 += 35
                DrawMod.DrawSimple(g, BitmapStore.GetBitmap(.ICONAP1, 0), x2, 54)
                Me.AddMouse(New Rectangle(x2 - 4, 50, 35, 50), "ACTION POINTS", "Neccessary for movement and combat.", 0, -1)
            End If

            s2 = Trim(Str(.Data.UnitObj(unr).SupplyConsume))
            If reconMinusHide.x = 2 Then s2 = "?"
            If reconMinusHide.x < 2 Then s2 = "?"
            size = g.MeasureString(s2, .BradatroFont8b)
            x1 = ww + 72 + 35 + 18 - size.Width / 2
            DrawMod.DrawTextColouredBradatro(g, s2, .BradatroFont8b, x1, 78, Color.White, False)

            x2 += 35
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(.ICONSU1, 0), x2, 54)
            Me.AddMouse(New Rectangle(x2 - 4, 50, 35, 50), "SUPPLY CONSUMPTION", "Percentage of supply consumed for optimal functioning.", 0, -1)


            ' Integrity is current power points as a percentage of starting power, capped at 100;
            ' for example, 45 of 60 gives 75. Battlegroups count as 0 points. A start power of 0
            ' shows 100 instead of dividing by zero.
            Dim break As Integer = .HandyFunctionsObj.GetBreakPercent(unr)
            Dim sp As Integer = .HandyFunctionsObj.GetPowerPtsAbsolute(unr, False, True)
            If .HandyFunctionsObj.CheckIsBattlegroup(unr) = True Then sp = 0
            Dim brp As Integer = CInt(.Data.RuleVar(307))
            Dim strp As Integer = .HandyFunctionsObj.GetStartPower(unr)
            Dim brp2 As Integer = CInt(strp * (break / 100))
            If strp = 0 Then s2 = "100" Else s2 = CStr(Math.Min(100, CInt(sp / strp * 100)))
            If reconMinusHide.x = 2 Then s2 = "?"
            If reconMinusHide.x < 2 Then s2 = "?"
            size = g.MeasureString(s2, .BradatroFont8b)
            x1 = ww + 72 + 70 + 18 - size.Width / 2
            DrawMod.DrawTextColouredBradatro(g, s2, .BradatroFont8b, x1, 78, Color.White, False)

            x2 += 35
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(.ICONIN1, 0), x2, 54)
            ' The tooltip reports GetBreakPercent, the threshold below which the unit may break.
            Me.AddMouse(New Rectangle(x2 - 4, 50, 35, 50), "INTEGRITY", "If unit drops below " & Trim(Str(break)) & "%" & vbNewLine & "it can break.", 0, -1)


            Dim stat As Integer
            stat = .HandyFunctionsObj.GetAverageRdn(unr)
            If reconMinusHide.x = 2 Then
                .HandyFunctionsObj.RandomizeForUnit(unr, stat)

                ' cMin is recon y divided by the span RuleVar(56) - RuleVar(55). The factor is
                ' drawn uniformly from cMin up to 2 - cMin, centred on 1. With cMin 0.5, a
                ' readiness of 60 can show anywhere from 30 to 89; a larger y narrows the spread.
                ' RandomizeForUnit is called with the unit and the stat before Rnd draws.
                Dim cMin As Single = reconMinusHide.y / (.Data.RuleVar(56) - .Data.RuleVar(55))
                Dim cMinMaxRange As Single = (1 - cMin) * 2

                Dim cRangeBreakLimit As Single = Rnd() * (cMinMaxRange) + cMin

                stat = CInt(Int(stat * cRangeBreakLimit))

                If stat < 0 Then stat = 0
                ' The result is clamped to 0-100 because the factor can exceed 1.
                If stat > 100 Then stat = 100
            End If

            ' Str adds a leading space for non-negative numbers. The measured width includes that
            ' space, so the centring accounts for it.
            s2 = Str(stat)
            If reconMinusHide.x < 2 Then s2 = "?"
            size = g.MeasureString(s2, .BradatroFont8b)
            x1 = ww + 72 + 105 + 18 - size.Width / 2
            DrawMod.DrawTextColouredBradatro(g, s2, .BradatroFont8b, x1, 78, Color.White, False)

            x2 += 35
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(.ICONRD1, 0), x2, 54)
            Me.AddMouse(New Rectangle(x2 - 4, 50, 35, 50), "READINESS", "Vital for offensive combat.", 0, -1)

            stat = .HandyFunctionsObj.GetAverageXp(unr)
            If reconMinusHide.x = 2 Then
                .HandyFunctionsObj.RandomizeForUnit(unr, stat)

                Dim cMin As Single = reconMinusHide.y / (.Data.RuleVar(56) - .Data.RuleVar(55))
                Dim cMinMaxRange As Single = (1 - cMin) * 2

                Dim cRangeBreakLimit As Single = Rnd() * (cMinMaxRange) + cMin

                ' Same fuzz as for readiness, applied to experience.
                stat = CInt(Int(stat * cRangeBreakLimit))

                If stat < 0 Then stat = 0
                If stat > 100 Then stat = 100
            End If

            s2 = Str(stat)
            If reconMinusHide.x < 2 Then s2 = "?"
            size = g.MeasureString(s2, .BradatroFont8b)
            x1 = ww + 72 + 140 + 18 - size.Width / 2
            DrawMod.DrawTextColouredBradatro(g, s2, .BradatroFont8b, x1, 78, Color.White, False)

            x2 += 35
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(.ICONEX1, 0), x2, 54)
            Me.AddMouse(New Rectangle(x2 - 4, 50, 35, 50), "EXPERIENCE", "Improves combat stats.", 0, -1)


            stat = .HandyFunctionsObj.GetAverageMor(unr)
            If reconMinusHide.x = 2 Then
                .HandyFunctionsObj.RandomizeForUnit(unr, stat)

                Dim cMin As Single = reconMinusHide.y / (.Data.RuleVar(56) - .Data.RuleVar(55))
                Dim cMinMaxRange As Single = (1 - cMin) * 2

                Dim cRangeBreakLimit As Single = Rnd() * (cMinMaxRange) + cMin

                ' Same fuzz, applied to morale. The tooltip below quotes GetAverageBaseMor
                ' directly, without any recon masking.
                stat = CInt(Int(stat * cRangeBreakLimit))

                If stat < 0 Then stat = 0
                If stat > 100 Then stat = 100
            End If

            s2 = Str(stat)
            If reconMinusHide.x < 2 Then s2 = "?"
            size = g.MeasureString(s2, .BradatroFont8b)
            x1 = ww + 72 + 175 + 18 - size.Width / 2
            DrawMod.DrawTextColouredBradatro(g, s2, .BradatroFont8b, x1, 78, Color.White, False)

            x2 += 35
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(.ICONMO1, 0), x2, 54)
            Me.AddMouse(New Rectangle(x2 - 4, 50, 35, 50), "MORALE", "High morale reduces chance on unit panicking." & vbNewLine & "Base morale is " & .HandyFunctionsObj.GetAverageBaseMor(unr).ToString & ".", 0, -1)


            stat = .HandyFunctionsObj.GetAverageEntrench(unr)
            If reconMinusHide.x = 2 Then
                .HandyFunctionsObj.RandomizeForUnit(unr, stat)

                Dim cMin As Single = reconMinusHide.y / (.Data.RuleVar(56) - .Data.RuleVar(55))
                Dim cMinMaxRange As Single = (1 - cMin) * 2

                Dim cRangeBreakLimit As Single = Rnd() * (cMinMaxRange) + cMin

                stat = CInt(Int(stat * cRangeBreakLimit))

                If stat < 0 Then stat = 0
                ' Entrenchment is clamped at 999 rather than 100, which allows three-digit values.
                If stat > 999 Then stat = 999
            End If

            s2 = Str(stat)
            If reconMinusHide.x < 2 Then s2 = "?"
            size = g.MeasureString(s2, .BradatroFont8b)
            x1 = ww + 72 + 210 + 18 - size.Width / 2
            DrawMod.DrawTextColouredBradatro(g, s2, .BradatroFont8b, x1, 78, Color.White, False)

            x2 += 35
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(.ICONEN1, 0), x2, 54)
            Me.AddMouse(New Rectangle(x2 - 4, 50, 35, 50), "ENTRENCHMENT", "Improves defensive combat stats.", 0, -1)


        End With
    End Sub

    Public Sub DrawLeftTabs1280(ByVal g As Graphics, ByVal currentView As Integer)
        With Game

            Dim canSupply As Boolean = False
            ' The supply tab is enabled only when Product is above 5, RuleVar(461) is positive,
            ' and the selected hex's second location is a supply base or a supply source.
            If .Data.Product > 5 AndAlso .Data.RuleVar(461) > 0 Then
                If .Data.MapObj(0).HexObj(.SelectX, .SelectY).Location2 > -1 Then
                    If .Data.LocTypeObj(.Data.LocObj(.Data.MapObj(0).HexObj(.SelectX, .SelectY).Location2).Type).isSupplyBase = True Then canSupply = True
                    If .Data.LocTypeObj(.Data.LocObj(.Data.MapObj(0).HexObj(.SelectX, .SelectY).Location2).Type).isSupplySource = True Then canSupply = True
                End If
            End If

            Dim enabled As Boolean = True
            Dim checked As Boolean = False
            Dim w As Integer = CInt((Me.w - 1280) / 2)

            ' The tabs are placed at x 1, flush with the window's left edge, replacing the centred
            ' value computed above.
            w = 1

            If currentView = 0 Then checked = True
            If .EditObj.UnitSelected = -1 Then enabled = False
            ' The button takes a disabled flag, hence Not enabled, and AddSubPart's result is kept
            ' in leftTab1. Unit is view 0, Supply is 101 and Hex is 102. The buttons stack at y 2,
            ' 74 and 149.
            leftTab1 = AddSubPart(New TextButtonPartClass2(1, "Unit", 50, "Click to view Units", Me.BackBitmap, w, 2, Not enabled, checked, 74, 15, Nothing), w, 2, 50, 74, 1)


            checked = False
            enabled = True
            If currentView = 101 Then checked = True
            If canSupply = False Then enabled = False
            leftTab2 = AddSubPart(New TextButtonPartClass2(1, "Sup", 50, "Click to view Supply Base / Dump info", Me.BackBitmap, w, 74, Not enabled, checked, 75, 15, Nothing), w, 74, 50, 75, 1)
            checked = False
            enabled = True
            If currentView = 102 Then checked = True
            ' enabled is reset to True with no condition, so the Hex tab is always clickable.
            leftTab3 = AddSubPart(New TextButtonPartClass2(1, "Hex", 50, "Click to view Hex info", Me.BackBitmap, w, 149, Not enabled, checked, 75, 15, Nothing), w, 149, 50, 75, 1)

        End With
    End Sub

    Public Sub DrawMidTabs1280(ByVal g As Graphics, ByVal currentView As Integer)
        With Game

            '26-08-2014 - See: Class 1 - SetupForOrder(ByVal em As Integer)
            Dim CanHavePlayerInspiral As Boolean = False
            ' Combat setup is available only for order types 2 and 11 to 15.
            If (.EditObj.OrderType = 14) Then CanHavePlayerInspiral = True
            If (.EditObj.OrderType = 15) Then CanHavePlayerInspiral = True
            If (.EditObj.OrderType = 2) Then CanHavePlayerInspiral = True
            If (.EditObj.OrderType = 12) Then CanHavePlayerInspiral = True
            If (.EditObj.OrderType = 11) Then CanHavePlayerInspiral = True
            If (.EditObj.OrderType = 13) Then CanHavePlayerInspiral = True

            Dim hasOfficer As Boolean = False
            If .EditObj.UnitSelected > -1 Then
                Dim hisNr As Integer = .Data.UnitObj(.EditObj.UnitSelected).Historical
                ' An officer counts as present when the selected unit's historical entry has a
                ' commander name longer than one character.
                If hisNr > -1 AndAlso .Data.HistoricalUnitObj(hisNr).CommanderName.Length > 1 Then hasOfficer = True
            End If

            Dim enabled As Boolean = True
            Dim checked As Boolean = False
            Dim w As Integer = CInt((Me.w - 1280) / 2)
            ' The column sits 50 pixels in from the right edge (Me.w - 51 + 1), replacing the
            ' centred value.
            w = Me.w - 51
            w += 1

            checked = False
            enabled = True
            If currentView = 0 Then checked = True
            If .EditObj.UnitSelected = -1 Then enabled = False
            Dim s As String = "Trp"
            ' Adds a second line "[>8]" when SFCount + 1 + PassengerCounter exceeds 7; for
            ' example, SFCount 5 with 2 passengers gives 8.
            If Game.EditObj.UnitSelected > -1 AndAlso Game.Data.UnitObj(Game.EditObj.UnitSelected).SFCount + 1 + Game.Data.UnitObj(Game.EditObj.UnitSelected).PassengerCounter > 7 Then s &= vbNewLine & "[>8]"
            ' Four 56-pixel buttons stack at y 2, 56, 112 and 168, for views 0 to 3.
            midTab1 = AddSubPart(New TextButtonPartClass2(1, s, 50, "Click to view Troops", Me.BackBitmap, w, 2, Not enabled, checked, 56, 15, Nothing), w, 2, 50, 56, 1)
            checked = False
            enabled = True
            If currentView = 1 Then checked = True
            If .EditObj.UnitSelected = -1 Then enabled = False
            midTab2 = AddSubPart(New TextButtonPartClass2(1, "Det", 50, "Click to view Details", Me.BackBitmap, w, 56, Not enabled, checked, 56, 15, Nothing), w, 56, 50, 56, 1)
            checked = False

            enabled = True
            If currentView = 2 Then checked = True
            If CanHavePlayerInspiral = False Then enabled = False
            midTab3 = AddSubPart(New TextButtonPartClass2(1, "Com", 50, "Click to view Combat Setup", Me.BackBitmap, w, 112, Not enabled, checked, 56, 15, Nothing), w, 112, 50, 56, 1)
            checked = False

            enabled = True
            If currentView = 3 Then checked = True
            If hasOfficer = False Then enabled = False
            midTab4 = AddSubPart(New TextButtonPartClass2(1, "Off", 50, "Click to view Officer", Me.BackBitmap, w, 168, Not enabled, checked, 56, 15, Nothing), w, 168, 50, 56, 1)

        End With
    End Sub

End Class
