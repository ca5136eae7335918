' Draws the small map counter for unit nr, either onto a Graphics supplied by the caller at tx,ty
' or onto the shared tmpbmp2b bitmap, which is then returned. The counter is built in layers: a
' base counter tinted with the people or regime colour (or a cached ready-made counter), an
' optional frame for units in the current order list, a colour strip or block taken from the
' unit's HQ, a symbol from the unit's heaviest subformation type or its historical graphics, a
' power number, and then selection and frontzone frames. How much is shown depends on the recon
' value in cg, which is set to 3 for own units, before round 1, or with fog of war off. When
' RuleVar(492) and Product allow it, all of this is skipped and DrawUnit_DC4 draws the counter
' instead. The method draws through the class field g2 and also writes shared state: HideUnit,
' TempUnitList and the regime counter caches.
Imports System.Drawing.Drawing2D

Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Returns the filled tmpbmp2b only when toG is Nothing; with a caller Graphics the result
    ''' stays Nothing and the pixels land on toG at tx,ty. The drawing in this file depends on
    ''' OverruleHis being -1, which is its default.
    ''' </summary>
    Public Function DrawUnitSmall(ByVal nr As Integer, Optional ByVal forcehighlight As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal ShowAttacker As Boolean = False, Optional ByVal OverruleHis As Integer = -1, Optional ByVal OverrulePower As Integer = -1, Optional ByVal OverruleRegime As Integer = -1, Optional ByVal FullRecon As Boolean = False) As Bitmap
        Dim h As Integer
        Dim sf As Integer
        Dim gr As Integer
        Dim p As Integer
        Dim txt As String
        Dim highlite As Boolean
        Dim eri As Integer

        Dim i As Integer
        Dim Re As Integer
        Dim gl As Integer
        Dim bl As Integer
        Dim rellx As Integer
        Dim drawmiddle As Integer
        Dim checkani As Integer
        Dim x As Integer

        Dim reco As Integer
        Dim pcta As Integer

        Dim cg As Coordinate

        Dim srf As SizeF
        Dim stf As SizeF

        Dim fa As Single
        Dim fb As Single
        Dim fc As Single

        Dim q As Integer
        Dim sfg As Integer
        Dim ri As Single
        Dim gi As Single
        Dim bi As Single

        Dim ha As Single
        Dim hb As Single
        Dim hc As Single
        Dim ovl As Integer
        Dim ovgo As Integer
        Dim Regimenr As Integer
        Dim everyonefaction As Boolean
        Dim hasUnderHQ As Boolean

        Dim ovlo As Integer
        Dim bmpx As Integer
        Dim bmpy As Integer
        Dim j As Integer
        Dim rel As Boolean
        Dim canmove As Boolean
        ' Early hand-off: the argument order for DrawUnit_DC4 differs from this method's own, with
        ' FullRecon passed before the three Overrule values, so check that signature before
        ' changing this call.
        If game.Data.RuleVar(492) > 0 And game.Data.Product >= 6 Then
            Return DrawUnit_DC4(nr, -1, forcehighlight, toG, tx, ty, ShowAttacker, FullRecon, OverruleHis, OverrulePower, OverruleRegime, -1, False)
        End If

        DrawUnitSmall = Nothing
        srf = Nothing
        stf = Nothing

        ' SFCounter is indexed by SymbolGroup in the first tally and by SF type index in the
        ' second, so it needs at least SFTypeCounter+1 slots; it is never smaller than 101 slots
        ' (0 to 100).
        Dim SFCounter(0) As Integer
        If game.Data.SFTypeCounter < 101 Then
            ReDim SFCounter(100)
        Else
            ReDim SFCounter(game.Data.SFTypeCounter)
        End If

        ' With RuleVar(344) = 1 this changes editor state that outlives the call: a HideUnit of 0
        ' becomes 2, and every later test on HideUnit = 2 in this and other calls sees the new
        ' value.
        If game.Data.RuleVar(344) = 1 And game.EditObj.HideUnit = 0 Then
            game.EditObj.HideUnit = 2
        End If

        ' g2 is a class field shared by every call, so the chosen surface stays set until the next
        ' call; the temporary bitmap is cleared to fully transparent so earlier counters do not
        ' show through.
        If Not IsNothing(toG) Then
            g2 = toG
        Else
            g2 = Graphics.FromImage(tmpbmp2b)
            g2.Clear(Color.FromArgb(0, 0, 0, 0))
        End If

        If OverruleHis = -1 Then
            ' Own units, round 0 and games without fog of war get cg.x = 3. Other units get the
            ' recon value left after hiding, and later steps test cg.x > 1 to show details, cg.x =
            ' 2 to pass cg.y into GetPower, and cg.x < 2 to show "?".
            If game.Data.UnitObj(nr).Regime = game.Data.Turn Or game.Data.Round < 1 Or game.Data.FOWOn = False Then
                cg.x = 3
            Else
                cg = game.HandyFunctionsObj.GetReconMinusHide(nr, game.Data.Turn, False)

            End If

            ' h is the unit whose colours form the HQ strip: an HQ uses itself, other units use
            ' their HQ, which can be -1 and is guarded before use.
            If game.Data.UnitObj(nr).IsHQ Then
                h = nr
            Else
                h = game.Data.UnitObj(nr).HQ
            End If

            ' rel is False only for an own unit in a live round that is off the map (X = -1) or
            ' that CanUnitMove2 rejects; units of other regimes always count as True. A False rel
            ' draws the symbol at half strength and the number at alpha 128.
            If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.Round > 0 Then
                If game.Data.UnitObj(nr).X > -1 Then
                    rel = game.HandyFunctionsObj.CanUnitMove2(nr)
                Else
                    rel = False
                End If
            Else
                rel = True
            End If

            highlite = False
            ' Created on demand so that the CheckIfPresent calls below never run on Nothing.
            If game.EditObj.TempUnitList Is Nothing Then
                game.EditObj.TempUnitList = New UnitList
            End If

            ' For order types 2, 11, 12, 13, 14 and 15, a unit in TempUnitList gets canmove, which
            ' later adds the white-and-black inner frame if the caller asked for it; canmove
            ' starts False because VB zeroes locals.
            If game.EditObj.OrderType = 2 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                highlite = False
                canmove = True
            End If

            If game.EditObj.OrderType = 12 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                highlite = False
                canmove = True
            End If

            If game.EditObj.OrderType = 11 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                highlite = False
                canmove = True
            End If
            If game.EditObj.OrderType = 13 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                highlite = False
                canmove = True
            End If
            If game.EditObj.OrderType = 14 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                highlite = False
                canmove = True
            End If
            If game.EditObj.OrderType = 15 AndAlso game.EditObj.TempUnitList.CheckIfPresent(nr) = True Then
                highlite = False
                canmove = True
            End If
            ' OrderType holds one value, so only one of these blocks can apply. The forcehighlight
            ' and supply-layer checks that follow can still turn highlite on after a canmove block
            ' has set it off.
            If game.EditObj.OrderType = 9 Then
                If game.EditObj.OrderUnit = nr Then highlite = True
                If game.EditObj.OrderTarget = nr Then highlite = True
            End If
            If game.EditObj.OrderType = 3 Then
                If game.EditObj.OrderUnit = nr Then highlite = True
            End If
            If game.EditObj.OrderType = 19 Then
                If game.EditObj.OrderUnit = nr Then highlite = True
                If game.EditObj.OrderTarget = nr Then highlite = True
            End If
            If game.EditObj.OrderType = 33 Then
                If game.EditObj.OrderUnit = nr Then highlite = True
            End If
            If forcehighlight = True AndAlso game.EditObj.UnitSelected = nr Then highlite = True

            If game.EditObj.LayerSupplyOn = True Then
                If game.EditObj.LayerSupplyHQ = game.Data.UnitObj(nr).HQ Then highlite = True
            End If

            ' eri is the regime whose colours and cached counters are used. It starts as the
            ' unit's own regime and is replaced by the people's RegCol when that is not -1, so
            ' units of one people can share another regime's look.
            Regimenr = game.Data.UnitObj(nr).Regime
            pcta = game.HandyFunctionsObj.GetUnitPeople(nr)

            eri = Regimenr

            If game.Data.PeopleObj(pcta).RegCol > -1 Then
                eri = game.Data.PeopleObj(pcta).RegCol
            End If


            ' Builds the small counter cache once per regime on first use; later calls reuse
            ' TempCountersmall and TempCountersmallHigh.
            If IsNothing(game.Data.RegimeObj(eri).TempCountersmall) Then
                game.Data.RegimeObj(eri).DoTempCounterSmall()
            End If

            If OverruleRegime > -1 Then
                If IsNothing(game.Data.RegimeObj(OverruleRegime).TempCountersmall) Then
                    game.Data.RegimeObj(OverruleRegime).DoTempCounterSmall()
                End If
            End If

            ' A unit with no regime gets only the default counter and none of the tinting below.
            If game.Data.UnitObj(nr).Regime = -1 Then
                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTER, 0), tx, ty)
            Else

                ' bmpx, bmpy and j hold historical colour offsets added to the base colour. They
                ' stay 0 unless the unit has a historical entry and RuleVar(344) is 1.
                If game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1 Then
                    bmpx = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Red
                    bmpy = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Green
                    j = game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Blue
                End If

                ' People with their own colour (Red > -1) always get a tinted base counter. Each
                ' channel is (colour + offset) / 256 clamped to 0..1 and passed as -1 + value; for
                ' example Red 128 with offset 0 gives 0.5 and a Red argument of -0.5.
                If game.Data.PeopleObj(pcta).Red > -1 Then
                    If highlite = False Then
                        fa = ((game.Data.PeopleObj(pcta).Red + bmpx) / 256)
                        fb = ((game.Data.PeopleObj(pcta).Green + bmpy) / 256)
                        fc = ((game.Data.PeopleObj(pcta).Blue + j) / 256)
                        If fa > 1 Then fa = 1
                        If fb > 1 Then fb = 1
                        If fc > 1 Then fc = 1
                        If 0 > fa Then fa = 0
                        If 0 > fb Then fb = 0
                        If 0 > fc Then fc = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + fa, -1 + fb, -1 + fc, 1.0F)

                        ' The two rectangles form a frame: white 17x17 at the counter origin and
                        ' black 15x15 one pixel inside it.
                        If canmove = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                        If canmove = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                    Else
                        ' The highlighted version adds 0.4 before dividing, so Red 200 gives 200.4
                        ' / 256 ≈ 0.783 instead of 200 / 256 ≈ 0.781.
                        fa = ((0.4 + game.Data.PeopleObj(pcta).Red + bmpx) / 256)
                        fb = ((0.4 + game.Data.PeopleObj(pcta).Green + bmpy) / 256)
                        fc = ((0.4 + game.Data.PeopleObj(pcta).Blue + j) / 256)
                        If fa > 1 Then fa = 1
                        If fb > 1 Then fb = 1
                        If fc > 1 Then fc = 1
                        If 0 > fa Then fa = 0
                        If 0 > fb Then fb = 0
                        If 0 > fc Then fc = 0
                        DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + fa, -1 + fb, -1 + fc, 1.0F)

                        If canmove = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                        If canmove = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                    End If
                Else
                    ' Without a people colour, tinting is only needed when a historical offset is
                    ' set; these branches take their colour from RegimeObj(Regimenr), not from
                    ' eri.
                    If bmpx <> 0 Or bmpy <> 0 Or j <> 0 Then
                        If highlite = False Then
                            fa = ((game.Data.RegimeObj(Regimenr).Red + bmpx) / 256)
                            fb = ((game.Data.RegimeObj(Regimenr).Green + bmpy) / 256)
                            fc = ((game.Data.RegimeObj(Regimenr).Blue + j) / 256)
                            If fa > 1 Then fa = 1
                            If fb > 1 Then fb = 1
                            If fc > 1 Then fc = 1
                            If 0 > fa Then fa = 0
                            If 0 > fb Then fb = 0
                            If 0 > fc Then fc = 0
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + fa, -1 + fb, -1 + fc, 1.0F)

                            If canmove = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                            If canmove = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        Else
                            fa = ((0.4 + game.Data.RegimeObj(Regimenr).Red + bmpx) / 256)
                            fb = ((0.4 + game.Data.RegimeObj(Regimenr).Green + bmpy) / 256)
                            fc = ((0.4 + game.Data.RegimeObj(Regimenr).Blue + j) / 256)
                            If fa > 1 Then fa = 1
                            If fb > 1 Then fb = 1
                            If fc > 1 Then fc = 1
                            If 0 > fa Then fa = 0
                            If 0 > fb Then fb = 0
                            If 0 > fc Then fc = 0
                            DrawMod.Draw(g2, BitmapStore.GetBitmap(game.DEFAULTCOUNTERSMALL, 0), tx, ty, -1 + fa, -1 + fb, -1 + fc, 1.0F)
                            If canmove = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                            If canmove = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        End If

                    Else
                        ' With no offsets, the cached counter of eri is copied unchanged, picking
                        ' the High version when highlite is set.
                        If highlite = False Then
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(eri).TempCountersmall, tx, ty)
                            If canmove = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                            If canmove = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        Else
                            DrawMod.DrawSimple(g2, game.Data.RegimeObj(eri).TempCountersmallHigh, tx, ty)
                            If canmove = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx, ty, 17, 17, 255, 255, 255, 255, 1)
                            If canmove = True And ShowAttacker = True Then DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 15, 15, 0, 0, 0, 255, 1)
                        End If
                    End If
                End If

            End If
        Else
            If OverruleHis > -1 And OverruleRegime > -1 Then
            End If


        End If

        If OverruleHis = -1 Then
            gl = 0

            ' gl is the x offset of the symbol: 0 by default, -1 with the minimalist counter, and
            ' 2 when such a counter is also mirrored.
            If game.Data.UnitObj(nr).HQ = -1 And game.Data.UnitObj(nr).IsHQ = False Then
                gl = 0
            End If

            ' The HQ colour layer needs cg.x above 1 and a real HQ. Each darker channel is the HQ
            ' colour minus 66, clamped at 0; for example 100,50,200 gives 34,0,134. Only the low
            ' end is clamped, so the HQ colours must already lie in 0..255 because Color.FromArgb
            ' rejects values outside that range.
            If cg.x > 1 AndAlso h > -1 Then
                ri = game.Data.UnitObj(h).Red
                gi = game.Data.UnitObj(h).Green
                bi = game.Data.UnitObj(h).Blue
                ha = ri - 66
                hb = gi - 66
                hc = bi - 66
                If 0 > ha Then ha = 0
                If 0 > hb Then hb = 0
                If 0 > hc Then hc = 0


                ' The minimalist counter gets a 16x16 block at alpha 100 for own units or in round
                ' 0, and at alpha 20 otherwise.
                If game.EditObj.PrefMinimalistCounter = True Then
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(h).Regime Then
                        DrawMod.DrawBlock(g2, tx + 1, ty + 1, 16, 16, ri, gi, bi, 100)
                    Else
                        DrawMod.DrawBlock(g2, tx + 1, ty + 1, 16, 16, ri, gi, bi, 20)
                    End If
                Else
                    If game.Data.Round = 0 Or game.Data.Turn = game.Data.UnitObj(h).Regime Then
                        ' With RuleVar(847) = 1, an HQ gets a full 16x16 gradient and other units
                        ' a strip 2 pixels wide; without it, every unit gets a 3x17 strip at alpha
                        ' 255 for own units or alpha 128 for others.
                        If game.Data.RuleVar(847) = 1 Then
                            If game.Data.UnitObj(nr).IsHQ Then
                                DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 16, 16, Color.FromArgb(130, ri, gi, bi), Color.FromArgb(130, ha, hb, hc))
                            Else
                                DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 2, 16, Color.FromArgb(170, ri, gi, bi), Color.FromArgb(170, ha, hb, hc))
                            End If
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 3, 17, Color.FromArgb(255, ri, gi, bi), Color.FromArgb(255, ha, hb, hc))
                        End If
                    Else
                        If game.Data.RuleVar(847) = 1 Then
                            If game.Data.UnitObj(nr).IsHQ Then
                                DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 16, 16, Color.FromArgb(170, ri, gi, bi), Color.FromArgb(170, ha, hb, hc))
                            Else
                                DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 2, 16, Color.FromArgb(170, ri, gi, bi), Color.FromArgb(170, ha, hb, hc))
                            End If
                        Else
                            DrawMod.DrawBlockGradient2(g2, tx + 1, ty + 1, 3, 17, Color.FromArgb(128, ri, gi, bi), Color.FromArgb(128, ha, hb, hc))
                        End If
                    End If
                End If
            End If

            ' Adds the national icon of eri, scaled to 4x4 at the counter origin, unless the
            ' minimalist counter is on.
            If game.EditObj.PrefMinimalistCounter = False Then
                If game.Data.RuleVar(847) = 1 Then
                    DrawMod.DrawScaled(g2, BitmapStore.GetBitmap(game.Data.RegimeObj(eri).NationalIconSprite, 0), tx, ty, 4, 4, False)
                End If
            End If

            Re = -1
            rellx = -1

            ' The symbol is shown only when cg.x is above 1; at lower recon only text colours are
            ' set, in the Else branch further down.
            If cg.x > 1 Then


                If game.Data.UnitObj(nr).IsHQ = False Then

                    drawmiddle = -1
                    ' First tally: for each subformation (SFCount is the last index, so -1 means
                    ' none) add SymbolWeight × Qty to its SymbolGroup. drawmiddle follows the
                    ' group whose running total sets a new maximum, and ties keep the earlier
                    ' group. For example group 2 at weight 1 × 10 = 10 is beaten by group 5 at
                    ' weight 3 × 4 = 12.
                    For i = 0 To game.Data.UnitObj(nr).SFCount


                        sfg = game.Data.UnitObj(nr).SFList(i)
                        p = game.Data.SFObj(sfg).Type
                        q = game.Data.SFObj(sfg).Qty
                        ' On a sea hex, types whose Theater is not 1 are left out of the tally, so
                        ' a unit at sea is drawn by what it has of Theater 1.
                        If game.Data.UnitObj(nr).X > -1 AndAlso p > -1 Then
                            If game.Data.SFTypeObj(p).Theater <> 1 And game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea = True Then
                                p = -1
                            End If
                        End If

                        If p > -1 Then
                            sf = game.Data.SFTypeObj(p).SymbolGroup
                            gr = game.Data.SFTypeObj(p).SymbolWeight
                            If sf > -1 Then
                                SFCounter(sf) = SFCounter(sf) + gr * q
                                If SFCounter(sf) > rellx Then
                                    rellx = SFCounter(sf)
                                    drawmiddle = sf


                                End If
                            End If
                        End If
                    Next
                    ' Continues when a group won, when a hidden historical unit can use its own
                    ' graphics, or when RuleVar(344) is 0.
                    If drawmiddle > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2) Or game.Data.RuleVar(344) = 0 Then

                        ' Second tally: checkani keeps the winning group, the counters are
                        ' cleared, and only subformations of that group are summed, this time by
                        ' SF type index. drawmiddle becomes the heaviest single type; if no group
                        ' won, drawmiddle stays -1.
                        checkani = drawmiddle
                        drawmiddle = -1
                        rellx = 0
                        For i = 0 To game.Data.SFTypeCounter
                            SFCounter(i) = 0
                        Next
                        For i = 0 To game.Data.UnitObj(nr).SFCount
                            ovlo = game.Data.UnitObj(nr).SFList(i)
                            p = game.Data.SFObj(ovlo).Type
                            q = game.Data.SFObj(ovlo).Qty
                            sf = game.Data.SFTypeObj(p).SymbolGroup
                            gr = game.Data.SFTypeObj(p).SymbolWeight
                            If sf = checkani And checkani > -1 Then
                                SFCounter(p) = SFCounter(p) + gr * q
                                If SFCounter(p) > rellx Then
                                    rellx = SFCounter(p)
                                    drawmiddle = p
                                End If
                            End If
                        Next

                        If drawmiddle > -1 Or (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.HideUnit = 2) Then
                            If drawmiddle > -1 Then
                                ' The default symbol is the type's SymbolSpriteID.
                                ovlo = game.Data.SFTypeObj(drawmiddle).SymbolSpriteID
                            End If
                            ovgo = -1
                            ' A regime ExtraGraphicUse takes precedence; the people's setting is
                            ' checked only when the regime has none (-1). The loops do not stop at
                            ' a match, so the last matching ExtraCode decides the sprite.
                            If Regimenr > -1 And drawmiddle > -1 Then
                                If game.Data.RegimeObj(Regimenr).ExtraGraphicUse > -1 Then
                                    For i = 0 To game.Data.SFTypeObj(drawmiddle).ExtraCounter
                                        If game.Data.SFTypeObj(drawmiddle).ExtraCode(i) = game.Data.RegimeObj(Regimenr).ExtraGraphicUse Then
                                            ovlo = game.Data.SFTypeObj(drawmiddle).ExtraSymbolSpriteID(i)
                                        End If
                                    Next
                                Else
                                    If game.Data.PeopleObj(pcta).ExtraGraphicUse > -1 Then
                                        For i = 0 To game.Data.SFTypeObj(drawmiddle).ExtraCounter
                                            If game.Data.SFTypeObj(drawmiddle).ExtraCode(i) = game.Data.PeopleObj(pcta).ExtraGraphicUse Then
                                                ovlo = game.Data.SFTypeObj(drawmiddle).ExtraSymbolSpriteID(i)
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                            ovl = ovlo

                            ' Hidden historical units replace the symbol: SmallGfx through
                            ' SmallPicNr, else the NATO entry for Counter when it lies in 1..upper
                            ' bound, else -1, which draws nothing. everyonefaction then forces the
                            ' symbol to be drawn untinted.
                            If game.EditObj.HideUnit = 2 AndAlso (game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1) Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                    ovlo = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                                Else
                                    ovlo = -1
                                End If
                                If ovlo = -1 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 And game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter <= game.NATO.GetUpperBound(0) Then
                                    ovlo = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                End If
                                everyonefaction = True
                                ' ovgo is an extra designation sprite for the historical sub part,
                                ' taken from DesignationSmall through SmallPicNr or from
                                ' Designation through the NATO table; it stays -1 when neither is
                                ' set.
                                If game.Data.UnitObj(nr).HistoricalSubPart > -1 Then
                                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                        ovgo = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).DesignationSmall(game.Data.UnitObj(nr).HistoricalSubPart))
                                    Else
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart) > 0 Then
                                            ovgo = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Designation(game.Data.UnitObj(nr).HistoricalSubPart))
                                        End If
                                    End If
                                End If
                            End If
                            Re = ovlo
                            Regimenr = game.Data.UnitObj(nr).Regime
                            ' Tint: SymbolOverrule types and hidden historical units use 1 on all
                            ' channels, other types use Red2/Green2/Blue2 of eri divided by 255.
                            ' All three equal to 1 later selects the plain DrawSimple call instead
                            ' of the tinted Draw call.
                            If Regimenr > -1 And drawmiddle > -1 Then
                                If game.Data.SFTypeObj(drawmiddle).SymbolOverrule = True Then
                                    fa = 1
                                    fb = 1
                                    fc = 1
                                Else
                                    fa = (game.Data.RegimeObj(eri).Red2) / 255
                                    fb = (game.Data.RegimeObj(eri).Green2) / 255
                                    fc = (game.Data.RegimeObj(eri).Blue2) / 255
                                End If
                                If everyonefaction = True Then
                                    fa = 1
                                    fb = 1
                                    fc = 1
                                End If
                                If game.EditObj.PrefMinimalistCounter Then
                                    gl = -1
                                End If
                                ' Mirroring flips x about the counter. Translate prepends, so a
                                ' point maps to 2·tx + 22 − x; with tx = 100, x = 100 lands at 122
                                ' and x = 122 at 100. Without toG the shift is a fixed -22, which
                                ' matches that formula when tx is 0.
                                If game.Data.RegimeObj(Regimenr).Mirror = True And Not (game.EditObj.HideUnit = 2 And game.Data.UnitObj(nr).Historical > -1) Then
                                    Dim oMatrix As New Matrix()

                                    'update the matrix with the required transformations
                                    oMatrix.Scale(-1.0F, 1.0F)
                                    If IsNothing(toG) Then
                                        oMatrix.Translate(-22, 0)
                                    Else
                                        oMatrix.Translate(-(tx * 2 + 22), 0)
                                    End If
                                    'apply to the Graphics object
                                    g2.Transform = oMatrix
                                    If game.EditObj.PrefMinimalistCounter Then
                                        gl = 2
                                    End If
                                End If
                                ' Full strength is used when rel is True or the minimalist counter
                                ' is on. bl is always 0 in this branch because only the HQ branch
                                ' assigns it.
                                If rel = True Or game.EditObj.PrefMinimalistCounter = True Then
                                    ' An own unit that moved or attacked gets each tint divided by
                                    ' 1.2; for fa = 1 the argument drops from 0 to about -0.167.
                                    If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) And game.EditObj.PrefMinimalistCounter = False Then
                                        ' With RuleVar(847) = 1 the symbol sits 2 pixels lower;
                                        ' the designation sprite is drawn only when RuleVar(847)
                                        ' is not 1.
                                        If game.Data.RuleVar(847) = 0 Then
                                            If ovlo > 0 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx, ty + bl, -1 + fa / 1.2, -1 + fb / 1.2, -1 + fc / 1.2, 1.0F)
                                            End If
                                        Else
                                            If ovlo > 0 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx, 2 + ty + bl, -1 + fa / 1.2, -1 + fb / 1.2, -1 + fc / 1.2, 1.0F)
                                            End If
                                        End If
                                        ' The transform is reset before the designation sprite in
                                        ' every branch, so only the main symbol is ever mirrored
                                        ' and g2 leaves this section unflipped.
                                        g2.ResetTransform()
                                        If ovgo > -1 And game.Data.RuleVar(847) <> 1 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(ovgo, -1), gl + tx, ty + bl, -1 + fa / 1.2, -1 + fb / 1.2, -1 + fc / 1.2, 1.0F)
                                        End If
                                    Else
                                        If fa = 1 And fb = 1 And fc = 1 Then
                                            If game.Data.RuleVar(847) = 0 Then
                                                If ovlo > 0 Then
                                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx, ty + bl)
                                                End If
                                            Else
                                                If ovlo > 0 Then
                                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx, ty + 2 + bl)
                                                End If
                                            End If
                                            g2.ResetTransform()

                                            If ovgo > -1 And game.Data.RuleVar(847) <> 1 Then
                                                DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(ovgo, -1), gl + tx, ty + bl)
                                            End If
                                        Else
                                            If game.Data.RuleVar(847) = 0 Then
                                                If ovlo > 0 Then
                                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx, ty + bl, -1 + fa, -1 + fb, -1 + fc, 1.0F)
                                                End If
                                            Else
                                                If ovlo > 0 Then
                                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx, ty + 2 + bl, -1 + fa, -1 + fb, -1 + fc, 1.0F)
                                                End If
                                            End If
                                            g2.ResetTransform()

                                            If ovgo > -1 And game.Data.RuleVar(847) <> 1 Then
                                                DrawMod.Draw(g2, BitmapStore.GetBitmap(ovgo, -1), gl + tx, ty + bl, -1 + fa, -1 + fb, -1 + fc, 1.0F)
                                            End If
                                        End If
                                    End If
                                Else


                                    ' A unit that cannot act (rel False, not minimalist) gets half
                                    ' the tint and opacity 0.5.
                                    If game.Data.RuleVar(847) = 0 Then
                                        If ovlo > 0 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx, ty + bl, -1 + fa / 2, -1 + fb / 2, -1 + fc / 2, 0.5F)
                                        End If
                                    Else
                                        If ovlo > 0 Then
                                            DrawMod.Draw(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx, ty + bl + 2, -1 + fa / 2, -1 + fb / 2, -1 + fc / 2, 0.5F)
                                        End If
                                    End If
                                    g2.ResetTransform()
                                    If ovgo > -1 And game.Data.RuleVar(847) <> 1 Then
                                        DrawMod.Draw(g2, BitmapStore.GetBitmap(ovgo, -1), gl + tx, ty + bl, -1 + fa / 2, -1 + fb / 2, -1 + fc / 2, 0.5F)
                                    End If
                                End If
                            Else
                                ' Reached when there is no regime or no selected type, as with a
                                ' hidden historical unit; the sprite is drawn untinted.
                                If game.Data.RuleVar(847) = 0 Then
                                    If ovlo > 0 Then
                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx, ty + bl)
                                    End If
                                Else
                                    If ovlo > 0 Then
                                        DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx, ty + 2 + bl)
                                    End If
                                End If
                                g2.ResetTransform()
                                If ovgo > -1 And game.Data.RuleVar(847) <> 1 Then
                                    DrawMod.DrawSimple(g2, BitmapStore.GetBitmap(ovgo, -1), gl + tx, ty + bl)
                                End If
                            End If

                        End If
                    End If

                Else
                    If game.EditObj.HideUnit = 2 AndAlso (game.Data.UnitObj(nr).Historical > -1 And game.Data.RuleVar(344) = 1) Then
                        bl = 8
                    End If

                    If game.Data.UnitObj(nr).IsHQ Then
                        bl = 0
                    End If
                    drawmiddle = -1
                    Regimenr = game.Data.UnitObj(nr).Regime

                    If Regimenr > -1 Then
                        ' HQs use the regime HQ sprite of eri, replaced by the historical SmallGfx
                        ' or NATO counter when present. Unlike the other symbols, this one is
                        ' drawn even when its index is 0 or below.
                        ovlo = game.Data.RegimeObj(eri).HQSpriteNr
                        If game.Data.UnitObj(nr).Historical > -1 AndAlso game.Data.UnitObj(nr).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx > -1 Then
                                ovlo = game.Data.SmallPicNr(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).SmallGfx)
                            Else
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter > 0 Then
                                    ovlo = game.NATO(game.Data.HistoricalUnitObj(game.Data.UnitObj(nr).Historical).Counter)
                                End If
                            End If
                        End If
                        ' HQ tints divide by 256, not 255, so Red2 = 255 gives about 0.996 rather
                        ' than 1.
                        If game.Data.RegimeObj(eri).HQSpriteOverrule = False Then
                            fa = (game.Data.RegimeObj(eri).Red2) / 256
                            fb = (game.Data.RegimeObj(eri).Green2) / 256
                            fc = (game.Data.RegimeObj(eri).Blue2) / 256
                        Else
                            fa = 1
                            fb = 1
                            fc = 1
                        End If

                        If rel = True Or game.EditObj.PrefMinimalistCounter = True Then
                            If game.Data.Turn = game.Data.UnitObj(nr).Regime And (game.Data.UnitObj(nr).DidMove = True Or game.Data.UnitObj(nr).DidAttack = True) And game.EditObj.PrefMinimalistCounter = False Then
                                ' With RuleVar(847) = 1 the HQ sprite shifts 2 pixels left and 2
                                ' down; the rel, moved and minimalist rules match those used for
                                ' the other symbols.
                                If game.Data.RuleVar(847) = 1 Then
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx - 2, 2 + ty + bl, -1 + fa / 1.2, -1 + fb / 1.2, -1 + fc / 1.2, 1.0F)
                                Else
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx, ty + bl, -1 + fa / 1.2, -1 + fb / 1.2, -1 + fc / 1.2, 1.0F)
                                End If
                            Else
                                If game.Data.RuleVar(847) = 1 Then
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx - 2, 2 + ty + bl, -1 + fa, -1 + fb, -1 + fc, 1.0F)
                                Else
                                    DrawMod.Draw(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx, ty + bl, -1 + fa, -1 + fb, -1 + fc, 1.0F)
                                End If
                            End If
                        Else
                            If game.Data.RuleVar(847) = 1 Then
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx - 2, 2 + ty + bl, -1 + fa, -1 + fb, -1 + fc, 0.5F)
                            Else
                                DrawMod.Draw(g2, BitmapStore.GetBitmap(ovlo, -1), gl + tx, ty + bl, -1 + fa, -1 + fb, -1 + fc, 0.5F)
                            End If
                        End If
                    End If
                End If
            Else

                ' At low recon no symbol is drawn; only fa, fb and fc are set, for use by the text
                ' colour.
                Regimenr = game.Data.UnitObj(nr).Regime
                If Regimenr > -1 Then
                    If game.Data.UnitObj(nr).IsHQ Then
                        If game.Data.RegimeObj(eri).HQSpriteOverrule = False Then
                            fa = (game.Data.RegimeObj(eri).Red2) / 256
                            fb = (game.Data.RegimeObj(eri).Green2) / 256
                            fc = (game.Data.RegimeObj(eri).Blue2) / 256
                        Else
                            fa = 1
                            fb = 1
                            fc = 1
                        End If
                    Else
                        If game.Data.SFTypeObj(drawmiddle).SymbolOverrule = True Then
                            fa = 1
                            fb = 1
                            fc = 1
                        Else
                            fa = (game.Data.RegimeObj(eri).Red2) / 255
                            fb = (game.Data.RegimeObj(eri).Green2) / 255
                            fc = (game.Data.RegimeObj(eri).Blue2) / 255
                        End If
                    End If
                End If

            End If
            ' The power number is drawn only when RuleVar(847) is below 1. The text colour is
            ' recomputed here from eri, HQ or heaviest type, and overrides any tint set above.
            If game.Data.RuleVar(847) < 1 Then

                If game.Data.UnitObj(nr).IsHQ Then
                    If game.Data.RegimeObj(eri).HQSpriteOverrule = False Then
                        fa = (game.Data.RegimeObj(eri).Red2) / 256
                        fb = (game.Data.RegimeObj(eri).Green2) / 256
                        fc = (game.Data.RegimeObj(eri).Blue2) / 256
                    Else
                        fa = 1
                        fb = 1
                        fc = 1
                    End If
                Else
                    If drawmiddle > -1 Then
                        If game.Data.SFTypeObj(drawmiddle).SymbolOverrule = True Then
                            fa = 1
                            fb = 1
                            fc = 1
                        Else
                            fa = (game.Data.RegimeObj(eri).Red2) / 255
                            fb = (game.Data.RegimeObj(eri).Green2) / 255
                            fc = (game.Data.RegimeObj(eri).Blue2) / 255
                        End If
                    Else
                        fa = (game.Data.RegimeObj(eri).Red2) / 255
                        fb = (game.Data.RegimeObj(eri).Green2) / 255
                        fc = (game.Data.RegimeObj(eri).Blue2) / 255
                    End If
                End If
                ' At cg.x = 2, cg.y goes into GetPower; otherwise -1 is passed along with the
                ' caller's FullRecon.
                If cg.x = 2 Then
                    If game.Data.RuleVar(847) = 1 Then
                        reco = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, cg.y, False, True)
                    Else
                        reco = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, cg.y, False, False)
                    End If
                Else
                    If game.Data.RuleVar(847) = 1 Then
                        reco = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, True)
                    Else
                        reco = game.HandyFunctionsObj.GetPower(nr, game.Data.Turn, False, False, True, -1, FullRecon, False)
                    End If
                End If
                txt = Trim(Str(reco))
                ' Insufficient recon (cg.x below 2) or a negative power shows "?" instead of a
                ' number.
                If cg.x < 2 Or reco < 0 Then txt = "?"

                stf = g2.MeasureString(txt, game.VicFont6)


                ' Horizontal placement: one character at x 7, two at x 4, longer text centred as 2
                ' + 8 − width/2. A width of 14 gives 3, and CInt rounds halves to even.
                Select Case txt.Length
                    Case Is <= 1

                        x = 7
                    Case Is <= 2

                        x = 4
                    Case Else
                        x = CInt(2 + (8 - (stf.Width / 2)))
                End Select

                ' Channels are capped at 1 so that the value × 255 stays within Color.FromArgb's
                ' range. Text is at alpha 255 when rel is set and 128 otherwise, with a second
                ' colour of black at alpha 196.
                If fa > 1 Then fa = 1
                If fb > 1 Then fb = 1
                If fc > 1 Then fc = 1
                If rel = True Then
                    DrawMod.DrawTextVic3(g2, txt, game.VicFont6, tx + x, ty + 9, Color.FromArgb(255, CInt(fa * 255), CInt(fb * 255), CInt(fc * 255)), Color.FromArgb(196, 0, 0, 0))
                Else
                    DrawMod.DrawTextVic3(g2, txt, game.VicFont6, tx + x, ty + 9, Color.FromArgb(128, CInt(fa * 255), CInt(fb * 255), CInt(fc * 255)), Color.FromArgb(196, 0, 0, 0))
                End If
            End If
        Else
            If OverruleHis > -1 And OverrulePower <> -9999 And game.Data.RuleVar(344) = 1 Then
            End If
        End If

        ' Shared-historical frame, drawn only when this unit has a historical and a unit is
        ' selected. Under RuleVar(976) = 1 it marks units sharing the selected non-HQ unit's HQ,
        ' or this unit when it is that HQ; otherwise it marks units with the selected unit's
        ' historical, but only if that historical has more than one sub unit.
        If game.EditObj.ShowSameHistorical AndAlso (game.Data.UnitObj(nr).Historical > -1 And game.EditObj.UnitSelected > -1) Then
            If game.Data.RuleVar(976) = 1 Then
                If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = False AndAlso ((game.Data.UnitObj(nr).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ) Or (game.Data.UnitObj(game.EditObj.UnitSelected).HQ = nr)) Then
                    DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 255, 255, 255, 172, 2)
                End If
            Else
                If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 AndAlso game.Data.UnitObj(nr).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical AndAlso game.HandyFunctionsObj.GetHistoricalsSubUnitCount(game.Data.UnitObj(game.EditObj.UnitSelected).Historical) > 1 Then
                    DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 255, 255, 255, 172, 2)
                End If
            End If
        End If
        ' Marks units directly under the selected HQ with the same white 16x16 frame, two pixels
        ' thick at alpha 172.
        If game.EditObj.ShowUnderHQ AndAlso game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ AndAlso game.Data.UnitObj(nr).HQ = game.EditObj.UnitSelected Then
            fa = 255
            fb = 255
            fc = 255
            DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, fa, fb, fc, 172, 2)
        End If

        ' For own units, when RuleVar(983) is above 0, a thin red frame marks units that fail
        ' CheckIfInCorrectFrontzone at their RealX, RealY position; hasUnderHQ only holds the
        ' result of that check.
        If OverruleHis = -1 AndAlso game.Data.RuleVar(983) > 0 AndAlso game.Data.Turn = game.Data.UnitObj(nr).Regime Then
            hasUnderHQ = game.HandyFunctionsObj.CheckIfInCorrectFrontzone(nr, game.Data.UnitObj(nr).RealX(game), game.Data.UnitObj(nr).RealY(game))
            If hasUnderHQ Then
            Else
                DrawMod.DrawRectangle(g2, tx + 1, ty + 1, 16, 16, 255, 0, 0, 172, 1)
            End If
        End If
        ' Only a Graphics created here is disposed; the caller keeps ownership of toG. The
        ' returned bitmap is the shared tmpbmp2b field itself, so the next call without toG clears
        ' and redraws that same bitmap.
        If IsNothing(toG) Then
            g2.Dispose()
            DrawUnitSmall = tmpbmp2b
        End If
    End Function

End Class
