' Draws one unit counter in layers. First comes a background tile tinted by people, regime or
' historical colours, then an HQ colour strip and a unit symbol chosen from the unit's
' subformations or its historical record. Next it writes a designation or power number, and last
' it adds optional bars and outlines for stockpile, supply, strength, frontzone and selection.
' DrawUnit draws onto a caller's Graphics at (tx, ty), or onto the tmpbmp2 bitmap, which it clears
' and returns. Everything is read from game.Data and game.EditObj; the one shared value it
' changes, EditObj.HideUnit, is saved on entry and put back before returning. Passing OverruleHis
' skips the unit lookup and draws from a historical record and a regime instead.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports ICSharpCode.SharpZipLib.Zip

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Draws unit nr. toG with tx/ty draws onto a caller's surface instead of the internal bitmap,
    ''' and ShowAttacker enables the order and attack frames. OverruleHis, OverrulePower and
    ''' OverruleRegime replace the historical record, the power figure and the regime; -1 means no
    ''' override, and an OverrulePower of -9999 suppresses the numbers. FullRecon shows everything
    ''' regardless of fog, and ForceHideUnitMode temporarily replaces EditObj.HideUnit. Returns
    ''' tmpbmp2 when toG is Nothing, otherwise Nothing.
    ''' </summary>
    Public Function DrawUnit(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1, Optional ByVal FullRecon As Boolean = False, Optional ByVal ForceHideUnitMode As Integer = -1) As Bitmap


        ' When rule variable 492 is above 0 and Product is 6 or higher, DrawUnit_DC4 draws the
        ' whole counter and nothing below runs. On that path HideUnit is neither forced nor
        ' restored, and ForceHideUnitMode is not passed on.
        If (game.Data.RuleVar(492) > 0 And game.Data.Product >= 6) Then
            Return DrawUnit_DC4(nr, 0, forcehighlight, toG, tx, ty, ShowAttacker, FullRecon, OverruleHis, OverrulePower, OverruleRegime, -1, False)
        End If


        Dim i As Integer
        Dim unit As Integer
        Dim IsMovedThisTurn As Boolean
        Dim IsHighlighted As Boolean
        Dim RectangleUsed As Boolean

        Dim TempHis As Integer

        Dim MainLimit As Integer

        Dim Counter As Integer
        Dim Counter2 As Integer

        Dim LoadedCounter As Integer
        Dim ProcessedCounter As Integer

        Dim com As Integer
        Dim people As Integer
        Dim iRed As Integer
        Dim iGreen As Integer
        Dim iBlue As Integer

        Dim coulourtocount As Integer

        Dim dAlpha As Single
        Dim dRed As Single
        Dim dGreen As Single
        Dim dBlue As Single

        Dim tempc0 As Integer
        Dim tempc0b As Integer
        Dim tempc1 As Integer
        Dim tempc2 As Integer
        Dim tempc7 As Integer

        Dim SHIFTFILE As Integer

        Dim SHIFTCOL4 As Integer
        Dim SHIFTROW4 As Integer

        Dim backupstring As String

        Dim size As SizeF
        Dim i2 As Integer
        Dim cutoff As Integer
        Dim AlignRight As Boolean

        Dim mygrid As Integer

        Dim SFVal() As Integer

        Dim counterText As String
        Dim str9 As Integer
        Dim str8 As String

        Dim dblAlpha As Double
        Dim dblRed2 As Double
        Dim dblGreen2 As Double
        Dim dblBlue2 As Double

        Dim SubUnitFound As Boolean

        Dim iUnit2 As Integer
        Dim objMatrix As System.Drawing.Drawing2D.Matrix
        Dim cm As System.Drawing.Drawing2D.SmoothingMode
        Dim newpercentage As Integer
        Dim newcap As Integer
        Dim NEWWIDTH As Integer
        Dim oldpercentage As Integer
        Dim oldpercentage2 As Integer
        Dim coord As Integer
        Dim rec4 As Rectangle

        ' mygrid is the edge length used for the order and attack frames: the outer frame covers
        ' 37x37 from (tx, ty) and the black inner one 35x35, inset by one pixel.
        mygrid = 37


        ' x is the recon level that gates what is shown. Above 1 reveals the HQ strip, the symbol
        ' and the designation; exactly 2 makes GetPower use y; 3 or more enables the strength
        ' bars; 1 or below draws only a "?". It stays 0 on the override path, where OverruleHis
        ' alone opens the designation branch.
        Dim GetReconMinusHideRslt As Coordinate
        GetReconMinusHideRslt = New Coordinate

        Dim iUnit As Integer

        ' Saved so that the HideUnit changes made here, the forced mode and the downgrade from 2
        ' when historical symbols are off, are undone at the end.
        Dim hide1 As Integer
        hide1 = game.EditObj.HideUnit
        If ForceHideUnitMode > -1 Then
            game.EditObj.HideUnit = ForceHideUnitMode
        End If

        ' SFVal accumulates symbol weights, indexed first by symbol group and later by
        ' subformation type. It therefore gets at least 101 slots (0 to 100), or SFTypeCounter + 1
        ' slots when there are more types.
        ReDim SFVal(0)
        If game.Data.SFTypeCounter < 101 Then
            ReDim SFVal(100)
        Else
            ReDim SFVal(game.Data.SFTypeCounter)
        End If

        If game.Data.RuleVar(344) = 0 AndAlso game.EditObj.HideUnit = 2 Then
            'with historical OFF cannot look at the historical symbol
            game.EditObj.HideUnit = 1
        End If

        ' With a caller surface, the drawing lands on it at (tx, ty). Otherwise tmpbmp2 is first
        ' cleared to fully transparent, so nothing from the previous call remains on it.
        If Not IsNothing(toG) Then
            g2 = toG
        Else
            g2 = Graphics.FromImage(tmpbmp2)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If
        ' Without fog of war every unit counts as fully reconnoitred. This later forces recon
        ' level 3 and passes FullRecon to GetPower.
        If game.Data.FOWOn = False Then
            FullRecon = True
        End If
        If OverruleHis = -1 Then

            GetReconMinusHideRslt.x = 0
            GetReconMinusHideRslt.y = 0
            ' Only another regime's units in a started game under fog go through
            ' GetReconMinusHide; own units and round 0 get level 3. FullRecon then overrides any
            ' result to level 3 and resets y to 0.
            If game.Data.UnitObj(nr).Regime <> game.Data.Turn AndAlso game.Data.Round > 0 AndAlso game.Data.FOWOn Then
                GetReconMinusHideRslt = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn, False)
            Else
                GetReconMinusHideRslt.x = 3
            End If
            If FullRecon = True Then
                GetReconMinusHideRslt.x = 3
                GetReconMinusHideRslt.y = 0
            End If

            ' unit holds the HQ whose colours fill the strip on the counter's left: the unit
            ' itself when it is an HQ, otherwise its HQ. A value of -1, meaning no HQ, skips the
            ' strip. The variable is reused later for subformation types.
            If game.Data.UnitObj(nr).IsHQ = True Then
                unit = nr
            Else
                unit = game.Data.UnitObj(nr).HQ
            End If
            ' IsMovedThisTurn is True when the counter is drawn at full strength. Own placed units
            ' ask CanUnitMove2, own units off the map (X = -1) get False, and other regimes or
            ' round 0 get True. False later halves the symbol and text opacity.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If game.Data.UnitObj(nr).X > -1 Then
                    IsMovedThisTurn = game.HandyFunctionsObj.CanUnitMove2(nr)
                Else
                    IsMovedThisTurn = False
                End If
            Else
                IsMovedThisTurn = True
            End If

            IsHighlighted = False

            ' TempUnitList is created on demand so that CheckIfPresent below never runs on
            ' Nothing.
            If IsNothing(game.EditObj.TempUnitList) Then
                game.EditObj.TempUnitList = New UnitList
            End If

            ' For order types 2, 11, 12, 13, 14 and 15, a unit found in TempUnitList is marked for
            ' the white-and-black order frame, drawn only when ShowAttacker is set, instead of the
            ' highlighted background.
            If game.EditObj.OrderType = 2 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                IsHighlighted = False
                RectangleUsed = True
            End If
            If game.EditObj.OrderType = 12 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                IsHighlighted = False
                RectangleUsed = True
            End If
            If game.EditObj.OrderType = 11 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                IsHighlighted = False
                RectangleUsed = True
            End If
            If game.EditObj.OrderType = 13 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                IsHighlighted = False
                RectangleUsed = True
            End If
            If game.EditObj.OrderType = 14 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                IsHighlighted = False
                RectangleUsed = True
            End If
            If game.EditObj.OrderType = 15 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                IsHighlighted = False
                RectangleUsed = True
            End If
            ' For order types 9, 3, 19 and 33 the ordering unit gets the highlighted background,
            ' and for 9 and 19 the target does too. forcehighlight, a matching supply-layer HQ and
            ' TempUnitSelectable can each turn the highlight on as well.
            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = nr Then IsHighlighted = True
                If game.EditObj.OrderTarget = nr Then IsHighlighted = True
            End If
            If game.EditObj.OrderType = 3 Then
                If game.EditObj.OrderUnit = nr Then IsHighlighted = True
            End If
            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then IsHighlighted = True
                If game.EditObj.OrderTarget = nr Then IsHighlighted = True
            End If
            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = nr Then IsHighlighted = True
            End If
            If forcehighlight = True Then IsHighlighted = True


            If game.EditObj.LayerSupplyOn Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then
                    IsHighlighted = True
                End If
            End If

            If game.Data.UnitObj(nr).TempUnitSelectable Then IsHighlighted = True
            ' MainLimit first holds the regime index, with -1 mapped to 0 so the regime arrays can
            ' be indexed. The variable is reused later as a text x offset and as an outline alpha.
            MainLimit = game.Data.UnitObj(nr).Regime
            If MainLimit = -1 Then MainLimit = 0

            people = game.HandyFunctionsObj.GetUnitPeople(nr)

            ' coulourtocount is the regime whose colours, prebuilt counters and icon are used; a
            ' people RegCol of 0 or more replaces the unit's regime. Example: a regime-2 unit
            ' whose people have RegCol 5 is drawn with regime 5's counter, national icon and text
            ' colours.
            coulourtocount = MainLimit
            If game.Data.PeopleObj(people).RegCol > -1 Then
                coulourtocount = game.Data.PeopleObj(people).RegCol
            End If

            ' The prebuilt counter bitmaps are generated on first use for the colour regime and
            ' for any override regime, so the DrawSimple calls below have a bitmap to draw.
            If IsNothing(game.Data.RegimeObj(coulourtocount).TempCounter) Then
                game.Data.RegimeObj(coulourtocount).DoTempCounter()
            End If
            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounter) Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounter()
                End If
            End If

            ' A unit without a regime gets the plain default counter with no tint.
            If game.Data.UnitObj(nr).Regime = -1 Then

                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
            Else
                iRed = 0
                iGreen = 0
                iBlue = 0
                ' Historical colour offsets are added only when rule variable 344 is 1; otherwise
                ' they stay 0, which helps decide which background branch runs.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    iRed = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    iGreen = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    iBlue = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If

                ' Background priority: a people colour (Red above -1) tints the default counter.
                ' Failing that, non-zero historical offsets tint it with the regime colour.
                ' Otherwise the regime's prebuilt TempCounter, or TempCounterHigh when
                ' highlighted, is drawn as is.
                If game.Data.PeopleObj(people).Red > -1 Then
                    If IsHighlighted = False Then
                        ' dAlpha, dRed and dGreen carry the red, green and blue fractions here.
                        ' Each is (base + historical offset) / 256, clamped to 0..1 and passed as
                        ' -1 + fraction, so the values sent lie between -1 and 0. Example: people
                        ' Red 200 plus historical Red 100 gives 300/256, clamped to 1 and sent as
                        ' 0; people Red 64 alone gives 0.25, sent as -0.75.
                        dAlpha = (game.Data.PeopleObj(people).Red + iRed) / 256
                        dRed = (game.Data.PeopleObj(people).Green + iGreen) / 256
                        dGreen = (game.Data.PeopleObj(people).Blue + iBlue) / 256
                        If dAlpha > 1 Then dAlpha = 1
                        If dRed > 1 Then dRed = 1
                        If dGreen > 1 Then dGreen = 1
                        If 0 > dAlpha Then dAlpha = 0
                        If 0 > dRed Then dRed = 0
                        If 0 > dGreen Then dGreen = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + dAlpha, -1 + dRed, -1 + dGreen, 1)

                        If RectangleUsed = True AndAlso ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx, ty, mygrid, mygrid, 255, 255, 255, 255, 1)
                        End If
                        If RectangleUsed = True AndAlso ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, mygrid - 2, mygrid - 2, 0, 0, 0, 255, 1)
                        End If
                    Else ' yield +0.4
                        ' The highlighted variant adds 0.4 before dividing by 256, so each
                        ' fraction rises by 0.4/256, about 0.0016, before the same clamping and
                        ' shift.
                        dAlpha = (0.4 + game.Data.PeopleObj(people).Red + iRed) / 256
                        dRed = (0.4 + game.Data.PeopleObj(people).Green + iGreen) / 256
                        dGreen = (0.4 + game.Data.PeopleObj(people).Blue + iBlue) / 256
                        If dAlpha > 1 Then dAlpha = 1
                        If dRed > 1 Then dRed = 1
                        If dGreen > 1 Then dGreen = 1
                        If 0 > dAlpha Then dAlpha = 0
                        If 0 > dRed Then dRed = 0
                        If 0 > dGreen Then dGreen = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + dAlpha, -1 + dRed, -1 + dGreen, 1)

                        If RectangleUsed = True AndAlso ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx, ty, mygrid, mygrid, 255, 255, 255, 255, 1)
                        End If
                        If RectangleUsed = True AndAlso ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, mygrid - 2, mygrid - 2, 0, 0, 0, 255, 1)
                        End If
                    End If
                ElseIf iRed <> 0 Or iGreen <> 0 Or iBlue <> 0 Then
                    If IsHighlighted = False Then
                        ' Regime path: the regime's own Red, Green and Blue plus the historical
                        ' offsets, with the same divide by 256, clamp to 0..1 and -1 shift as the
                        ' people path.
                        dAlpha = (game.Data.RegimeObj(MainLimit).Red + iRed) / 256
                        dRed = (game.Data.RegimeObj(MainLimit).Green + iGreen) / 256
                        dGreen = (game.Data.RegimeObj(MainLimit).Blue + iBlue) / 256
                        If dAlpha > 1 Then dAlpha = 1
                        If dRed > 1 Then dRed = 1
                        If dGreen > 1 Then dGreen = 1
                        If 0 > dAlpha Then dAlpha = 0
                        If 0 > dRed Then dRed = 0
                        If 0 > dGreen Then dGreen = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + dAlpha, -1 + dRed, -1 + dGreen, 1)

                        If RectangleUsed = True AndAlso ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx, ty, mygrid, mygrid, 255, 255, 255, 255, 1)
                        End If
                        If RectangleUsed = True AndAlso ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, mygrid - 2, mygrid - 2, 0, 0, 0, 255, 1)
                        End If
                    Else  ' yield +0.4
                        dAlpha = (0.4 + game.Data.RegimeObj(MainLimit).Red + iRed) / 256
                        dRed = (0.4 + game.Data.RegimeObj(MainLimit).Green + iGreen) / 256
                        dGreen = (0.4 + game.Data.RegimeObj(MainLimit).Blue + iBlue) / 256
                        If dAlpha > 1 Then dAlpha = 1
                        If dRed > 1 Then dRed = 1
                        If dGreen > 1 Then dGreen = 1
                        If 0 > dAlpha Then dAlpha = 0
                        If 0 > dRed Then dRed = 0
                        If 0 > dGreen Then dGreen = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty, -1 + dAlpha, -1 + dRed, -1 + dGreen, 1)

                        If RectangleUsed = True AndAlso ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx, ty, mygrid, mygrid, 255, 255, 255, 255, 1)
                        End If
                        If RectangleUsed = True AndAlso ShowAttacker = True Then
                            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, mygrid - 2, mygrid - 2, 0, 0, 0, 255, 1)
                        End If
                    End If
                Else
                    If IsHighlighted = False Then
                        ' With no people colour and no historical offsets, the prebuilt counter of
                        ' coulourtocount is used, so a people RegCol still changes the look.
                        DrawMod.DrawSimple(g2, game.Data.RegimeObj(coulourtocount).TempCounter, tx, ty)

                        If RectangleUsed = True Then
                            If ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, mygrid, mygrid, 255, 255, 255, 255, 1)
                            If ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, mygrid - 2, mygrid - 2, 0, 0, 0, 255, 1)
                        End If
                    Else  ' yield +0.4
                        DrawMod.DrawSimple(g2, game.Data.RegimeObj(coulourtocount).TempCounterHigh, tx, ty)

                        If RectangleUsed = True Then
                            If ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, mygrid, mygrid, 255, 255, 255, 255, 1)
                            If ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, mygrid - 2, mygrid - 2, 0, 0, 0, 255, 1)
                        End If
                    End If
                End If


                ' Units flagged tempCanAttack get a yellow outer frame with a black inner one,
                ' unless the order frame was already drawn.
                If game.Data.UnitObj(nr).tempCanAttack = True And RectangleUsed = False Then
                    If ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, mygrid, mygrid, 255, 255, 0, 255, 1)
                    If ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, mygrid - 2, mygrid - 2, 0, 0, 0, 255, 1)
                End If

            End If
        ElseIf OverruleHis > -1 And OverruleRegime > -1 Then
            ' Override path: with rule variable 455 above 0, the historical record's TempRegime,
            ' when it is 0 or more, replaces the passed regime before that regime's prebuilt
            ' counter is drawn. When OverruleHis is set but OverruleRegime is -1, no background is
            ' drawn.
            If OverruleHis > -1 AndAlso game.Data.RuleVar(455) > 0 AndAlso game.Data.HistoricalUnitObj(OverruleHis).TempRegime > -1 Then
                OverruleRegime = game.Data.HistoricalUnitObj(OverruleHis).TempRegime
            End If

            If OverruleRegime > -1 AndAlso IsNothing(game.Data.RegimeObj(OverruleRegime).TempCounter) = True Then
                game.Data.RegimeObj(OverruleRegime).DoTempCounter()
            End If

            DrawMod.DrawSimple(g2, game.Data.RegimeObj(OverruleRegime).TempCounter, tx, ty)

        End If

        If OverruleHis = -1 Then

            tempc0 = 0
            If game.Data.UnitObj(nr).HQ = -1 And game.Data.UnitObj(nr).IsHQ = False Then
                tempc0 = 0
            End If

            ' The HQ strip needs recon above 1 and an HQ. The darker end of the gradient is each
            ' channel minus 66, floored at 0. Example: HQ colour (100, 50, 200) fades to (34, 0,
            ' 134).
            If GetReconMinusHideRslt.x > 1 AndAlso unit > -1 Then

                dRed = game.Data.UnitObj(unit).Red
                dGreen = game.Data.UnitObj(unit).Green
                dBlue = game.Data.UnitObj(unit).Blue

                dblRed2 = dRed - 66
                dblGreen2 = dGreen - 66
                dblBlue2 = dBlue - 66
                If 0 > dblRed2 Then dblRed2 = 0
                If 0 > dblGreen2 Then dblGreen2 = 0
                If 0 > dblBlue2 Then dblBlue2 = 0


                ' Minimalist counters get a flat block over the inner 35x35 area, at alpha 100 for
                ' own units or round 0 and at alpha 20 otherwise.
                If game.EditObj.PrefMinimalistCounter = True Then
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(unit).Regime Then
                        DrawMod.DrawBlock(g2, tx + 1, ty + 1, mygrid - 2, mygrid - 2, dRed, dGreen, dBlue, 100)
                    Else
                        DrawMod.DrawBlock(g2, tx + 1, ty + 1, mygrid - 2, mygrid - 2, dRed, dGreen, dBlue, 20)
                    End If
                Else
                    ' Full counters get a narrow vertical gradient along the left edge. With rule
                    ' variable 847 at 1 it is 8x35 at alpha 170; otherwise it is 7x33, at alpha
                    ' 255 for own units or round 0 and 128 for others.
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(unit).Regime Then
                        If game.Data.RuleVar(847) = 1 Then
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 8, 35, Color.FromArgb(170, dRed, dGreen, dBlue), Color.FromArgb(170, dblRed2, dblGreen2, dblBlue2))
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 7, 33, Color.FromArgb(255, dRed, dGreen, dBlue), Color.FromArgb(255, dblRed2, dblGreen2, dblBlue2))
                        End If
                    Else
                        If game.Data.RuleVar(847) = 1 Then
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 8, 35, Color.FromArgb(170, dRed, dGreen, dBlue), Color.FromArgb(170, dblRed2, dblGreen2, dblBlue2))
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 7, 33, Color.FromArgb(128, dRed, dGreen, dBlue), Color.FromArgb(128, dblRed2, dblGreen2, dblBlue2))
                        End If
                    End If
                End If
            End If

            If game.EditObj.PrefMinimalistCounter = False Then

                ' cutoff caps how many card icons are stacked: 5 normally, 1 when rule variable
                ' 909 is set.
                cutoff = 5
                If game.Data.RuleVar(909) > 0 Then cutoff = 1

                ' Own or allied historical HQs get one card icon per hand card (HandCardCounter +
                ' 1 of them), each 2 pixels lower than the last, starting at ty + 15. Example: 3
                ' cards with cutoff 5 are drawn at ty + 15, 17 and 19.
                If game.Data.UnitObj(nr).IsHQ AndAlso game.Data.UnitObj(nr).Historical > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) Then
                    TempHis = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).HandCardCounter + 1
                    If TempHis > 0 Then
                        For i = 1 To Math.Min(TempHis, cutoff)
                            DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.MINICARD, 0), tx, ty + 13 + 2 * i)
                        Next
                    End If
                End If

                ' With rule variable 909 set, each historical variable of that type prints its
                ' value vertically at tx - 3. The text is centred on ty + 32 by subtracting half
                ' its measured width.
                If game.Data.UnitObj(nr).IsHQ AndAlso game.Data.RuleVar(909) > 0 AndAlso game.Data.UnitObj(nr).Historical > -1 AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(nr).Regime, False) Then
                    TempHis = game.Data.UnitObj(nr).Historical
                    For i = 0 To game.Data.HistoricalUnitObj(TempHis).HisVarCount
                        If game.Data.HistoricalUnitObj(TempHis).HisVarType(i) = game.Data.RuleVar(909) Then
                            backupstring = Trim(Str(game.Data.HistoricalUnitObj(TempHis).HisVarValue(i)))
                            size = g2.MeasureString(backupstring, stdFont2)
                            DrawMod.DrawTextVertEasier(g2, backupstring, stdFont2, tx - 3, ty + 32 - size.Width / 2.0!)
                        End If
                    Next
                End If

                ' The national icon is moved one pixel right and down when its sprite is 8 pixels
                ' wide and rule variable 847 is 1; otherwise it is drawn at (tx, ty).
                If BitmapStore.GetWidth(game.Data.RegimeObj(coulourtocount).NationalIconSprite, 0) = 8 And game.Data.RuleVar(847) = 1 Then
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(coulourtocount).NationalIconSprite, 0), tx + 1, ty + 1)
                Else
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(coulourtocount).NationalIconSprite, 0), tx, ty)
                End If
            End If

            ' SHIFTFILE ends up as the chosen symbol source (first a symbol group, then a
            ' subformation type). SHIFTCOL4 holds its running best weight, and SHIFTROW4 holds the
            ' sprite drawn.
            SHIFTROW4 = -1
            SHIFTCOL4 = -1
            SHIFTFILE = -1
            ' Non-HQ units with recon above 1 pick their symbol in two passes over their
            ' subformations: the first finds the heaviest symbol group, the second the heaviest
            ' type inside that group.
            If GetReconMinusHideRslt.x > 1 Then
                If game.Data.UnitObj(nr).IsHQ = False Then
                    For i = 0 To game.Data.UnitObj(nr).SFCount
                        iUnit = game.Data.UnitObj(nr).SFList(i)
                        unit = game.Data.SFObj(iUnit).Type

                        Counter = game.Data.SFObj(iUnit).Qty

                        ' On a placed unit standing on a sea hex, subformations whose type is not
                        ' of theater 1 are left out of the first pass.
                        If game.Data.UnitObj(nr).X > -1 Then
                            If unit > -1 Then
                                If game.Data.SFTypeObj(unit).Theater = 1 Then
                                Else
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea = True Then
                                        unit = -1
                                    End If
                                End If
                            End If
                        End If


                        ' Each subformation adds SymbolWeight x Qty to its group's total. A group
                        ' takes the lead only when its running total strictly exceeds the best so
                        ' far, so on a tie the group that got there first keeps it. Example: group
                        ' 2 at 3 x 4 = 12 beats group 5 at 1 x 10 = 10. SHIFTCOL4 starts at -1, so
                        ' even a zero-weight group can be chosen.
                        If unit > -1 Then
                            tempc1 = game.Data.SFTypeObj(unit).SymbolGroup
                            tempc2 = game.Data.SFTypeObj(unit).SymbolWeight
                            If tempc1 > -1 Then
                                SFVal(tempc1) += tempc2 * Counter
                                If SFVal(tempc1) > SHIFTCOL4 Then
                                    SHIFTCOL4 = SFVal(tempc1)
                                    SHIFTFILE = tempc1
                                End If
                            End If
                        End If
                    Next
                    ' The second pass also runs for historical units in HideUnit mode 2 even
                    ' without a leading group. tempc7 keeps the winning group, and SFVal is zeroed
                    ' and reused per subformation type. SHIFTCOL4 now starts at 0, so a type needs
                    ' a positive total to be chosen.
                    If SHIFTFILE > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2) Then
                        tempc7 = SHIFTFILE
                        SHIFTFILE = -1
                        SHIFTCOL4 = 0
                        For tempc1 = 0 To game.Data.SFTypeCounter
                            SFVal(tempc1) = 0
                        Next

                        For i = 0 To game.Data.UnitObj(nr).SFCount
                            iUnit = game.Data.UnitObj(nr).SFList(i)
                            unit = game.Data.SFObj(iUnit).Type
                            Counter = game.Data.SFObj(iUnit).Qty
                            tempc1 = game.Data.SFTypeObj(unit).SymbolGroup
                            tempc2 = game.Data.SFTypeObj(unit).SymbolWeight

                            ' Only subformations of the winning group count here. Their weights
                            ' are summed per type, and the heaviest type becomes SHIFTFILE, again
                            ' with earlier leaders kept on ties.
                            If tempc1 = tempc7 And tempc7 > -1 Then
                                SFVal(unit) += tempc2 * Counter
                                If SFVal(unit) > SHIFTCOL4 Then
                                    SHIFTCOL4 = SFVal(unit)
                                    SHIFTFILE = unit
                                End If
                            End If
                        Next

                        ' A symbol is drawn when a type was chosen, for historical units in mode
                        ' 2, or whenever rule variable 344 is 0. iUnit starts as the chosen type's
                        ' SymbolSpriteID.
                        If SHIFTFILE > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2 Or game.Data.RuleVar(344) = 0) Then
                            iUnit = -1
                            If SHIFTFILE > -1 Then
                                iUnit = game.Data.SFTypeObj(SHIFTFILE).SymbolSpriteID
                            End If
                            iUnit2 = -1
                            ' An alternative sprite replaces it when the type's ExtraCode list
                            ' contains the regime's ExtraGraphicUse, or the people's when the
                            ' regime has none. The loop does not stop at a match, so the last
                            ' matching entry wins.
                            If MainLimit > -1 And SHIFTFILE > -1 Then
                                If game.Data.RegimeObj(MainLimit).ExtraGraphicUse > -1 Then
                                    For i2 = 0 To game.Data.SFTypeObj(SHIFTFILE).ExtraCounter
                                        If game.Data.SFTypeObj(SHIFTFILE).ExtraCode(i2) = game.Data.RegimeObj(MainLimit).ExtraGraphicUse Then
                                            iUnit = game.Data.SFTypeObj(SHIFTFILE).ExtraSymbolSpriteID(i2)
                                        End If
                                    Next
                                Else
                                    If game.Data.PeopleObj(people).ExtraGraphicUse > -1 Then
                                        For i2 = 0 To game.Data.SFTypeObj(SHIFTFILE).ExtraCounter
                                            If game.Data.SFTypeObj(SHIFTFILE).ExtraCode(i2) = game.Data.PeopleObj(people).ExtraGraphicUse Then
                                                iUnit = game.Data.SFTypeObj(SHIFTFILE).ExtraSymbolSpriteID(i2)
                                            End If
                                        Next
                                    End If
                                End If
                            End If

                            ' In HideUnit mode 2 with historical symbols on, the record's small
                            ' picture is used, or else its NATO entry when Counter lies between 1
                            ' and game.NATO's upper bound. A found symbol is drawn 8 pixels lower
                            ' and sets SubUnitFound, which later forces the colour factors to 1.
                            If game.EditObj.HideUnit = 2 AndAlso game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                    iUnit = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                                Else
                                    iUnit = -1
                                End If
                                If iUnit = -1 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                    iUnit = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                End If
                                If iUnit > -1 Then
                                    tempc0b = 8

                                    SubUnitFound = True
                                    ' A unit that stands for one sub-part of its historical record
                                    ' gets a second overlay sprite, iUnit2. It comes from that
                                    ' part's small designation picture, or failing that from its
                                    ' NATO designation.
                                    If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                            iUnit2 = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                                        Else
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                                iUnit2 = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            SHIFTROW4 = iUnit


                            MainLimit = game.Data.UnitObj(nr).Regime
                            ' Minimalist counters before Product 6 shift the symbol 3 pixels left.
                            If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then tempc0 -= 3
                            If MainLimit > -1 And SHIFTFILE > -1 Then


                                ' Colour factors are 1 for symbols flagged SymbolOverrule and for
                                ' found historical symbols. Otherwise each is the colour regime's
                                ' secondary colour / 255. Example: Red2 204 gives 0.8, sent as
                                ' -0.2.
                                If game.Data.SFTypeObj(SHIFTFILE).SymbolOverrule = True Then 'SYMBOLOR

                                    dRed = 1
                                    dGreen = 1
                                    dBlue = 1
                                Else
                                    dRed = game.Data.RegimeObj(coulourtocount).Red2 / 255
                                    dGreen = game.Data.RegimeObj(coulourtocount).Green2 / 255
                                    dBlue = game.Data.RegimeObj(coulourtocount).Blue2 / 255
                                End If
                                If SubUnitFound = True Then
                                    dRed = 1
                                    dGreen = 1
                                    dBlue = 1
                                End If

                                ' Mirrored regimes flip the main symbol horizontally, except for
                                ' historical symbols in mode 2. Because Translate prepends to the
                                ' scale, x maps to 45 - x on the own bitmap and to 2 x tx + 45 - x
                                ' on a caller surface. That mirrors about x = 22.5 or x = tx +
                                ' 22.5 respectively.
                                If game.Data.RegimeObj(MainLimit).Mirror = True And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                                    objMatrix = New System.Drawing.Drawing2D.Matrix

                                    objMatrix.Scale(-1, 1)

                                    If IsNothing(toG) Then
                                        objMatrix.Translate(-1 * 45, 0)
                                    Else
                                        objMatrix.Translate(-1 * (2 * tx + 45), 0)
                                    End If

                                    g2.Transform = objMatrix

                                    ' While mirrored, the x offset becomes 3 for minimalist
                                    ' counters before Product 6 and grows by 6 on Product 7; both
                                    ' offsets apply in the flipped space.
                                    If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then tempc0 = 3
                                    If game.Data.Product = 7 Then tempc0 += 6
                                End If

                                ' With rule variable 847 at 1, historical symbols in mode 2 lose
                                ' their 8-pixel drop.
                                If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1 Then
                                    tempc0b -= 8
                                End If


                                ' There are three looks. Non-minimalist own units that moved or
                                ' attacked get their colour factors divided by 1.2. Units that can
                                ' still move, and minimalist counters, get the full factors, drawn
                                ' plainly when all are 1. Units that can no longer move get halved
                                ' factors at opacity 0.5. Example: factor 0.8 becomes about 0.67,
                                ' sent as -0.33.
                                If IsMovedThisTurn = True Or game.EditObj.PrefMinimalistCounter = True Then
                                    If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        If iUnit > 0 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(iUnit, 0), tempc0 + tx, ty + tempc0b, -1 + dRed / 1.2, -1 + dGreen / 1.2, -1 + dBlue / 1.2, 1)
                                        End If
                                        ' The transform is reset right after the main symbol, so
                                        ' the sub-part overlay and everything drawn later is not
                                        ' mirrored. The reset happens even when no main sprite was
                                        ' drawn.
                                        g2.ResetTransform()
                                        If iUnit2 > 0 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(iUnit2, 0), tempc0 + tx, ty + tempc0b, -1 + dRed / 1.2, -1 + dGreen / 1.2, -1 + dBlue / 1.2, 1)
                                        End If
                                    Else
                                        If dRed = 1 And dGreen = 1 And dBlue = 1 Then
                                            If iUnit > 0 Then
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(iUnit, 0), tempc0 + tx, ty + tempc0b)
                                            End If
                                            g2.ResetTransform()
                                            If iUnit2 > 0 Then
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(iUnit2, 0), tempc0 + tx, ty + tempc0b)
                                            End If
                                        Else
                                            If iUnit > 0 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(iUnit, 0), tempc0 + tx, ty + tempc0b, -1 + dRed, -1 + dGreen, -1 + dBlue, 1)
                                            End If
                                            g2.ResetTransform()
                                            If iUnit2 > 0 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(iUnit2, 0), tempc0 + tx, ty + tempc0b, -1 + dRed, -1 + dGreen, -1 + dBlue, 1)
                                            End If
                                        End If
                                    End If
                                Else
                                    If iUnit > 0 Then
                                        DrawMod.Draw(g2, BitmapStore.GetBitmap(iUnit, 0), tempc0 + tx, ty + tempc0b, -1 + dRed / 2, -1 + dGreen / 2, -1 + dBlue / 2, 0.5)
                                    End If
                                    g2.ResetTransform()
                                    If iUnit2 > 0 Then
                                        DrawMod.Draw(g2, BitmapStore.GetBitmap(iUnit2, 0), tempc0 + tx, ty + tempc0b, -1 + dRed / 2, -1 + dGreen / 2, -1 + dBlue / 2, 0.5)
                                    End If
                                End If

                            Else
                                ' Without a regime or a chosen type, as with historical mode 2 or
                                ' historical symbols off, the symbol and overlay are drawn
                                ' untinted.
                                If game.Data.RuleVar(847) = 1 And game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1 Then tempc0b -= 8
                                If iUnit > 0 Then
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(iUnit, 0), tempc0 + tx, ty + tempc0b)
                                End If
                                g2.ResetTransform()
                                If iUnit2 > 0 Then
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(iUnit2, 0), tempc0 + tx, ty + tempc0b)
                                End If
                            End If

                        End If
                    End If
                Else
                    ' HQ counters: the 8-pixel drop set for historical mode is cleared again for
                    ' every HQ, so the HQ sprite sits at ty.
                    If game.EditObj.HideUnit = 2 AndAlso game.Data.UnitObj(nr).Historical > -1 AndAlso game.Data.RuleVar(344) = 1 Then
                        tempc0b = 8
                    End If

                    If game.Data.UnitObj(nr).IsHQ Then
                        tempc0b = 0

                    End If

                    SHIFTFILE = -1

                    MainLimit = game.Data.UnitObj(nr).Regime

                    If MainLimit > -1 Then

                        ' The HQ sprite is the colour regime's HQSpriteNr, replaced by the
                        ' historical small picture or, when Counter is above 0, by the NATO entry.
                        ' It is tinted with the secondary colour / 256 unless HQSpriteOverrule is
                        ' set, and it uses the same moved (divide by 1.2), full and 0.5-opacity
                        ' looks.
                        iUnit = game.Data.RegimeObj(coulourtocount).HQSpriteNr
                        If game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                iUnit = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                            Else
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                    iUnit = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                End If
                            End If
                        End If
                        If game.Data.RegimeObj(coulourtocount).HQSpriteOverrule = False Then

                            dRed = game.Data.RegimeObj(coulourtocount).Red2 / 256
                            dGreen = game.Data.RegimeObj(coulourtocount).Green2 / 256
                            dBlue = game.Data.RegimeObj(coulourtocount).Blue2 / 256
                        Else
                            dRed = 1
                            dGreen = 1
                            dBlue = 1
                        End If


                        If game.EditObj.PrefMinimalistCounter = True And OverruleHis = -1 AndAlso game.Data.Product < 6 Then
                            tempc0 -= 3
                        End If

                        If IsMovedThisTurn = True Or game.EditObj.PrefMinimalistCounter = True Then
                            If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) And game.EditObj.PrefMinimalistCounter = False Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(iUnit, 0), tempc0 + tx, ty + tempc0b, -1 + dRed / 1.2, -1 + dGreen / 1.2, -1 + dBlue / 1.2, 1)
                            Else
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(iUnit, 0), tempc0 + tx, ty + tempc0b, -1 + dRed, -1 + dGreen, -1 + dBlue, 1)
                            End If
                        Else
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(iUnit, 0), tempc0 + tx, ty + tempc0b, -1 + dRed, -1 + dGreen, -1 + dBlue, 0.5)
                        End If

                    End If
                End If
            End If
        ElseIf OverruleHis > -1 And OverrulePower <> -9999 And game.Data.RuleVar(344) = 1 AndAlso OverruleHis <= game.Data.HistoricalUnitObj.GetUpperBound(0) Then
            ' Override symbol: historical types below 5 use the small picture or the NATO entry.
            ' Types 5 and up use the small picture or the regime's HQ sprite, with HQ-style
            ' tinting.
            If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                If game.Data.HistoricalUnitObj(OverruleHis).SmallGfx > -1 Then
                    iUnit = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(OverruleHis).SmallGfx)
                Else
                    If game.Data.HistoricalUnitObj(OverruleHis).Counter > -1 Then
                        iUnit = game.NATO(game.Data.HistoricalUnitObj(OverruleHis).Counter)
                    End If
                End If

                If game.Data.SFTypeObj(SHIFTFILE).SymbolOverrule = True Then 'SYMBOLOR
                    dRed = 1
                    dGreen = 1
                    dBlue = 1
                Else
                    dRed = game.Data.RegimeObj(OverruleRegime).Red2 / 255
                    dGreen = game.Data.RegimeObj(OverruleRegime).Green2 / 255
                    dBlue = game.Data.RegimeObj(OverruleRegime).Blue2 / 255
                End If
            Else
                If game.Data.HistoricalUnitObj(OverruleHis).SmallGfx > -1 Then
                    iUnit = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(OverruleHis).SmallGfx)
                Else
                    iUnit = game.Data.RegimeObj(OverruleRegime).HQSpriteNr
                End If

                If game.Data.RegimeObj(OverruleRegime).HQSpriteOverrule = False Then

                    dRed = game.Data.RegimeObj(OverruleRegime).Red2 / 256
                    dGreen = game.Data.RegimeObj(OverruleRegime).Green2 / 256
                    dBlue = game.Data.RegimeObj(OverruleRegime).Blue2 / 256
                Else
                    dRed = 1
                    dGreen = 1
                    dBlue = 1
                End If
            End If

            cutoff = -1
            ' Override symbols drop 8 pixels unless rule variable 847 is 1.
            tempc0b = 8
            If game.Data.RuleVar(847) = 1 And OverruleHis > -1 Then
                tempc0b -= 8
            End If

            If game.EditObj.PrefMinimalistCounter = True And OverruleHis = -1 AndAlso game.Data.Product < 6 Then
                tempc0 -= 3
            End If


            If dRed = 1 And dGreen = 1 And dBlue = 1 Then
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(iUnit, 0), tempc0 + tx, ty + tempc0b)
                g2.ResetTransform()
                If cutoff > -1 Then
                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(cutoff, 0), tempc0 + tx, ty + tempc0b)
                End If
            Else
                DrawMod.Draw(g2, BitmapStore.GetBitmap(iUnit, 0), tempc0 + tx, ty + tempc0b, -1 + dRed, -1 + dGreen, -1 + dBlue, 1)
                g2.ResetTransform()
                If cutoff > -1 Then
                    DrawMod.Draw(g2, BitmapStore.GetBitmap(cutoff, 0), tempc0 + tx, ty + tempc0b, -1 + dRed, -1 + dGreen, -1 + dBlue, 1)
                End If
            End If
        Else
            tempc0b = 0
            ' Without an override symbol, the unit's own regime is used when none was passed, and
            ' the transform is reset.
            If OverruleRegime = -1 Then OverruleRegime = game.Data.UnitObj(nr).Regime

            iUnit = game.Data.RegimeObj(OverruleRegime).HQSpriteNr
            If game.Data.RegimeObj(OverruleRegime).HQSpriteOverrule = False Then
                dRed = game.Data.RegimeObj(OverruleRegime).Red2 / 256
                dGreen = game.Data.RegimeObj(OverruleRegime).Green2 / 256
                dBlue = game.Data.RegimeObj(OverruleRegime).Blue2 / 256
            Else
                dRed = 1
                dGreen = 1
                dBlue = 1
            End If
            g2.ResetTransform()
        End If

        If OverruleHis = -1 Then
            MainLimit = game.Data.UnitObj(nr).Regime
            ' iRed, iGreen and iBlue take the colour regime's secondary colour for all designation
            ' and power text drawn below.
            iRed = game.Data.RegimeObj(coulourtocount).Red2
            iGreen = game.Data.RegimeObj(coulourtocount).Green2
            iBlue = game.Data.RegimeObj(coulourtocount).Blue2
            dAlpha = 0
            dRed = 0
            dGreen = 0

            If iRed < 128 And iGreen < 128 And iBlue < 128 Then
                dAlpha = 255
                dRed = 255
                dGreen = 255
            End If
            ' At recon level 2, power is fetched with recon y; otherwise it is fetched with
            ' FullRecon. Rule variable 847 switches the last argument.
            If GetReconMinusHideRslt.x = 2 Then
                If game.Data.RuleVar(847) = 1 Then
                    Counter = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, GetReconMinusHideRslt.y, False, True)
                Else
                    Counter = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, GetReconMinusHideRslt.y, False, False)
                End If
            Else
                If game.Data.RuleVar(847) = 1 Then
                    Counter = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
                Else
                    Counter = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
                End If
            End If
        End If
        ' Counter is capped at 999, and OverrulePower bypasses the cap. -9999 is kept as a marker
        ' that suppresses the designation and the vertical power text. On the override path
        ' without OverrulePower, Counter stays 0.
        If Counter > 999 Then Counter = 999
        If OverrulePower > -1 Then Counter = OverrulePower
        If OverrulePower = -9999 Then Counter = -9999

        ' LoadedCounter keeps the power figure because Counter is reused below for the stockpile
        ' and supply percentages; the strength bars read LoadedCounter.
        LoadedCounter = Counter
        If OverruleHis > -1 Then
            iRed = game.Data.RegimeObj(OverruleRegime).Red2
            iGreen = game.Data.RegimeObj(OverruleRegime).Green2
            iBlue = game.Data.RegimeObj(OverruleRegime).Blue2
        End If

        ' MainLimit now becomes the x offset of the designation text, defaulting to 8.
        MainLimit = 8
        backupstring = ""
        If GetReconMinusHideRslt.x > 1 Or OverruleHis > -1 Then
            If OverruleHis = -1 Then
                com = game.Data.UnitObj(nr).Historical
            Else
                com = OverruleHis
            End If
            ' Designation text appears only for historical units in HideUnit mode 2, or on the
            ' override path. It also needs a record within the array and a power other than -9999.
            If (game.EditObj.HideUnit = 2 And com > -1) Or OverruleHis > -1 Then
                If com > -1 And Counter <> -9999 AndAlso com <= game.Data.HistoricalUnitObj.GetUpperBound(0) Then
                    counterText = game.Data.HistoricalUnitObj(com).CounterString

                    ' The first letter is upper-cased. A designation counts as a plain number when
                    ' Str(Val(text)), trimmed, equals the trimmed text. "12" passes, while "12th"
                    ' (Val 12) and "012" (which gives "12") take the text path.
                    counterText = UCase(Left(counterText, 1)) + Mid(counterText, 2)
                    str8 = Str(Val(counterText))

                    If Trim(counterText) = Trim(str8) Then
                        counterText = Trim(counterText)


                        str9 = Val(counterText)
                        cutoff = 0
                        str8 = ""

                        ' The ordinal suffix follows the last digit, with 11, 12 and 13 (mod 100)
                        ' taking "th": 21 gives "st", 3 gives "rd", 112 gives "th". Adding 10 and
                        ' 100 first lifts small negatives, so -1 becomes 9 and gets "th".
                        If (str9 + 10) Mod 10 = 1 And (str9 + 100) Mod 100 <> 11 Then
                            str8 += "st"
                        ElseIf (str9 + 10) Mod 10 = 2 And (str9 + 100) Mod 100 <> 12 Then
                            str8 += "nd"
                        ElseIf (str9 + 10) Mod 10 = 3 And (str9 + 100) Mod 100 <> 13 Then
                            str8 += "rd"
                        Else
                            str8 += "th"
                        End If

                        ' str9 ends as the combined width of the number in stdFont1 and the suffix
                        ' in stdFont2. One pixel per character is taken off unless
                        ' DrawMod.TGame.IsWin10; cutoff keeps the suffix width.
                        size = g2.MeasureString(str8, stdFont2)
                        str9 = CInt(size.Width)
                        cutoff = str9

                        size = g2.MeasureString(counterText, stdFont1)
                        str9 = CInt(str9 + size.Width)
                        If DrawMod.TGame.IsWin10 = False Then
                            str9 -= counterText.Length
                        End If

                        ' The number and suffix are centred in a 33-pixel span starting at 7, and
                        ' CInt rounds halves to even. Example: width 25 gives 7 + 4 = 11, and
                        ' width 24 gives 7 + CInt(4.5) = 11 as well.
                        MainLimit = 7 + CInt((33 - str9) / 2)

                        If game.EditObj.PrefMinimalistCounter = True AndAlso game.Data.Product < 6 Then MainLimit -= 4

                        ' Non-HQ units, or override records of type below 5, print the number at
                        ' the top; HQs print it 22 pixels lower.
                        If OverruleHis > -1 Then
                            If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                                tempc1 = 1
                            Else
                                tempc1 = 0
                            End If
                        Else
                            If game.Data.UnitObj(nr).IsHQ = False Then
                                tempc1 = 1
                            Else
                                tempc1 = 0
                            End If
                        End If
                        If tempc1 = 1 Then
                            ' Text looks: full alpha, with channels divided by 1.2 for
                            ' non-minimalist own units that moved or attacked, and alpha 128 for
                            ' units that can no longer move. Example: a channel of 240 becomes
                            ' 200.
                            If IsMovedThisTurn = True Or OverruleHis > -1 Or game.EditObj.PrefMinimalistCounter = True Then
                                If nr > -1 Then
                                    If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + MainLimit, ty, Color.FromArgb(255, iRed / 1.2, iGreen / 1.2, iBlue / 1.2), False)  'iRed/iGreen/iBlue are the regime colours
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + MainLimit, ty, Color.FromArgb(255, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + MainLimit, ty, Color.FromArgb(255, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + MainLimit, ty, Color.FromArgb(128, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                            End If
                            ' The suffix starts where the number ends: MainLimit plus the combined
                            ' width minus the suffix width, minus 2 more pixels.
                            MainLimit = MainLimit + str9 - cutoff - 2
                            If game.EditObj.PrefMinimalistCounter = True Or IsMovedThisTurn = True Or OverruleHis > -1 Then
                                If nr > -1 Then
                                    If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str8), stdFont2, tx + MainLimit, ty, Color.FromArgb(255, iRed / 1.2, iGreen / 1.2, iBlue / 1.2), False)  'iRed/iGreen/iBlue are the regime colours
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str8), stdFont2, tx + MainLimit, ty, Color.FromArgb(255, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str8), stdFont2, tx + MainLimit, ty, Color.FromArgb(255, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str8), stdFont2, tx + MainLimit, ty, Color.FromArgb(128, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                            End If

                        Else
                            If (game.EditObj.PrefMinimalistCounter = True Or IsMovedThisTurn = True Or OverruleHis > -1) And nr > -1 Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + MainLimit, ty + 22, Color.FromArgb(255, iRed / 1.2, iGreen / 1.2, iBlue / 1.2), False)  'iRed/iGreen/iBlue are the regime colours
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + MainLimit, ty + 22, Color.FromArgb(255, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + MainLimit, ty + 22, Color.FromArgb(128, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                            End If
                            MainLimit = MainLimit + str9 - cutoff - 2
                            If (game.EditObj.PrefMinimalistCounter = True Or IsMovedThisTurn = True Or OverruleHis > -1) And nr > -1 Then
                                If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str8), stdFont2, tx + MainLimit, ty + 22, Color.FromArgb(255, iRed / 1.2, iGreen / 1.2, iBlue / 1.2), False)  'iRed/iGreen/iBlue are the regime colours
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str8), stdFont2, tx + MainLimit, ty + 22, Color.FromArgb(255, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(str8), stdFont2, tx + MainLimit, ty + 22, Color.FromArgb(128, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                            End If

                        End If
                    Else
                        If OverruleHis > -1 Then
                            If game.Data.HistoricalUnitObj(OverruleHis).Type < 5 Then
                                tempc1 = 1
                            Else
                                tempc1 = 0
                            End If
                        Else
                            If game.Data.UnitObj(nr).IsHQ = False Then
                                tempc1 = 1
                            Else
                                tempc1 = 0
                            End If
                        End If
                        ' Non-numeric designations on non-HQs are centred within 32 pixels from 6
                        ' using stdFont2 and drawn at ty + 2; minimalist counters move them 3
                        ' left. Because ty itself is changed for minimalist counters, everything
                        ' drawn later on this counter shifts too.
                        If tempc1 = 1 Then
                            size = g2.MeasureString(counterText, stdFont1)
                            cutoff = size.Width

                            MainLimit += CInt((30 - cutoff) / 2)

                            If game.EditObj.PrefMinimalistCounter = True Then
                                ty += 1
                            End If

                            size = g2.MeasureString(counterText, stdFont2)
                            cutoff = size.Width
                            MainLimit = 6 + CInt((32 - cutoff) / 2)

                            If game.EditObj.PrefMinimalistCounter = True Then
                                MainLimit -= 3
                            End If

                            If game.EditObj.PrefMinimalistCounter = True Or IsMovedThisTurn = True Or OverruleHis > -1 Then
                                If nr > -1 Then
                                    If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont2, tx + MainLimit, ty + 2, Color.FromArgb(255, iRed / 1.2, iGreen / 1.2, iBlue / 1.2), False)  'iRed/iGreen/iBlue are the regime colours
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont2, tx + MainLimit, ty + 2, Color.FromArgb(255, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont2, tx + MainLimit, ty + 2, Color.FromArgb(255, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                                End If
                            Else
                                DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont2, tx + MainLimit, ty + 2, Color.FromArgb(128, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                            End If
                        Else
                            ' HQ text is shortened one character at a time until it fits in 30
                            ' pixels, moving MainLimit one pixel left per removal, then centred
                            ' within 32 pixels and drawn at ty + 22. Shortened text is remeasured
                            ' and drawn in stdFont2, unshortened text in stdFont1. The minimalist
                            ' ty -= 1 also carries into later drawing.
                            counterText = Left(counterText, Len(counterText))
                            AlignRight = False
                            size = g2.MeasureString(counterText, stdFont1)
                            cutoff = size.Width

                            Do Until cutoff <= 30
                                counterText = Left(counterText, Len(counterText) - 1)
                                size = g2.MeasureString(counterText, stdFont2)
                                cutoff = size.Width
                                AlignRight = True
                                MainLimit -= 1
                            Loop

                            MainLimit += CInt((32 - cutoff) / 2)

                            If game.EditObj.PrefMinimalistCounter = True Then
                                ty -= 1
                            End If

                            If game.EditObj.PrefMinimalistCounter = True Then
                                MainLimit -= 3
                            End If

                            If AlignRight = False Then
                                If game.EditObj.PrefMinimalistCounter = True Or IsMovedThisTurn = True Or OverruleHis > -1 Then
                                    If nr > -1 Then
                                        If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + MainLimit, ty + 16 + 6, Color.FromArgb(255, iRed / 1.2, iGreen / 1.2, iBlue / 1.2), False)  'iRed/iGreen/iBlue are the regime colours
                                        Else
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + MainLimit, ty + 16 + 6, Color.FromArgb(255, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                                        End If
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + MainLimit, ty + 16 + 6, Color.FromArgb(255, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont1, tx + MainLimit, ty + 16 + 6, Color.FromArgb(128, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                                End If
                            Else
                                If game.EditObj.PrefMinimalistCounter = True Or IsMovedThisTurn = True Or OverruleHis > -1 Then
                                    If nr > -1 Then
                                        If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont2, tx + MainLimit, ty + 16 + 6, Color.FromArgb(255, iRed / 1.2, iGreen / 1.2, iBlue / 1.2), False)  'iRed/iGreen/iBlue are the regime colours
                                        Else
                                            DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont2, tx + MainLimit, ty + 16 + 6, Color.FromArgb(255, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                                        End If
                                    Else
                                        DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont2, tx + MainLimit, ty + 16 + 6, Color.FromArgb(255, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                                    End If
                                Else
                                    DrawMod.DrawTextColouredBradatroCounter(g2, Trim(counterText), stdFont2, tx + MainLimit, ty + 16 + 6, Color.FromArgb(128, iRed, iGreen, iBlue), False)  'iRed/iGreen/iBlue are the regime colours
                                End If
                            End If
                        End If
                    End If
                End If

                If OverruleHis = -1 Then

                    If game.EditObj.PrefMinimalistCounter = False AndAlso game.Data.UnitObj(nr).IsHQ = False And GetReconMinusHideRslt.x >= 3 Then
                        size = g2.MeasureString(Trim(Str(Counter)), stdFont2)
                        MainLimit = CInt(6 + (15 - size.Width / 2))
                    End If
                Else
                    ' On the override path, the power figure is written vertically at the left
                    ' edge, centred on ty + 26, for records of type below 5. Nothing is written
                    ' when the power is -9999.
                    If com <= game.Data.HistoricalUnitObj.GetUpperBound(0) AndAlso (game.Data.HistoricalUnitObj(com).Type < 5 Or Counter = -9999) Then
                        If Counter <> -9999 Then 'unknown unit
                            counterText = Trim(Str(Counter))
                            size = g2.MeasureString(counterText, stdFont2)
                            DrawMod.DrawTextVert(g2, Trim(Str(Counter)), stdFont2, tx + 1, ty + 26 - size.Width / 2.0!)
                        End If
                    End If
                End If
            Else
                ' When recon is too low for the designation, the power number is shown instead.
                ' With rule variable 331 at 1 it is hidden for units without subformations or
                ' whose first subformation type is Unique.
                tempc1 = 1
                If game.Data.RuleVar(331) = 1 Then
                    If game.Data.UnitObj(nr).SFCount > -1 Then
                        If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then
                            tempc1 = 0
                        End If
                    Else
                        tempc1 = 0
                    End If
                End If
                If tempc1 = 1 Then
                    ' Own units with a TransportCounter of 0 or more show TransportCounter + 1 in
                    ' white on a light box instead of the power; a counter of 0 shows "1".
                    If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).TransportCounter > -1 Then
                        DrawMod.DrawBlock(g2, tx + 13, ty + 23, 20, 10, 255, 255, 255, 100)
                        backupstring = Trim(Str(1 + game.Data.UnitObj(nr).TransportCounter))
                        size = g2.MeasureString(backupstring, game.BradatroFont5)
                        MainLimit = CInt(8 + (15 - size.Width / 2))
                        DrawMod.DrawTextColouredBradatro(g2, backupstring, game.BradatroFont5, tx + MainLimit, ty + 22, Color.White, False)
                    Else
                        ' Power is centred about x = tx + 21 (8 + 13) at ty + 22, with the same
                        ' moved, full and 128-alpha colour looks as the designation and a dark
                        ' backing colour.
                        size = g2.MeasureString(Trim(Str(Counter)), stdFont1)
                        MainLimit = CInt(8 + (13 - size.Width / 2))
                        If game.EditObj.PrefMinimalistCounter = True Or IsMovedThisTurn = True Then
                            If game.EditObj.PrefMinimalistCounter = False And game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) Then
                                DrawMod.DrawTextVic3(g2, Trim(Str(Counter)), stdFont1, tx + MainLimit, ty + 16 + 6, Color.FromArgb(255, iRed / 1.2, iGreen / 1.2, iBlue / 1.2), Color.FromArgb(196, 0, 0, 0))  'iRed/iGreen/iBlue are the regime colours
                            Else
                                DrawMod.DrawTextVic3(g2, Trim(Str(Counter)), stdFont1, tx + MainLimit, ty + 16 + 6, Color.FromArgb(255, iRed, iGreen, iBlue), Color.FromArgb(196, 0, 0, 0))  'iRed/iGreen/iBlue are the regime colours
                            End If
                        Else
                            DrawMod.DrawTextVic3(g2, Trim(Str(Counter)), stdFont1, tx + MainLimit, ty + 16 + 6, Color.FromArgb(128, iRed, iGreen, iBlue), Color.FromArgb(196, 0, 0, 0))  'iRed/iGreen/iBlue are the regime colours
                        End If
                    End If
                End If
            End If
        Else
            ' At recon 1 or below, a "?" replaces the number, subject to the same Unique rule.
            tempc1 = 1
            If game.Data.RuleVar(331) = 1 Then
                If game.Data.UnitObj(nr).SFCount > -1 Then
                    If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(nr).SFList(0)).Type).Unique = True Then
                        tempc1 = 0
                    End If
                Else
                    tempc1 = 0
                End If
            End If
            If tempc1 = 1 Then
                size = g2.MeasureString("?", stdFont1)
                MainLimit = CInt(7 + (13 - size.Width / 2))
                DrawMod.DrawTextVic3(g2, "?", stdFont1, tx + MainLimit, ty + 16 + 6, Color.FromArgb(255, iRed, iGreen, iBlue), Color.FromArgb(196, 0, 0, 0))  'iRed/iGreen/iBlue are the regime colours
            End If
        End If

        ' The own-unit indicators run only with rule variable 334 at 0, without an override, and
        ' for the side whose turn it is.
        If OverruleHis = -1 And game.Data.RuleVar(334) = 0 Then
            If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                If game.EditObj.PrefMinimalistCounter = False Then
                    ' The stockpile bar shows for units that use stockpile and whose GetArtPercent
                    ' reaches rule variable 899. The percentage is current / max x 100, floored:
                    ' 30 of 40 gives 75, green. 50 to 74 is yellow, 25 to 49 blue, below 25 red.
                    If game.HandyFunctionsObj.GetStockpileUsePerRound(nr) > 0 Then
                        If game.HandyFunctionsObj.GetArtPercent(nr, True) >= game.Data.RuleVar(899) Then
                            Counter2 = game.Data.UnitObj(nr).StockpileCurrent
                            ProcessedCounter = game.HandyFunctionsObj.GetMaxStockpile(nr)


                            Counter = CInt(Int((Counter2 * 100) / ProcessedCounter))
                            'coloursaturation based on stockpile


                            If Counter >= 75 Then
                                iRed = 0
                                iGreen = 255
                                iBlue = 0
                            Else
                                If Counter >= 50 Then
                                    iRed = 255
                                    iGreen = 255
                                    iBlue = 0
                                Else
                                    If Counter >= 25 Then
                                        iRed = 0
                                        iGreen = 170
                                        iBlue = 255
                                    Else
                                        iRed = 255
                                        iGreen = 0
                                        iBlue = 0
                                    End If
                                End If
                            End If

                            ' A black 18x2 track at ty + 33 sits under the coloured fill. For 75
                            ' percent the fill is CInt(18 x 0.75) = CInt(13.5) = 14 pixels.
                            DrawMod.DrawBlock(g2, tx + 14, ty + 33, 18, 2, 0, 0, 0, 208)
                            DrawMod.DrawBlock(g2, tx + 14, ty + 33, CInt(18.0# * (Counter / 100.0#)), 2, iRed, iGreen, iBlue, 208)
                        End If
                    End If
                End If

                tempc2 = 0
                If game.EditObj.PrefMinimalistCounter = False Then
                    If game.HandyFunctionsObj.UnitSupplyUse(nr, False, -1) > 0 Then

                        ' The supply dot colour comes from received over requested supply plus
                        ' fuel. Example: 30 supply and 10 fuel received against 50 and 30
                        ' requested gives 4000 / 80 = 50, yellow. With nothing requested, the dot
                        ' is green when there is no HQ or both requests are 0, and black
                        ' otherwise.
                        If game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested > 0 Then
                            Counter = CInt(Int(((game.Data.UnitObj(nr).SupplyIn + game.Data.UnitObj(nr).FuelReceived) * 100) / (game.Data.UnitObj(nr).SupplyInReq + game.Data.UnitObj(nr).FuelRequested)))


                            If Counter >= 75 Then
                                dRed = 0
                                dGreen = 255
                                dBlue = 0
                            Else
                                If Counter >= 50 Then
                                    dRed = 255
                                    dGreen = 255
                                    dBlue = 0
                                Else
                                    If Counter >= 25 Then
                                        dRed = 0
                                        dGreen = 170
                                        dBlue = 255
                                    Else
                                        dRed = 255
                                        dGreen = 0
                                        dBlue = 0
                                    End If
                                End If
                            End If
                        Else
                            If game.Data.UnitObj(nr).HQ = -1 Or (game.Data.UnitObj(nr).SupplyInReq = 0 And game.Data.UnitObj(nr).FuelRequested = 0) Then
                                dRed = 0
                                dGreen = 255
                                dBlue = 0
                            Else
                                dRed = 0
                                dGreen = 0
                                dBlue = 0
                            End If
                        End If

                        ' With rule variable 847 at 1, the dot is 3x3 near the top left (ty + 10);
                        ' otherwise it is 4x4 near the bottom left (ty + 26). Both get a black
                        ' border.
                        If game.Data.RuleVar(847) = 1 Then
                            DrawMod.DrawBlock(g2, tx + 3, ty + 10, 3, 3, dRed, dGreen, dBlue, 255)
                            DrawMod.DrawRectangle(g2, tx + 3, ty + 10, 3, 3, 0, 0, 0, 255, 1)
                        Else
                            DrawMod.DrawBlock(g2, tx + 2, ty + 26, 4, 4, dRed, dGreen, dBlue, 255)
                            DrawMod.DrawRectangle(g2, tx + 2, ty + 26, 4, 4, 0, 0, 0, 255, 1)
                        End If
                    End If
                End If

                ' MainLimit is reused as the alpha (172) of the 35x35 selection outlines drawn
                ' with width 4.
                MainLimit = 172
                ' With ShowSameHistorical on and this unit not selectable, rule variable 976 with
                ' a non-HQ selected outlines units that share its HQ, or the HQ it reports to.
                ' Otherwise, units of the selected unit's historical record are outlined when that
                ' record has more than one sub-unit. Units flagged TempUnitSelectable are outlined
                ' in the remaining cases.
                If game.EditObj.ShowSameHistorical Then
                    If game.Data.UnitObj(nr).TempUnitSelectable = False Then
                        If game.Data.RuleVar(976) = 1 And game.EditObj.UnitSelected > -1 Then
                            If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = False Then
                                If game.Data.UnitObj(nr).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ Or game.Data.UnitObj(game.EditObj.UnitSelected).HQ = nr Then
                                    DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, MainLimit, 4)
                                Else
                                    If game.Data.UnitObj(nr).TempUnitSelectable = True Then
                                        DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, MainLimit, 4)
                                    End If
                                End If
                            Else
                                If game.Data.UnitObj(nr).TempUnitSelectable = True Then
                                    DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, MainLimit, 4)
                                End If
                            End If
                        Else
                            If game.Data.UnitObj(nr).Historical > -1 And game.EditObj.UnitSelected > -1 Then

                                If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                                    If game.Data.UnitObj(nr).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical Then
                                        'count number of subunits
                                        If game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                                            DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, MainLimit, 4)
                                        Else
                                            If game.Data.UnitObj(nr).TempUnitSelectable = True Then
                                                DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, MainLimit, 4)
                                            End If
                                        End If
                                    Else
                                        If game.Data.UnitObj(nr).TempUnitSelectable = True Then
                                            DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, MainLimit, 4)
                                        End If
                                    End If
                                Else
                                    If game.Data.UnitObj(nr).TempUnitSelectable = True Then
                                        DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, MainLimit, 4)
                                    End If
                                End If
                            Else
                                If game.Data.UnitObj(nr).TempUnitSelectable = True Then
                                    DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, MainLimit, 4)
                                End If
                            End If
                        End If
                    Else
                        If game.Data.UnitObj(nr).TempUnitSelectable = True Then
                            DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, MainLimit, 4)
                        End If
                    End If
                Else
                    If game.Data.UnitObj(nr).TempUnitSelectable = True Then
                        DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, 255, 255, 255, MainLimit, 4)
                    End If
                End If

                ' With ShowUnderHQ on and an HQ selected, units directly under that HQ get a white
                ' outline.
                If game.EditObj.ShowUnderHQ = True Then
                    If game.EditObj.UnitSelected > -1 Then
                        If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                            If game.Data.UnitObj(nr).HQ = game.EditObj.UnitSelected Then
                                dRed = 255
                                dGreen = 255
                                dBlue = 255
                                DrawMod.DrawRectangle(g2, tx + 2, ty + 2, 35, 35, dRed, dGreen, dBlue, MainLimit, 4)
                            End If
                        End If
                    End If
                End If
            End If
        End If

        'draws red outline if not in the correct frontalzone
        If OverruleHis = -1 AndAlso game.Data.RuleVar(983) > 0 Then
            If game.Data.Turn = game.Data.UnitObj(nr).Regime Then
                'only for own units
                If game.HandyFunctionsObj.CheckIfInCorrectFrontzone(nr, game.Data.UnitObj(nr).RealX(game), game.Data.UnitObj(nr).RealY(game)) = False Then


                    ' The red frame is 38x39, one pixel above ty, at alpha 172 and width 2, larger
                    ' than the 35x35 selection outlines.
                    DrawMod.DrawRectangle(g2, tx, ty - 1, 38, 39, 255, 0, 0, 172, 2)
                End If
            End If
        End If

        ' The strength bars need rule variable 847 at 1, no override, rule variable 334 at 0 and a
        ' full counter. The smoothing mode is saved here and restored after the bars, which switch
        ' it off.
        If OverruleHis = -1 And game.Data.RuleVar(334) = 0 AndAlso game.EditObj.PrefMinimalistCounter = False AndAlso game.Data.RuleVar(847) = 1 Then



            cm = g2.SmoothingMode


            ' Two-bar layout for rule variable 434, Product 6 or higher, non-HQs and recon 3 or
            ' more: a strength bar coloured by average readiness, with a white offensive-modifier
            ' bar beside it.
            If game.Data.RuleVar(434) And game.Data.Product >= 6 And game.Data.UnitObj(nr).IsHQ = False And GetReconMinusHideRslt.x >= 3 Then

                dblAlpha = LoadedCounter

                newpercentage = game.HandyFunctionsObj.GetBreakPercent(nr)

                newcap = game.Data.RuleVar(307)

                NEWWIDTH = game.HandyFunctionsObj.GetStartPower(nr)
                ' With no start power, the current figure is used (at least 1), which gives a full bar.
                If NEWWIDTH = 0 Then NEWWIDTH = Math.Max(1, dblAlpha)

                oldpercentage = Int((dblAlpha / NEWWIDTH) * 100)

                oldpercentage2 = game.HandyFunctionsObj.GetAverageRdn(nr)

                ' coord is the empty part at the top: 14 - Int(power / start power x 14), floored
                ' at 0. Example: power 30 of start 40 gives Int(10.5) = 10, coord 4, so 12 of 16
                ' pixels are filled. Power 50 of 40 gives -3, clamped to 0, a full bar.
                coord = 14 - Int((dblAlpha / NEWWIDTH) * 14)
                If coord < 0 Then coord = 0

                If dblAlpha > 0 Then

                    g2.SmoothingMode = Drawing2D.SmoothingMode.None
                    rec4.X = tx + 1
                    rec4.Y = ty + 15
                    rec4.Width = 3
                    rec4.Height = 16
                    DrawMod.DrawBlock(g2, rec4.X, rec4.Y, rec4.Width, rec4.Height, 0, 0, 0, 128)
                    ' The fill colour follows GetAverageRdn: 90 and up green, 70 and up
                    ' yellow-green, 50 and up yellow, 30 and up blue, below 30 red.
                    If oldpercentage2 >= 90 Then
                        DrawMod.DrawBlock(g2, rec4.X, rec4.Y + coord, rec4.Width, rec4.Height - coord, 0, 255, 0, 205)
                    Else
                        If oldpercentage2 >= 70 Then
                            DrawMod.DrawBlock(g2, rec4.X, rec4.Y + coord, rec4.Width, rec4.Height - coord, 200, 255, 0, 205)
                        Else
                            If oldpercentage2 >= 50 Then
                                DrawMod.DrawBlock(g2, rec4.X, rec4.Y + coord, rec4.Width, rec4.Height - coord, 255, 255, 0, 205)
                            Else
                                If oldpercentage2 >= 30 Then
                                    DrawMod.DrawBlock(g2, rec4.X, rec4.Y + coord, rec4.Width, rec4.Height - coord, 0, 155, 255, 205)
                                Else
                                    DrawMod.DrawBlock(g2, rec4.X, rec4.Y + coord, rec4.Width, rec4.Height - coord, 235, 0, 0, 205)
                                End If
                            End If
                        End If
                    End If
                    DrawMod.DrawRectangle(g2, rec4.X, rec4.Y, rec4.Width, rec4.Height, 0, 0, 0, 205, 1)
                Else
                    ' A unit with no power gets only the darkened empty frame.
                    g2.SmoothingMode = Drawing2D.SmoothingMode.None
                    rec4.X = tx + 1
                    rec4.Y = ty + 15
                    rec4.Width = 3
                    rec4.Height = 16
                    DrawMod.DrawBlock(g2, rec4.X, rec4.Y, rec4.Width, rec4.Height, 0, 0, 0, 128)
                    DrawMod.DrawRectangle(g2, rec4.X, rec4.Y, rec4.Width, rec4.Height, 0, 0, 0, 205, 1)
                End If

                ' The offensive modifier is clamped to -100..0 and shifted to 0..100. Example: -30
                ' gives 70, coord 14 - Int(9.8) = 5, and a fill alpha of 100 x 0.7 + 50 = 120.
                coord = game.HandyFunctionsObj.GetAverageOffensiveMod(nr)
                If coord < -100 Then coord = -100
                If coord > 0 Then coord = 0
                coord = coord + 100

                NEWWIDTH = 100
                oldpercentage = Int((coord / NEWWIDTH) * 100)
                coord = 14 - Int((coord / NEWWIDTH) * 14)
                oldpercentage2 = oldpercentage
                rec4.X = tx + 5
                rec4.Y = ty + 15
                rec4.Width = 3
                rec4.Height = 16
                DrawMod.DrawBlock(g2, rec4.X, rec4.Y, rec4.Width, rec4.Height, 0, 0, 0, 128 + 30)
                DrawMod.DrawBlock(g2, rec4.X, rec4.Y + coord, rec4.Width, rec4.Height - coord, 255, 255, 255, ((100 * (oldpercentage / 100)) + 50))

                DrawMod.DrawRectangle(g2, rec4.X, rec4.Y, rec4.Width, rec4.Height, 0, 0, 0, 205, 1)

            Else

                ' Single-bar layout, drawn only for non-HQs with recon 3 or more and coloured by
                ' power against start power: 100 percent green, 75 yellow-green, 50 yellow, 25
                ' blue, else red.
                dblAlpha = LoadedCounter

                newpercentage = game.HandyFunctionsObj.GetBreakPercent(nr)

                newcap = game.Data.RuleVar(307)

                NEWWIDTH = game.HandyFunctionsObj.GetStartPower(nr)
                If NEWWIDTH = 0 Then NEWWIDTH = Math.Max(1, dblAlpha)

                oldpercentage = Int((dblAlpha / NEWWIDTH) * 100)

                coord = 14 - Int((dblAlpha / NEWWIDTH) * 14)
                If coord < 0 Then coord = 0

                If game.Data.UnitObj(nr).IsHQ = False AndAlso GetReconMinusHideRslt.x >= 3 Then
                    If dblAlpha > 0 Then
                        g2.SmoothingMode = Drawing2D.SmoothingMode.None
                        rec4.X = tx + 2
                        rec4.Y = ty + 15
                        rec4.Width = 5
                        rec4.Height = 16
                        DrawMod.DrawBlock(g2, rec4.X, rec4.Y, rec4.Width, rec4.Height, 0, 0, 0, 128)

                        ' The fill uses a 4x15 area one pixel in from the frame's top and left,
                        ' inside the 5x16 frame that is drawn again afterwards.
                        rec4.X = tx + 3
                        rec4.Y = ty + 16
                        rec4.Width = 4
                        rec4.Height = 15
                        If oldpercentage >= 100 Then
                            DrawMod.DrawBlock(g2, rec4.X, rec4.Y + coord, rec4.Width, rec4.Height - coord, 0, 255, 0, 205)
                        Else
                            If oldpercentage >= 75 Then
                                DrawMod.DrawBlock(g2, rec4.X, rec4.Y + coord, rec4.Width, rec4.Height - coord, 200, 255, 0, 205)
                            Else
                                If oldpercentage >= 50 Then
                                    DrawMod.DrawBlock(g2, rec4.X, rec4.Y + coord, rec4.Width, rec4.Height - coord, 255, 255, 0, 205)
                                Else
                                    If oldpercentage >= 25 Then
                                        DrawMod.DrawBlock(g2, rec4.X, rec4.Y + coord, rec4.Width, rec4.Height - coord, 0, 155, 255, 205)
                                    Else
                                        DrawMod.DrawBlock(g2, rec4.X, rec4.Y + coord, rec4.Width, rec4.Height - coord, 235, 0, 0, 205)
                                    End If
                                End If
                            End If
                        End If
                        rec4.X = tx + 2
                        rec4.Y = ty + 15
                        rec4.Width = 5
                        rec4.Height = 16
                        DrawMod.DrawRectangle(g2, rec4.X, rec4.Y, rec4.Width, rec4.Height, 0, 0, 0, 205, 1)
                    Else
                        g2.SmoothingMode = Drawing2D.SmoothingMode.None
                        rec4.X = tx + 2
                        rec4.Y = ty + 15
                        rec4.Width = 5
                        rec4.Height = 16
                        DrawMod.DrawBlock(g2, rec4.X, rec4.Y, rec4.Width, rec4.Height, 0, 0, 0, 128)
                        rec4.X = tx + 2
                        rec4.Y = ty + 15
                        rec4.Width = 5
                        rec4.Height = 16
                        DrawMod.DrawRectangle(g2, rec4.X, rec4.Y, rec4.Width, rec4.Height, 0, 0, 0, 205, 1)
                    End If

                End If
            End If
            g2.SmoothingMode = cm
            ' Before Product 4, own non-HQ units also get a readiness bar from GetAverageRdn,
            ' coloured at the 75/50/25 thresholds like the stockpile bar.
            If game.Data.Product < 4 AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime AndAlso game.Data.UnitObj(nr).IsHQ = False Then

                LoadedCounter = game.HandyFunctionsObj.GetAverageRdn(nr)

                If LoadedCounter >= 75 Then
                    iRed = 0
                    iGreen = 255
                    iBlue = 0
                Else
                    If LoadedCounter >= 50 Then
                        iRed = 255
                        iGreen = 255
                        iBlue = 0
                    Else
                        If LoadedCounter >= 25 Then
                            iRed = 0
                            iGreen = 170
                            iBlue = 255
                        Else
                            iRed = 255
                            iGreen = 0
                            iBlue = 0
                        End If
                    End If
                End If
                If game.Data.RuleVar(847) = 1 Then
                    ' Outside HideUnit mode 2 this is a 4x17 bar filled from the bottom: readiness
                    ' 60 fills Int(10.2) = 10 pixels starting 7 below ty + 10. In mode 2 it
                    ' becomes a 3x7 solid swatch.
                    If game.EditObj.HideUnit <> 2 Then
                        DrawMod.DrawBlock(g2, 32 + tx, ty + 10, 4, Int(17), 0, 0, 0, 150)
                        DrawMod.DrawBlock(g2, 32 + tx, ty + 10 + (17 - Int(17.0# * (LoadedCounter / 100.0#))), 4, Int(17.0# * (LoadedCounter / 100.0#)), iRed, iGreen, iBlue, 190)
                        DrawMod.DrawRectangle(g2, 32 + tx, ty + 10, 4, Int(17), 0, 0, 0, 150, 1)
                    Else
                        DrawMod.DrawBlock(g2, 32 + tx, ty + 10, 3, 7, iRed, iGreen, iBlue, 255)
                        DrawMod.DrawRectangle(g2, 32 + tx, ty + 10, 3, 7, 0, 0, 0, 255, 1)
                    End If
                Else
                    DrawMod.DrawBlock(g2, 2 + tx, ty + 28 + 6, 33, 2, 0, 0, 0, 255)
                    DrawMod.DrawBlock(g2, 2 + tx, ty + 28 + 6, Int(33.0# * (LoadedCounter / 100.0#)), 2, iRed, iGreen, iBlue, 255)
                End If
            End If

        End If


        ' HideUnit is restored, undoing ForceHideUnitMode and the downgrade from mode 2.
        game.EditObj.HideUnit = hide1

        ' Only a Graphics created here is disposed; a caller's toG stays open. Without toG the
        ' tmpbmp2 field itself is returned, and the next such call clears and redraws it.
        If IsNothing(toG) Then
            g2.Dispose()
            DrawUnit = tmpbmp2
        Else
            DrawUnit = Nothing
        End If

    End Function


End Class
