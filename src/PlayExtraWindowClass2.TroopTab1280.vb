' Draws the troop tab of the selected unit onto the supplied Graphics, as one picture card per
' subformation group across a width of 580 pixels on a 1280-wide screen plus any extra screen
' width. TroopTab1280 first works out how much the viewer may see (recon level in z) and adds the
' merged/split toggle. It then chooses how many leading groups fit as large 280-pixel cards, with
' the rest drawn as 140-pixel half cards stacked two per column. Each card gets a scene or sprite,
' a count and name header, optional attack and defence modifiers, a national icon, and a mouse
' region whose tooltip lists every subformation in that group. Card position carries over between
' iterations in ix, iy and ForAll4, so each card's place depends on the card drawn before it;
' split mode ends with page arrows and a page counter driven by pageNr.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.Web
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass
    Sub TroopTab1280(ByVal g As Graphics)
        Dim f As Font
        Dim unitHealthValue As Single
        Dim si As SizeF
        Dim s As String
        Dim ix As Integer
        Dim iy As Integer
        Dim ia As Integer = 0
        ' Vertical offset added to both card rows: the top row sits at 5 + layer and the bottom
        ' half-card row at 72 + layer.
        Dim layer As Integer = 5
        Dim z As Coordinate
        Dim p As Integer
        Dim te As Integer
        Dim t As Integer
        Dim i As Integer
        Dim sf As Integer
        Dim ty As Integer
        Dim u As Integer
        Dim pe As Integer
        Dim qty As Integer
        Dim sfidnr As Integer
        Dim pho As Integer
        Dim townx As Integer
        Dim towny As Integer
        Dim picx As Integer
        Dim picy As Integer
        Dim sz As Integer
        Dim ra As Rectangle
        Dim ur As Rectangle
        Dim m As Integer
        Dim s1 As String
        Dim r As Integer
        Dim start As Integer
        Dim sfname As String
        Dim maxnamewidth As Integer
        Dim maxqtywidth As Integer
        Dim sagid As Integer
        Dim FullTroops As Boolean
        Dim Layers2 As Boolean
        Dim LargeCards As Integer
        Dim LargeCardsMore As Integer
        Dim MerLargeCards As Integer
        Dim LargeCards1280 As Integer
        Dim HalfCards1280 As Integer
        Dim HalfCardsPage As Integer
        Dim sl As SimpleList
        Dim highestsubnr As Integer
        Dim nrsubs As Integer
        Dim highestsubnrdisplayed As Integer
        Dim lowestsubnrdisplayed As Integer
        Dim lastsubnr As Integer
        Dim activeHighest As Boolean
        Dim ayp As Integer
        Dim c As Integer
        Dim mixedtrooptxt As String
        Dim stringall As String
        Dim trooptxt As String
        Dim renameall As Integer
        Dim sftype As Integer
        Dim subqty As Integer
        Dim nationalsprite As Integer
        Dim localSFID As Integer
        Dim localType() As Integer
        Dim localQty() As Integer
        Dim Dt As Integer
        Dim ct As Integer
        Dim tc As Single
        Dim d As Integer
        Dim transmatrix As Drawing2D.Matrix
        Dim wi As Integer
        ' Tracks the slot the next half card takes: True sends it to the top of a new column,
        ' False puts it below the previous card in the same column.
        Dim ForAll4 As Boolean
        Dim bt As TextButtonPartClass2
        ' Full knowledge (z.x = 3) applies to the player's own unit, when fog of war is off, or in
        ' round 0; otherwise the recon-minus-hide result decides, and below 2 the troop list is
        ' skipped entirely. z.y is used later as the health figure for blurred counts.
        If game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Or game.Data.FOWOn = False Or game.Data.Round = 0 Then
            z.x = 3
        Else
            z = game.HandyFunctionsObj.GetReconMinusHide(game.EditObj.UnitSelected, game.Data.Turn, False)
        End If
        m = 38
        ix = w - 40
        iy = 11
        If game.EditObj.SubformationListMode = False Then
            s = "◰"
            s1 = "Currently in merged mode. We can show multiple trooptypes as 1 illustration."
        Else
            s = "◻◻"
            s1 = "Currently in split mode. We show each trooptype in its own illustration. Even if this gives multiple pages."
        End If
        ' The mode toggle sits at the top right; its glyph and tooltip describe the mode currently
        ' active, and the part id is kept in sfid1.
        sfid1 = AddSubPart(New TextButtonPartClass2(2, s, m, s1, BackBitmap, ix, iy, False, False, 35, 13, Nothing), ix, iy, m, 35, 1)

        ' r is the width available for cards: 580 pixels on a 1280-wide screen, growing by one
        ' pixel per extra screen pixel. HalfCards1280 counts half cards per page at two per
        ' 145-pixel column; at r = 580 that is 4 columns, so 8 cards.
        r = 580 + Math.Max(0, game.ScreenWidth - 1280)
        HalfCards1280 = Math.Floor(r / 145) * 2
        HalfCardsPage = Math.Floor(r / (293))
        viewingtrooptab = True
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.PixelOffsetMode = PixelOffsetMode.HighQuality
        g.InterpolationMode = InterpolationMode.HighQualityBicubic

        'Trooplist
        If z.x >= 2 Then
            ' The list is requested with the split-mode flag; Data1 of each entry is the group
            ' (card) number that positions and pages it.
            If game.EditObj.SubformationListMode = True Then
                sl = game.HandyFunctionsObj.Get8Subformations(game.EditObj.UnitSelected, 0, True)
            Else
                sl = game.HandyFunctionsObj.Get8Subformations(game.EditObj.UnitSelected, 0, False)
            End If

            ' highestsubnr ends as the largest group number, or stays -1 for an empty list.
            highestsubnr = -1
            For c = 0 To sl.Counter
                If sl.Data1(c) > highestsubnr Then highestsubnr = sl.Data1(c)
            Next
            ' Finds how many leading groups can be large cards: trying k = lowestsubnrdisplayed +
            ' 1 large cards, the row needs k*293 pixels plus one 145-pixel column per two
            ' remaining half cards. The search stops at the first k that does not fit, and
            ' LargeCards keeps the last group index that did, or -1. Example at r = 580: groups
            ' 0..1 give 293 + 145 = 438 for k = 1 (fits, LargeCards = 0), then 586 for k = 2;
            ' groups 0..3 need 293 + 290 = 583 at k = 1, so LargeCards stays -1.
            LargeCards = -1
            lowestsubnrdisplayed = -1
            activeHighest = True
            While activeHighest = True
                activeHighest = False
                lowestsubnrdisplayed += 1
                u = (lowestsubnrdisplayed + 1) * 293 + Math.Ceiling((highestsubnr + 1 - (lowestsubnrdisplayed + 1)) / 2) * 145
                If u <= r Then
                    LargeCards = lowestsubnrdisplayed
                    activeHighest = True
                End If
                If lowestsubnrdisplayed >= highestsubnr Then Exit While
            End While
            ' These two are reused from here on for the group numbers actually drawn on this page;
            ' -1 means none drawn yet.
            lastsubnr = -1
            lowestsubnrdisplayed = -1
            highestsubnrdisplayed = -1
            ' pageNr falls back to 1 when below 1 or when its first group would lie past the last
            ' group; this check uses HalfCards1280 in either mode.
            If pageNr < 1 Then pageNr = 1
            If (pageNr - 1) * HalfCards1280 > highestsubnr Then pageNr = 1
            ix = 720
            ' Without large cards the second half card must go below the first, so ForAll4 starts
            ' False; with large cards the card after the last large one is placed by the
            ' LargeCards branch instead.
            ForAll4 = True
            If LargeCards = -1 Then ForAll4 = False
            ' Marks for drawing any inner entry whose group number is strictly above its
            ' predecessor's and strictly below its successor's; the first and last entries keep
            ' whatever Data2 the list came with.
            For c = 1 To sl.Counter - 1
                If sl.Data1(c) > sl.Data1(c - 1) And sl.Data1(c) < sl.Data1(c + 1) Then sl.Data2(c) = 1
            Next
            ' The first card column starts at x = 670, and later cards move right from here.
            ix = 670
            For c = 0 To sl.Counter
                If sl.Data2(c) = 1 Then
                    'Must we print the current sub?
                    ayp = sl.Data1(c)
                    ' lastsubnr records the highest group met on any page, which later drives the
                    ' down arrow and the page count.
                    If ayp > lastsubnr Then lastsubnr = ayp
                    ' Merged mode pages by a fixed 8 groups and split mode by the width-derived
                    ' HalfCards1280. A group is drawn only inside this page's half-open range; for
                    ' example, page 2 with 8 per page covers groups 8 to 15.
                    Dim cardsPerPage As Integer = 8
                    If game.EditObj.SubformationListMode Then cardsPerPage = HalfCards1280
                    If ayp >= cardsPerPage * (pageNr - 1) And ayp < cardsPerPage * pageNr Then
                        If lowestsubnrdisplayed = -1 Then lowestsubnrdisplayed = ayp
                        If ayp > highestsubnrdisplayed Then highestsubnrdisplayed = ayp
                        iy = 5 + layer
                        ' The first card of a page keeps the current ix and the top row. After a
                        ' large card (LargeCards >= ayp - 1) the next card steps 285 pixels (280
                        ' wide plus gap); after a half card it either fills the bottom slot of the
                        ' same column or steps 142 pixels to a new column. With LargeCards = 0:
                        ' group 1 at x 955 top, group 2 at 955 bottom, group 3 at 1097 top.
                        If ayp > cardsPerPage * (pageNr - 1) Then
                            If LargeCards >= ayp - 1 Then
                                iy = 5 + layer
                                ix += 285
                                ForAll4 = False
                            Else
                                If ForAll4 = True Then
                                    ForAll4 = False
                                    ix += 142
                                    iy = 5 + layer
                                Else
                                    ForAll4 = True
                                    iy = 72 + layer
                                End If
                            End If

                        End If
                        ' The picture sprite comes from the troop type. It is replaced by the
                        ' type's extra sprite whose code matches the regime's ExtraGraphicUse, or,
                        ' when the regime sets none, the people's; with several matches the last
                        ' one in the list wins.
                        sfidnr = sl.Id(c)
                        sf = game.Data.SFObj(sfidnr).Type
                        pe = game.Data.SFObj(sfidnr).People
                        sagid = game.Data.SFTypeObj(sf).PicSpriteID
                        If game.Data.RegimeObj(game.Data.UnitObj(game.EditObj.UnitSelected).Regime).ExtraGraphicUse > -1 Then
                            For u = 0 To game.Data.SFTypeObj(sf).ExtraCounter
                                If game.Data.SFTypeObj(sf).ExtraCode(u) = game.Data.RegimeObj(game.Data.UnitObj(game.EditObj.UnitSelected).Regime).ExtraGraphicUse Then sagid = game.Data.SFTypeObj(sf).ExtraPicSpriteID(u)
                            Next
                        ElseIf game.Data.PeopleObj(pe).ExtraGraphicUse > -1 Then
                            For u = 0 To game.Data.SFTypeObj(sf).ExtraCounter
                                If game.Data.SFTypeObj(sf).ExtraCode(u) = game.Data.PeopleObj(pe).ExtraGraphicUse Then sagid = game.Data.SFTypeObj(sf).ExtraPicSpriteID(u)
                            Next
                        End If

                        ' Foreign units under fog with recon below 3 get a blurred count. The
                        ' factor is h + Rnd * 2(1 - h), where h is z.y over RuleVar(56) -
                        ' RuleVar(55), so it lies in [h, 2 - h). With h = 0.5 and 10 troops the
                        ' shown count is 5 to 14, and never below 1.
                        qty = game.Data.SFObj(sfidnr).Qty
                        If z.x < 3 AndAlso (game.Data.FOWOn = True And game.Data.UnitObj(game.EditObj.UnitSelected).Regime <> game.Data.Turn) Then
                            game.HandyFunctionsObj.RandomizeForUnit(game.EditObj.UnitSelected, sl.Id(c))
                            If z.x = 2 Then
                                'Blur
                                game.HandyFunctionsObj.RandomizeForUnit(game.EditObj.UnitSelected, sl.Id(c))
                                unitHealthValue = z.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                                Dim unitHealth2 As Single = (1 - unitHealthValue) * 2
                                Dim unitHealth As Single = VBMath.Rnd * unitHealth2 + unitHealthValue
                                qty = Int(unitHealth * qty)
                                If qty < 1 Then qty = 1
                                ' Randomize() without an argument reseeds from the system timer,
                                ' so the generator state left by RandomizeForUnit does not carry
                                ' over to later random draws.
                                VBMath.Randomize()
                            End If
                        End If
                        ' Data3 chooses the label. 0 shows the troop type, with the count scaled
                        ' by a positive Ratio and the name replaced by a matching extra name only
                        ' when ModelID <= 0. 1 with a reinforcement type shows that type, and
                        ' anything else shows the unit group name from TempString at offset 400;
                        ' in those two cases Data4 replaces the count worked out above, blurred or
                        ' not.
                        If sl.Data3(c) = 0 Then
                            'Unit type
                            If game.Data.SFTypeObj(sf).Ratio > 0 Then qty *= game.Data.SFTypeObj(sf).Ratio
                            s = game.Data.SFTypeObj(sf).Name
                            If game.Data.SFTypeObj(sf).ModelID <= 0 Then
                                'Model.
                                If game.Data.RegimeObj(game.Data.UnitObj(game.EditObj.UnitSelected).Regime).ExtraGraphicUse > -1 Then
                                    For u = 0 To game.Data.SFTypeObj(sf).ExtraCounter
                                        If game.Data.SFTypeObj(sf).ExtraCode(u) = game.Data.RegimeObj(game.Data.UnitObj(game.EditObj.UnitSelected).Regime).ExtraGraphicUse Then
                                            s = game.Data.SFTypeObj(sf).ExtraName(u)
                                        End If
                                    Next
                                ElseIf game.Data.PeopleObj(game.Data.SFObj(sfidnr).People).ExtraGraphicUse > -1 Then
                                    For u = 0 To game.Data.SFTypeObj(sf).ExtraCounter
                                        If game.Data.SFTypeObj(sf).ExtraCode(u) = game.Data.PeopleObj(game.Data.SFObj(sfidnr).People).ExtraGraphicUse Then
                                            s = game.Data.SFTypeObj(sf).ExtraName(u)
                                        End If
                                    Next
                                End If
                            End If
                        ElseIf sl.Data3(c) = 1 And game.Data.SFTypeObj(sf).ReinforcementType > -1 Then
                            'Reinforcement Type 
                            s = game.Data.ReinfName(game.Data.SFTypeObj(sf).ReinforcementType)
                            qty = sl.Data4(c)
                        Else
                            'Unit Group.
                            s = game.Data.TempString(game.Data.SFTypeObj(sf).UnitGroup + 400)
                            qty = sl.Data4(c)

                        End If

                        ' Half-card geometry is 140 by 67 with the troop art 82 high; large cards
                        ' double to 280 by 135. Drawing is clipped to the card so scene layers and
                        ' sprites stay inside it.
                        sz = 140
                        pho = 67
                        Dim imageY As Integer = 200
                        Dim imageY1 As Integer = 40
                        ty = 82
                        townx = 0
                        towny = -5
                        If LargeCards >= ayp Then
                            sz = 280
                            pho = 135
                            ty = 165
                            imageY1 = 40
                            imageY = 200
                            townx = 0
                            towny = -10
                            g.SetClip(New Rectangle(ix, iy, sz, 135))
                        Else
                            g.SetClip(New Rectangle(ix, iy, sz, pho))
                        End If
                        g.SmoothingMode = SmoothingMode.AntiAlias
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic
                        ' Names longer than 20 characters are cut to 20 and marked with a trailing
                        ' dot.
                        If s.Length > 20 Then s = Left(s, 20) & "."


                        'Draw the troop.
                        If game.Data.RuleVar(845) > 0 Then
                            Dim shaderOnScreen As Boolean = False

                            If game.Data.RuleVar(491) > 0 And game.Data.Product >= 6 Then
                                shaderOnScreen = True
                                t = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                                If game.Data.LandscapeTypeObj(t).NewGfxSkyEventPic < 0 Then shaderOnScreen = False
                            End If


                            ' With RuleVar(845) set, the card is a layered scene from the
                            ' landscape of the selected hex: sky, background and weather
                            ' background, then the troop, then foreground and weather foreground.
                            ' Each layer is a 420 by 200 cell from column picx and row picy of a
                            ' 420 by 240 grid in the event picture, starting 40 pixels down,
                            ' stretched over the card; an index of -1 skips that layer.
                            t = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                            u = game.Data.LandscapeTypeObj(t).NewGfxSkyEventPic
                            picx = game.Data.LandscapeTypeObj(t).NewGfxSkyX
                            picy = game.Data.LandscapeTypeObj(t).NewGfxSkyY
                            If u > -1 Then DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(u), 0), New Rectangle(picx * 420, picy * 240 + imageY1, 420, imageY), New Rectangle(ix, iy + townx, sz, pho))

                            u = game.Data.LandscapeTypeObj(t).NewGfxBackgroundEventPic
                            picx = game.Data.LandscapeTypeObj(t).NewGfxBackgroundX
                            picy = game.Data.LandscapeTypeObj(t).NewGfxBackgroundY
                            If u > -1 Then DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(u), 0), New Rectangle(picx * 420, picy * 240 + imageY1, 420, imageY), New Rectangle(ix, iy + townx, sz, pho))

                            u = game.Data.LandscapeTypeObj(t).NewGfxWeatherBackgroundEventPic
                            picx = game.Data.LandscapeTypeObj(t).NewGfxWeatherBackgroundX
                            picy = game.Data.LandscapeTypeObj(t).NewGfxWeatherBackgroundY
                            If u > -1 Then DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(u), 0), New Rectangle(picx * 420, picy * 240 + imageY1, 420, imageY), New Rectangle(ix, iy + townx, sz, pho))

                            ' The scene uses the sideways sprite, so any extra picture chosen
                            ' above does not apply here.
                            sagid = game.Data.SFTypeObj(sf).SidewaysSpriteID
                            If game.Data.RegimeObj(game.Data.UnitObj(game.EditObj.UnitSelected).Regime).Mirror = True Then
                                ' Matrix methods prepend by default, so the translate runs first
                                ' and the net map is x' = 2*ix + sz - x, flipping the card in
                                ' place; with ix = 670 and sz = 140, x 670 maps to 810 and 810 to
                                ' 670. The transform is reset right after, so later drawing is not
                                ' flipped.
                                transmatrix = New Drawing2D.Matrix()
                                transmatrix.Scale(-1, 1)
                                transmatrix.Translate(-(2 * ix + sz), 0)
                                g.Transform = transmatrix
                                DrawMod.DrawWithArtCode(g, BitmapStore.GetBitmap(sagid, 0), 420, 240, sf, pe, ix, iy + townx + towny, sz, ty)
                                g.ResetTransform()
                            Else
                                DrawMod.DrawWithArtCode(g, BitmapStore.GetBitmap(sagid, 0), 420, 240, sf, pe, ix, iy + townx + towny, sz, ty)
                            End If


                            t = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                            u = game.Data.LandscapeTypeObj(t).NewGfxForegroundEventPic
                            picx = game.Data.LandscapeTypeObj(t).NewGfxForegroundX
                            picy = game.Data.LandscapeTypeObj(t).NewGfxForegroundY
                            If u > -1 Then DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(u), 0), New Rectangle(picx * 420, picy * 240 + imageY1, 420, imageY), New Rectangle(ix, iy + townx, sz, pho))

                            u = game.Data.LandscapeTypeObj(t).NewGfxWeatherForegroundEventPic
                            picx = game.Data.LandscapeTypeObj(t).NewGfxWeatherForegroundX
                            picy = game.Data.LandscapeTypeObj(t).NewGfxWeatherForegroundY
                            If u > -1 Then DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(game.Data.EventPicNr(u), 0), New Rectangle(picx * 420, picy * 240 + imageY1, 420, imageY), New Rectangle(ix, iy + townx, sz, pho))
                        Else
                            ' Without scenes the whole picture sprite is stretched over the card.
                            DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(sagid, 0), New Rectangle(0, 0, BitmapStore.GetWidth(sagid, 0), BitmapStore.Getheight(sagid, 0)), New Rectangle(ix, iy + townx, sz, pho))
                        End If


                        'Everything for this subformation.
                        'Set the total name and the full tooltip.
                        mixedtrooptxt = ""
                        ' Every entry sharing this card's group number adds a bullet line with its
                        ' own count (blurred and ratio-scaled like the card count), type and
                        ' people; XP and RDN appear only on the owner's turn. Scanning downward
                        ' leaves trooptxt holding the name of the lowest-index member.
                        stringall = ""
                        trooptxt = ""
                        p = 0
                        sftype = 0
                        For d = sl.Counter To 0 Step -1
                            If sl.Data1(c) = sl.Data1(d) Then
                                If p > 0 Then
                                    stringall += vbCrLf
                                End If
                                p += 1
                                sftype = game.Data.SFObj(sl.Id(d)).Type
                                subqty = game.Data.SFObj(sl.Id(d)).Qty
                                If z.x < 3 AndAlso (game.Data.FOWOn = True And game.Data.UnitObj(game.EditObj.UnitSelected).Regime <> game.Data.Turn) Then
                                    game.HandyFunctionsObj.RandomizeForUnit(game.EditObj.UnitSelected, sl.Id(d))
                                    If z.x = 2 Then
                                        'Blur
                                        game.HandyFunctionsObj.RandomizeForUnit(game.EditObj.UnitSelected, sl.Id(d))
                                        unitHealthValue = z.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                                        Dim unitHealth2 As Single = (1 - unitHealthValue) * 2
                                        Dim unitHealth As Single = VBMath.Rnd * unitHealth2 + unitHealthValue
                                        subqty = Int(unitHealth * subqty)
                                        If subqty < 1 Then subqty = 1
                                        VBMath.Randomize()
                                    End If
                                End If
                                If game.Data.SFTypeObj(sftype).Ratio > 0 Then subqty *= game.Data.SFTypeObj(sftype).Ratio
                                trooptxt = game.Data.SFTypeObj(sftype).Name
                                stringall += "•" & subqty.ToString & "x " & game.Data.SFTypeObj(sftype).Name & " (" & game.Data.PeopleObj(game.Data.SFObj(sl.Id(d)).People).Name & ")"
                                If game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                                    stringall += " have " & game.Data.SFObj(sl.Id(d)).Xp.ToString & " XP and " & game.Data.SFObj(sl.Id(d)).Rdn.ToString & " RDN."
                                End If
                            End If
                        Next
                        ' p counts the group's members; more than one makes the title Mixed Troops
                        ' and adds the merged glyph to a large card's name.
                        renameall = p
                        If p > 1 Then
                            'Mixed Troops
                            mixedtrooptxt = "Mixed Troops"
                            stringall += vbCrLf & vbCrLf & "Click to get more information on the top listed troops."
                        Else
                            'These Troops.
                            mixedtrooptxt = trooptxt
                            stringall += vbCrLf & vbCrLf & "Click to get more information on these troops."
                        End If

                        ' The large card header shows the count in the small font, then the name,
                        ' with the name width capped so that count plus name stay within 190
                        ' pixels; the frame's header tab is sized to that width plus 25.
                        If ayp <= LargeCards Then
                            s1 = Trim(Str(qty)) & "x"
                            si = g.MeasureString(s1, game.BradatroFont6)
                            ia = si.Width
                            If renameall > 1 Then s = s & " ◰"
                            si = g.MeasureString(s, game.BradatroFont8)
                            u = si.Width
                            If ia + u > 190 Then u = 190 - ia
                            DrawMod.DrawDc4TroopFrame(OwnBitmap, BackBitmap, g, ix - 1, iy - 2, sz + 2, 139, ia + u + 5 + 20, 24)
                            DrawMod.DrawTextColouredBradatro(g, s1, game.BradatroFont6, ix - 1 + 20, iy + 2, Color.White, False)
                            DrawMod.DrawTextColouredBradatro(g, s, game.BradatroFont8, ix - 1 + 20 + ia, iy + 4, Color.White, False)

                            'Display troop modifications.
                            If z.x = 3 Then
                                ' Modifiers appear only at full recon, and zero values draw
                                ' nothing. Str puts a leading space before positive numbers, which
                                ' Trim removes; the plus sign is added by hand, while negatives
                                ' already carry their minus.
                                If game.Data.SFObj(sfidnr).OffMod > 0 Then
                                    s1 = "+" & Trim(Str(game.Data.SFObj(sfidnr).OffMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, ix + 11, iy + 35 + 2, 40, 16, Color.Red, Color.DarkRed)
                                    DrawMod.DrawTextColouredBradatro(g, s1, game.BradatroFont4, ix + 11, iy + 35, Color.White, False)
                                ElseIf game.Data.SFObj(sfidnr).OffMod < 0 Then
                                    s1 = Trim(Str(game.Data.SFObj(sfidnr).OffMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, ix + 11, iy + 35 + 2, 40, 16, Color.Red, Color.DarkRed)
                                    DrawMod.DrawTextColouredBradatro(g, s1, game.BradatroFont4, ix + 11, iy + 35, Color.White, False)
                                End If
                                If game.Data.SFObj(sfidnr).DefMod > 0 Then
                                    s1 = "+" & Trim(Str(game.Data.SFObj(sfidnr).DefMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, ix + 11, iy + 55 + 2, 40, 16, Color.Blue, Color.DarkBlue)
                                    DrawMod.DrawTextColouredBradatro(g, s1, game.BradatroFont4, ix + 11, iy + 55, Color.White, False)
                                ElseIf game.Data.SFObj(sfidnr).DefMod < 0 Then
                                    s1 = Trim(Str(game.Data.SFObj(sfidnr).DefMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, ix + 11, iy + 55 + 2, 40, 16, Color.Blue, Color.DarkBlue)
                                    DrawMod.DrawTextColouredBradatro(g, s1, game.BradatroFont4, ix + 11, iy + 55, Color.White, False)
                                End If

                            End If

                            ' A people using the transparent placeholder file falls back to the
                            ' regime's icon, and a historical unit with UsePeopleGfx set overrides
                            ' both.
                            If game.Data.PeopleObj(game.Data.SFObj(sfidnr).People).NationalFileName = "systemgraphics/trans.bmp" Then
                                nationalsprite = game.Data.RegimeObj(game.Data.UnitObj(game.EditObj.UnitSelected).Regime).NationalIconSprite
                            Else
                                nationalsprite = game.Data.PeopleObj(game.Data.SFObj(sfidnr).People).NationalSpriteID
                            End If
                            If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).UsePeopleGfx > -1 Then
                                    nationalsprite = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).UsePeopleGfx).NationalSpriteID
                                End If
                            End If
                            DrawMod.DrawScaled(g, BitmapStore.GetBitmap(nationalsprite, 1), ix + 1, iy + 5, 16, 16, False)
                            ' The region covers the whole large card and is tagged with 99000 plus
                            ' the id of the entry that represents the card.
                            AddMouse(New Rectangle(ix, iy, sz, pho + townx), mixedtrooptxt, stringall, 99000 + sl.Id(c), -1)
                        Else
                            ' Half cards show only the count, in the larger font; the name appears
                            ' only as the tooltip title.
                            s1 = Trim(Str(qty)) & "x"
                            si = g.MeasureString(s1, game.BradatroFont8)
                            ia = si.Width
                            DrawMod.DrawDc4TroopFrame(OwnBitmap, BackBitmap, g, ix - 1, iy - 2, sz + 2, 72, 20 + ia, 14)
                            DrawMod.DrawTextColouredBradatro(g, s1, game.BradatroFont8, ix - 1 + 20, iy, Color.White, False)

                            'Display troop modifications.
                            If z.x = 3 Then
                                If game.Data.SFObj(sfidnr).OffMod > 0 Then
                                    s1 = "+" & Trim(Str(game.Data.SFObj(sfidnr).OffMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, ix + 9, iy + 22 + 2, 40, 16, Color.Red, Color.DarkRed)
                                    DrawMod.DrawTextColouredBradatro(g, s1, game.BradatroFont4, ix + 9, iy + 22, Color.White, False)
                                ElseIf game.Data.SFObj(sfidnr).OffMod < 0 Then
                                    s1 = Trim(Str(game.Data.SFObj(sfidnr).OffMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, ix + 9, iy + 22 + 2, 40, 16, Color.Red, Color.DarkRed)
                                    DrawMod.DrawTextColouredBradatro(g, s1, game.BradatroFont4, ix + 9, iy + 22, Color.White, False)
                                End If
                                If game.Data.SFObj(sfidnr).DefMod > 0 Then
                                    s1 = "+" & Trim(Str(game.Data.SFObj(sfidnr).DefMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, ix + 9, iy + 22 + 18 + 2, 40, 16, Color.Blue, Color.DarkBlue)
                                    DrawMod.DrawTextColouredBradatro(g, s1, game.BradatroFont4, ix + 9, iy + 22 + 18, Color.White, False)
                                ElseIf game.Data.SFObj(sfidnr).DefMod < 0 Then
                                    s1 = Trim(Str(game.Data.SFObj(sfidnr).DefMod)) & "%"
                                    DrawMod.DrawBlockGradient2(g, ix + 9, iy + 22 + 18 + 2, 40, 16, Color.Blue, Color.DarkBlue)
                                    DrawMod.DrawTextColouredBradatro(g, s1, game.BradatroFont4, ix + 9, iy + 22 + 18, Color.White, False)
                                End If

                            End If
                            If game.Data.PeopleObj(game.Data.SFObj(sfidnr).People).NationalFileName = "systemgraphics/trans.bmp" Then
                                nationalsprite = game.Data.RegimeObj(game.Data.UnitObj(game.EditObj.UnitSelected).Regime).NationalIconSprite
                            Else
                                nationalsprite = game.Data.PeopleObj(game.Data.SFObj(sfidnr).People).NationalSpriteID
                            End If
                            If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).UsePeopleGfx > -1 Then
                                    nationalsprite = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).UsePeopleGfx).NationalSpriteID
                                End If
                            End If
                            ' Half cards draw the icon at its native size instead of scaling it to
                            ' 16 by 16.
                            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(nationalsprite, 1), ix + 1, iy + 1)

                            ' The half-card mouse region is 72 high, slightly taller than the
                            ' 67-pixel card.
                            AddMouse(New Rectangle(ix, iy, sz, 72), mixedtrooptxt, stringall, 99000 + sl.Id(c), -1)
                        End If
                    End If
                End If
            Next
            ' The clip is restored to the whole bitmap so later drawing is not confined to the
            ' last card.
            g.SetClip(New Rectangle(0, 0, OwnBitmap.Width, OwnBitmap.Height))
            'SetSubformations
            If game.EditObj.SubformationListMode = True Then
                ' Page arrows exist only in split mode: down when a group beyond the last drawn
                ' one exists, up when this page did not start at group 0.
                Dim slideOnNextPage As Boolean = False
                If lastsubnr > highestsubnrdisplayed Then
                    m = 38
                    ix = w - 40
                    iy = 110
                    s = "▼"
                    slideOnNextPage = True
                    s1 = "Scroll down a page."
                    sfid3 = AddSubPart(New TextButtonPartClass2(2, s, m, s1, BackBitmap, ix, iy, False, False, 35, 13, Nothing), ix, iy, m, 35, 1)
                End If
                If lowestsubnrdisplayed > 0 Then
                    m = 38
                    ix = w - 40
                    iy = 50
                    slideOnNextPage = True
                    s = "▲"
                    s1 = "Scroll up a page."
                    sfid2 = AddSubPart(New TextButtonPartClass2(2, s, m, s1, BackBitmap, ix, iy, False, False, 35, 13, Nothing), ix, iy, m, 35, 1)
                End If
                ' When either arrow shows, a page counter is drawn, and the missing arrow is added
                ' with its fifth argument True under sfid3b or sfid2b, so both arrow spots are
                ' filled. Total pages = ceil((lastsubnr + 1) / HalfCards1280); groups 0..11 at 8
                ' per page give 2.
                If slideOnNextPage = True Then
                    ix = w - 20
                    iy = 87

                    t = Math.Ceiling((lastsubnr + 1) / HalfCards1280)

                    DrawMod.DrawTextColouredBradatroCenter(g, pageNr.ToString & "/" & t.ToString, game.BradatroFont3, ix, iy, Color.White, False)

                    If lastsubnr <= highestsubnrdisplayed Then
                        m = 38
                        ix = w - 40
                        iy = 110
                        s = "▼"
                        slideOnNextPage = True
                        s1 = "Scroll down a page."
                        sfid3b = AddSubPart(New TextButtonPartClass2(2, s, m, s1, BackBitmap, ix, iy, True, False, 35, 13, Nothing), ix, iy, m, 35, 1)
                    End If
                    ' lowestsubnrdisplayed is still -1 when nothing was drawn on this page, which
                    ' also leads here.
                    If lowestsubnrdisplayed <= 0 Then
                        m = 38
                        ix = w - 40
                        iy = 50
                        slideOnNextPage = True
                        s = "▲"
                        s1 = "Scroll up a page."
                        sfid2b = AddSubPart(New TextButtonPartClass2(2, s, m, s1, BackBitmap, ix, iy, True, False, 35, 13, Nothing), ix, iy, m, 35, 1)
                    End If
                End If
            End If

        End If

    End Sub
End Class
