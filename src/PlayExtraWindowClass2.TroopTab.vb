' Draws the troops tab for the selected unit onto a Graphics surface, either as a grid of picture
' cards or as three filter lists. TroopTab hands off to TroopTab1280 when rule variable 701 is
' set. Otherwise it first works out how much the current player may see of the unit: below recon
' level 2 it draws nothing, at level 2 it estimates troop counts, and only at level 3 does it add
' the EP, combat modifier and airfield badges. In card mode, each flagged entry from
' Get8Subformations becomes a layered sideways picture in slots 0 to 7 of a four-by-two grid, and
' passenger units fill the slots after the highest one used. Every card registers a clickable area
' through AddMouse, while list mode instead builds reinforcement-type, people and troop
' ListSubPartClass parts whose selections come from the detailnr, detailnr3 and detailnr2Top
' fields.
Imports System.Drawing.Drawing2D

Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' deltaX and deltaY shift every card and passenger slot in card mode; list mode ignores them
    ''' and places its lists from the centred base position alone.
    ''' </summary>
    Sub TroopTab(ByVal g As Graphics, Optional ByVal deltaX As Integer = 0, Optional ByVal deltaY As Integer = 0)

        ' When rule variable 701 is above zero the whole tab is drawn by TroopTab1280 and nothing
        ' below runs, so viewingtrooptab and the smoothing settings are not touched by this method
        ' on that path.
        If game.Data.RuleVar(701) > 0 Then
            TroopTab1280(g)
            Exit Sub
        End If

        Dim c As Integer
        Dim d As Integer
        Dim e As Integer
        Dim f As Integer
        Dim h As Integer
        Dim i As Integer
        Dim j As Single
        Dim k As Integer
        Dim m As Integer
        Dim q As Integer
        Dim r1 As Single
        Dim r2 As Single
        Dim r3 As Single
        Dim sa As String
        Dim sb As String
        Dim sd As String
        Dim t As Integer
        Dim u As Integer
        Dim sd1 As SizeF
        Dim v As Integer
        Dim x As Integer
        Dim y As Integer
        Dim z As Integer
        Dim r As Rectangle
        Dim r8 As Rectangle
        Dim r9 As Rectangle
        Dim d1 As Bitmap
        Dim flagSprite As Integer
        Dim listNr As Integer
        Dim varNr As Integer
        Dim varValue As Integer
        Dim picSet As Integer
        Dim reconmin As Coordinate

        ' Every lookup below is keyed on this selected unit index.
        Dim unr As Integer = game.EditObj.UnitSelected

        ' Own units, games without fog of war and round 0 get full visibility (level 3). Any other
        ' case asks GetReconMinusHide, whose x field is compared against 2 and 3 below and whose y
        ' field scales the quantity estimate. VB's Or evaluates all three tests, so UnitObj(unr)
        ' is read even when fog is off.
        If game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.Data.FOWOn = False Or game.Data.Round = 0 Then
            reconmin.x = 3
        Else
            reconmin = game.HandyFunctionsObj.GetReconMinusHide(unr, game.Data.Turn, False)
        End If

        ' Set only on this path, because the 1280 handoff returns before reaching it.
        viewingtrooptab = True

        ' High-quality antialiasing and bicubic interpolation matter here because most sprites are
        ' stretched from their stored size into the 140 by 80 picture area of a card.
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.PixelOffsetMode = PixelOffsetMode.HighQuality
        g.InterpolationMode = InterpolationMode.HighQualityBicubic

        ' Below level 2 the tab stays empty: no cards, passengers or lists are drawn.
        If reconmin.x >= 2 Then

            Dim sfsub As SimpleList

            ' Entries are read below as: slot number in Data1, draw flag in Data2, a label
            ' selector in Data3 (0, 1 or other), a count in Data4 and the subformation index in
            ' Id.
            sfsub = game.HandyFunctionsObj.Get8Subformations(unr, 0, False)
            ' c ends as the highest slot number met among flagged entries, so passengers can start
            ' at slot c + 1. It stays -1 when no entry is flagged, which puts the first passenger
            ' in slot 0.
            c = -1
            ' Only interior entries are tested, because d - 1 and d + 1 must both exist. An entry
            ' is flagged when its slot lies strictly between its neighbours' slots: for slots 0,
            ' 1, 2 the middle entry is flagged, but for 0, 1, 1 it is not. The first and last
            ' entries keep whatever Data2 the list already held.
            For d = 1 To sfsub.Counter - 1
                If sfsub.Data1(d) > sfsub.Data1(d - 1) And sfsub.Data1(d) < sfsub.Data1(d + 1) Then
                    sfsub.Data2(d) = 1
                End If
            Next

            ' Cards are used unless list mode is on and the unit would need more than eight cards.
            ' With SFCount and PassengerCounter as last indices, five subformations (SFCount 4)
            ' and three passengers (PassengerCounter 2) give 4 + 1 + 2 = 7, below 8, so eight
            ' cards still fit the four-by-two grid.
            If game.EditObj.SubformationListMode = False Or game.Data.UnitObj(unr).SFCount + 1 + game.Data.UnitObj(unr).PassengerCounter < 8 Then
                ' The 1024-pixel layout is centred in the window width w, and the grid starts 440
                ' pixels into it; for w = 1280 this gives x = 128 + 440 = 568 before deltaX. The
                ' value is recomputed for each card inside the loop.
                x = (w - 1024) / 2
                x = x + 440
                x += deltaX

                ' Runs to Counter inclusive, so the last entry, which the flagging loop skips, is
                ' still drawn if it arrived flagged.
                For d = 0 To sfsub.Counter
                    If sfsub.Data2(d) = 1 Then


                        f = sfsub.Data1(d)
                        If f > c Then c = f
                        ' Slots 8 and above have no place on the grid and are not drawn, though
                        ' they can still raise c.
                        If f < 8 Then

                            x = (w - 1024) / 2
                            x = x + 440
                            x += deltaX

                            ' Slots 0 to 3 fill the top row at v = 5 and slots 4 to 7 the bottom
                            ' row at v = 110, with each card 145 pixels right of the previous one;
                            ' slot 6 lands at base x + 290, v = 110.
                            If f <= 3 Then
                                x += f * 145
                                v = 5
                            Else
                                x += (f - 4) * 145
                                v = 110
                            End If
                            v += deltaY


                            ' t is the subformation index, u its type and m its people. q starts
                            ' as the type's picture sprite, which is drawn only when the layered
                            ' sideways view (rule variable 845) is off.
                            t = sfsub.Id(d)
                            u = game.Data.SFObj(t).Type
                            m = game.Data.SFObj(t).People
                            q = game.Data.SFTypeObj(u).PicSpriteID
                            ' A regime extra-graphics code takes priority, and the people's code
                            ' is tried only when the regime's is -1 or lower. ExtraCounter is an
                            ' inclusive last index, and a later matching entry overwrites an
                            ' earlier one.
                            If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).ExtraGraphicUse > -1 Then
                                For i = 0 To game.Data.SFTypeObj(u).ExtraCounter
                                    If game.Data.SFTypeObj(u).ExtraCode(i) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).ExtraGraphicUse Then
                                        q = game.Data.SFTypeObj(u).ExtraPicSpriteID(i)
                                    End If
                                Next
                            ElseIf game.Data.PeopleObj(m).ExtraGraphicUse > -1 Then
                                For i = 0 To game.Data.SFTypeObj(u).ExtraCounter
                                    If game.Data.SFTypeObj(u).ExtraCode(i) = game.Data.PeopleObj(m).ExtraGraphicUse Then
                                        q = game.Data.SFTypeObj(u).ExtraPicSpriteID(i)
                                    End If
                                Next
                            End If

                            ' k starts as the real quantity and may be replaced by an estimate, a
                            ' ratio-scaled figure or a group count before it is printed.
                            k = game.Data.SFObj(t).Qty
                            ' Only foreign units seen under fog with recon below 3 reach here; at
                            ' level 2 the shown quantity becomes a randomised estimate.
                            If reconmin.x < 3 And game.Data.FOWOn = True And game.Data.UnitObj(unr).Regime <> game.Data.Turn Then
                                game.HandyFunctionsObj.RandomizeForUnit(unr, f)
                                If reconmin.x = 2 Then
                                    game.HandyFunctionsObj.RandomizeForUnit(unr, f)
                                    ' The factor j falls in [r2, 2 - r2). With r2 = 0.5, r3 is 1
                                    ' and j lies between 0.5 and 1.5, so a real 10 shows as 5 to
                                    ' 14 after Int truncation, and never below 1. When r2 is 1, r3
                                    ' is 0 and the exact quantity is shown.
                                    r2 = reconmin.y / (game.Data.RuleVar(56) - game.Data.RuleVar(55))
                                    r3 = (1 - r2) * 2
                                    j = (Rnd() * r3) + r2
                                    k = Int(j * k)
                                    If k < 1 Then k = 1
                                    ' Randomize reseeds VB's Rnd from the system timer once the
                                    ' estimate has been taken.
                                    Randomize()
                                End If

                            End If

                            ' Data3 picks how the card is labelled. 0 is a single subformation,
                            ' whose quantity is multiplied by a positive Ratio and whose name may
                            ' be replaced per regime or people. 1 and any other value use a
                            ' TempString label and the Data4 count, which also discards any
                            ' estimate made above.
                            If sfsub.Data3(d) = 0 Then
                                If game.Data.SFTypeObj(u).Ratio > 0 Then
                                    k *= game.Data.SFTypeObj(u).Ratio
                                End If
                                sa = game.Data.SFTypeObj(u).Name
                                ' Extra names replace the type name only when ModelID is zero or
                                ' less, with the same regime-first precedence used for the sprite.
                                If game.Data.SFTypeObj(u).ModelID <= 0 Then
                                    If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).ExtraGraphicUse > -1 Then
                                        For i = 0 To game.Data.SFTypeObj(u).ExtraCounter
                                            If game.Data.SFTypeObj(u).ExtraCode(i) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).ExtraGraphicUse Then
                                                sa = game.Data.SFTypeObj(u).ExtraName(i)
                                            End If
                                        Next
                                    ElseIf game.Data.PeopleObj(game.Data.SFObj(t).People).ExtraGraphicUse > -1 Then
                                        For i = 0 To game.Data.SFTypeObj(u).ExtraCounter
                                            If game.Data.SFTypeObj(u).ExtraCode(i) = game.Data.PeopleObj(game.Data.SFObj(t).People).ExtraGraphicUse Then
                                                sa = game.Data.SFTypeObj(u).ExtraName(i)
                                            End If
                                        Next
                                    End If
                                End If
                            ElseIf sfsub.Data3(d) = 1 Then
                                ' Reinforcement-type labels sit at TempString index 750 plus the
                                ' type; unit-group labels in the next branch sit at index 400 plus
                                ' the group.
                                sa = game.Data.TempString(game.Data.SFTypeObj(u).ReinforcementType + 750)
                                k = sfsub.Data4(d)
                            Else
                                sa = game.Data.TempString(game.Data.SFTypeObj(u).UnitGroup + 400)
                                k = sfsub.Data4(d)
                            End If

                            ' Names over 20 characters are cut to 20 and get a full stop, so a
                            ' 25-character name becomes 21 characters.
                            If sa.Length > 20 Then sa = Left(sa, 20) + "."


                            ' With rule variable 845 set, the picture is built from layers
                            ' (background, troop and people sprites, foreground), each drawn into
                            ' the same 140 by 80 area 20 pixels below the card top. Otherwise only
                            ' the single sprite q is drawn.
                            If game.Data.RuleVar(845) > 0 Then
                                ' For the background, theater 2 types use landscape type
                                ' RuleVar(848), variant 0, one layer only. Theater 1 types use
                                ' landscape RuleVar(872), variant 0, both layers. Everything else
                                ' uses the landscape type and sprite variant of the hex at
                                ' game.SelectX, game.SelectY on the selected map.
                                If game.Data.SFTypeObj(u).Theater = 2 And game.Data.RuleVar(848) > 0 Then
                                    q = game.Data.LandscapeTypeObj(game.Data.RuleVar(848)).SidewaysSPriteID1(0)
                                    d1 = BitmapStore.GetBitmap(q, 0)
                                    r8 = New Rectangle(0, 0, BitmapStore.GetWidth(q, 0), BitmapStore.Getheight(q, 0))
                                    r9 = New Rectangle(x, v + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, d1, r8, r9)
                                ElseIf game.Data.SFTypeObj(u).Theater = 1 And game.Data.RuleVar(872) > 0 Then
                                    q = game.Data.LandscapeTypeObj(game.Data.RuleVar(872)).SidewaysSPriteID1(0)
                                    d1 = BitmapStore.GetBitmap(q, 0)
                                    r8 = New Rectangle(0, 0, BitmapStore.GetWidth(q, 0), BitmapStore.Getheight(q, 0))
                                    r9 = New Rectangle(x, v + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, d1, r8, r9)
                                    q = game.Data.LandscapeTypeObj(game.Data.RuleVar(872)).SidewaysSPriteID2(0)
                                    d1 = BitmapStore.GetBitmap(q, 0)
                                    r8 = New Rectangle(0, 0, BitmapStore.GetWidth(q, 0), BitmapStore.Getheight(q, 0))
                                    r9 = New Rectangle(x, v + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, d1, r8, r9)
                                Else
                                    h = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                                    i = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                                    q = game.Data.LandscapeTypeObj(h).SidewaysSPriteID1(i)
                                    d1 = BitmapStore.GetBitmap(q, 0)
                                    r8 = New Rectangle(0, 0, BitmapStore.GetWidth(q, 0), BitmapStore.Getheight(q, 0))
                                    r9 = New Rectangle(x, v + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, d1, r8, r9)
                                    q = game.Data.LandscapeTypeObj(h).SidewaysSPriteID2(i)
                                    d1 = BitmapStore.GetBitmap(q, 0)
                                    r8 = New Rectangle(0, 0, BitmapStore.GetWidth(q, 0), BitmapStore.Getheight(q, 0))
                                    r9 = New Rectangle(x, v + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, d1, r8, r9)
                                End If
                                ' UsePeopleGraphics 2 draws the foreground layer before the people
                                ' and troop sprites, so those sit in front of it. The theater 2
                                ' case with rule 848 draws no foreground.
                                If game.Data.SFTypeObj(u).UsePeopleGraphics = 2 Then
                                    If game.Data.SFTypeObj(u).Theater = 2 And game.Data.RuleVar(848) > 0 Then

                                    ElseIf game.Data.SFTypeObj(u).Theater = 1 And game.Data.RuleVar(872) > 0 Then
                                        q = game.Data.LandscapeTypeObj(game.Data.RuleVar(872)).SidewaysSPriteID3(0)
                                        d1 = BitmapStore.GetBitmap(q, 0)
                                        r8 = New Rectangle(0, 0, BitmapStore.GetWidth(q, 0), BitmapStore.Getheight(q, 0))
                                        r9 = New Rectangle(x, v + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, d1, r8, r9)
                                    Else
                                        h = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                                        i = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                                        q = game.Data.LandscapeTypeObj(h).SidewaysSPriteID3(i)
                                        d1 = BitmapStore.GetBitmap(q, 0)
                                        r8 = New Rectangle(0, 0, BitmapStore.GetWidth(q, 0), BitmapStore.Getheight(q, 0))
                                        r9 = New Rectangle(x, v + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, d1, r8, r9)
                                    End If

                                    ' Under UsePeopleGraphics 2 the people's sideways sprite comes
                                    ' first and the type's own sideways sprite last, so the type's
                                    ' sprite overlays the people's.
                                    q = game.Data.PeopleObj(m).SidewaysSpriteID

                                    ' A historical unit with UsePeopleGfx of 0 or more shows that
                                    ' people's sprite instead of the subformation's own people.
                                    If game.Data.UnitObj(unr).Historical > -1 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).UsePeopleGfx > -1 Then
                                            q = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).UsePeopleGfx).SidewaysSpriteID
                                        End If
                                    End If

                                    ' Rule variable 846 trims that many pixels off the left of the
                                    ' 140 by 80 source. The destination keeps the trimmed width,
                                    ' so nothing is stretched: with 846 = 20, source columns 20 to
                                    ' 140 are drawn from x to x + 120.
                                    r = New Rectangle(0, 0, 140, 80)
                                    If game.Data.RuleVar(846) > 0 Then
                                        r.X += game.Data.RuleVar(846)
                                        r.Width -= game.Data.RuleVar(846)
                                    End If
                                    d1 = BitmapStore.GetBitmap(q, 0)
                                    r8 = r
                                    r9 = New Rectangle(x, v + 20, r.Width, r.Height)
                                    DrawMod.DrawSimplePart2(g, d1, r8, r9)

                                    q = game.Data.SFTypeObj(u).SidewaysSpriteID
                                    d1 = BitmapStore.GetBitmap(q, 0)
                                    ' Rule variable 849 keeps only the top rows of the source
                                    ' (height minus 849) and places them in the lower part of the
                                    ' card. With 849 = 10 and an 80-pixel sprite, source rows 0 to
                                    ' 70 fill rows v + 30 to v + 100.
                                    r8 = New Rectangle(0, 0, BitmapStore.GetWidth(q, 0), BitmapStore.Getheight(q, 0) - game.Data.RuleVar(849))
                                    r9 = New Rectangle(x, v + 20 + game.Data.RuleVar(849), 140, 80 - game.Data.RuleVar(849))
                                    DrawMod.DrawSimplePart2(g, d1, r8, r9)
                                End If
                                ' UsePeopleGraphics 1 reverses the order: the type sprite and
                                ' foreground go first, and up to four people layers are drawn on
                                ' top.
                                If game.Data.SFTypeObj(u).UsePeopleGraphics = 1 Then
                                    q = game.Data.SFTypeObj(u).SidewaysSpriteID
                                    d1 = BitmapStore.GetBitmap(q, 0)
                                    r8 = New Rectangle(0, 0, BitmapStore.GetWidth(q, 0), BitmapStore.Getheight(q, 0))
                                    r9 = New Rectangle(x, v + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, d1, r8, r9)
                                    If game.Data.SFTypeObj(u).Theater = 2 And game.Data.RuleVar(848) > 0 Then

                                    ElseIf game.Data.SFTypeObj(u).Theater = 1 And game.Data.RuleVar(872) > 0 Then
                                        q = game.Data.LandscapeTypeObj(game.Data.RuleVar(872)).SidewaysSPriteID3(0)
                                        d1 = BitmapStore.GetBitmap(q, 0)
                                        r8 = New Rectangle(0, 0, BitmapStore.GetWidth(q, 0), BitmapStore.Getheight(q, 0))
                                        r9 = New Rectangle(x, v + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, d1, r8, r9)
                                    Else
                                        h = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                                        i = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                                        q = game.Data.LandscapeTypeObj(h).SidewaysSPriteID3(i)
                                        d1 = BitmapStore.GetBitmap(q, 0)
                                        r8 = New Rectangle(0, 0, BitmapStore.GetWidth(q, 0), BitmapStore.Getheight(q, 0))
                                        r9 = New Rectangle(x, v + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, d1, r8, r9)
                                    End If
                                    ' The optional people layers from SidewaysSpriteID2, 3 and 4
                                    ' are drawn only when their sprite number is above 0. Layers 2
                                    ' and 3 are tinted in the regime colour, while the base layer
                                    ' and layer 4 are not.
                                    q = game.Data.PeopleObj(m).SidewaysSpriteID2
                                    If q > 0 Then
                                        If game.Data.UnitObj(unr).Historical > -1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).UsePeopleGfx > -1 Then
                                                q = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).UsePeopleGfx).SidewaysSpriteID
                                            End If
                                        End If


                                        r = New Rectangle(0, 0, 140, 80)
                                        If game.Data.RuleVar(846) > 0 Then
                                            r.X += game.Data.RuleVar(846)
                                            r.Width -= game.Data.RuleVar(846)
                                        End If

                                        ' Regime colour bytes become fractions from 0 to 1 (red
                                        ' 255 gives 1.0) and are passed in red, green, blue order
                                        ' through r3, r2, r1.
                                        r3 = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Red / 255
                                        r2 = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Green / 255
                                        r1 = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Blue / 255

                                        d1 = BitmapStore.GetBitmap(q, 0)
                                        r8 = r
                                        r9 = New Rectangle(x, v + 20, r.Width, r.Height)
                                        DrawMod.DrawSimplePart2ColouredNew(g, d1, r8, r9, r3, r2, r1, 1)
                                    End If

                                    ' The untinted base people sprite is drawn between the tinted
                                    ' layers 2 and 3.
                                    q = game.Data.PeopleObj(m).SidewaysSpriteID

                                    If game.Data.UnitObj(unr).Historical > -1 Then
                                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).UsePeopleGfx > -1 Then
                                            q = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).UsePeopleGfx).SidewaysSpriteID
                                        End If
                                    End If

                                    r = New Rectangle(0, 0, 140, 80)
                                    If game.Data.RuleVar(846) > 0 Then
                                        r.X += game.Data.RuleVar(846)
                                        r.Width -= game.Data.RuleVar(846)
                                    End If
                                    d1 = BitmapStore.GetBitmap(q, 0)
                                    r8 = r
                                    r9 = New Rectangle(x, v + 20, r.Width, r.Height)
                                    DrawMod.DrawSimplePart2(g, d1, r8, r9)

                                    q = game.Data.PeopleObj(m).SidewaysSpriteID3
                                    If q > 0 Then
                                        If game.Data.UnitObj(unr).Historical > -1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).UsePeopleGfx > -1 Then
                                                q = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).UsePeopleGfx).SidewaysSpriteID
                                            End If
                                        End If


                                        r = New Rectangle(0, 0, 140, 80)
                                        If game.Data.RuleVar(846) > 0 Then
                                            r.X += game.Data.RuleVar(846)
                                            r.Width -= game.Data.RuleVar(846)
                                        End If

                                        r3 = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Red / 255
                                        r2 = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Green / 255
                                        r1 = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Blue / 255

                                        d1 = BitmapStore.GetBitmap(q, 0)
                                        r8 = r
                                        r9 = New Rectangle(x, v + 20, r.Width, r.Height)
                                        DrawMod.DrawSimplePart2ColouredNew(g, d1, r8, r9, r3, r2, r1, 1)
                                    End If

                                    q = game.Data.PeopleObj(m).SidewaysSpriteID4
                                    If q > 0 Then
                                        If game.Data.UnitObj(unr).Historical > -1 Then
                                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).UsePeopleGfx > -1 Then
                                                q = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).UsePeopleGfx).SidewaysSpriteID
                                            End If
                                        End If


                                        r = New Rectangle(0, 0, 140, 80)
                                        If game.Data.RuleVar(846) > 0 Then
                                            r.X += game.Data.RuleVar(846)
                                            r.Width -= game.Data.RuleVar(846)
                                        End If
                                        d1 = BitmapStore.GetBitmap(q, 0)
                                        r8 = r
                                        r9 = New Rectangle(x, v + 20, r.Width, r.Height)
                                        DrawMod.DrawSimplePart2(g, d1, r8, r9)
                                    End If

                                    ' Rule variable 414 names a string list of badge rules: column
                                    ' 0 holds a type-variable number, column 1 the value it must
                                    ' equal, column 2 a small-picture name and column 3 its
                                    ' picture set. Each match whose picture has a positive width
                                    ' is collected, weighted by that width.
                                    If game.Data.RuleVar(414) > 0 Then
                                        listNr = Val(game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(414)))
                                        Dim SmallPicListenObj As New SimpleList
                                        ' Length is used as the last row index, so rows 0 to
                                        ' Length are read; a variable number of 0 or less skips
                                        ' the row.
                                        For e = 0 To game.Data.StringListObj(listNr).Length
                                            varNr = Val(game.Data.StringListObj(listNr).Data(e, 0))
                                            varValue = Val(game.Data.StringListObj(listNr).Data(e, 1))
                                            If varNr > 0 Then
                                                If game.Data.SFTypeObj(u).SFTypeVar(varNr) = varValue Then
                                                    sd = game.Data.StringListObj(listNr).Data(e, 2)
                                                    picSet = Val(game.Data.StringListObj(listNr).Data(e, 3))
                                                    y = game.Data.FindSmallPic(picSet, sd)
                                                    If y > -1 Then
                                                        z = BitmapStore.GetWidth(game.Data.SmallPicNr(y), 0)
                                                        If z > 0 Then
                                                            SmallPicListenObj.Add(game.Data.SmallPicNr(y), z, 0, 0, 0, 0, 0, True, False)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                        ' Badges are drawn in the list's sorted order in one row
                                        ' at v + 68, starting 4 pixels in and advancing by each
                                        ' width. If a 16-pixel badge comes first, the next one
                                        ' lands at x + 20.
                                        If SmallPicListenObj.Counter > -1 Then

                                            SmallPicListenObj.Sort()

                                            y = 4
                                            For e = 0 To SmallPicListenObj.Counter
                                                d1 = BitmapStore.GetBitmap(SmallPicListenObj.Id(e), 0)
                                                DrawMod.DrawSimple(g, d1, x + y, v + 68)
                                                y += SmallPicListenObj.Weight(e)
                                            Next
                                        End If
                                    End If

                                End If
                                ' UsePeopleGraphics 0 shows only the type sprite, with the
                                ' foreground in front of it.
                                If game.Data.SFTypeObj(u).UsePeopleGraphics = 0 Then
                                    q = game.Data.SFTypeObj(u).SidewaysSpriteID
                                    d1 = BitmapStore.GetBitmap(q, 0)
                                    r8 = New Rectangle(0, 0, BitmapStore.GetWidth(q, 0), BitmapStore.Getheight(q, 0))
                                    r9 = New Rectangle(x, v + 20, 140, 80)
                                    DrawMod.DrawSimplePart2(g, d1, r8, r9)
                                    If game.Data.SFTypeObj(u).Theater = 2 And game.Data.RuleVar(848) > 0 Then

                                    ElseIf game.Data.SFTypeObj(u).Theater = 1 And game.Data.RuleVar(872) > 0 Then
                                        q = game.Data.LandscapeTypeObj(game.Data.RuleVar(872)).SidewaysSPriteID3(0)
                                        d1 = BitmapStore.GetBitmap(q, 0)
                                        r8 = New Rectangle(0, 0, BitmapStore.GetWidth(q, 0), BitmapStore.Getheight(q, 0))
                                        r9 = New Rectangle(x, v + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, d1, r8, r9)
                                    Else
                                        h = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
                                        i = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
                                        q = game.Data.LandscapeTypeObj(h).SidewaysSPriteID3(i)
                                        d1 = BitmapStore.GetBitmap(q, 0)
                                        r8 = New Rectangle(0, 0, BitmapStore.GetWidth(q, 0), BitmapStore.Getheight(q, 0))
                                        r9 = New Rectangle(x, v + 20, 140, 80)
                                        DrawMod.DrawSimplePart2(g, d1, r8, r9)
                                    End If

                                End If
                            Else
                                ' Without layered graphics the card uses q, which is either the
                                ' type picture or the matching extra picture chosen earlier,
                                ' scaled into the 140 by 80 area.
                                d1 = BitmapStore.GetBitmap(q, 0)
                                r8 = New Rectangle(0, 0, BitmapStore.GetWidth(q, 0), BitmapStore.Getheight(q, 0))
                                r9 = New Rectangle(x, v + 20, 140, 80)
                                DrawMod.DrawSimplePart2(g, d1, r8, r9)
                            End If


                            ' Title bar across the top 20 pixels of the 140 by 100 card. The next
                            ' bar fades from fully transparent into BradatroCol3 behind the
                            ' quantity at the bottom right.
                            DrawMod.DrawBlockGradient2(g, x, v, 140, 20, game.BradatroCol3, game.BradatroCol2)

                            DrawMod.DrawBlockGradient2(g, x + 88, v + 84, 52, 16, Color.FromArgb(0, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B), game.BradatroCol3)

                            ' The 141 by 101 frame is drawn after the picture and bars, so its
                            ' border covers their edges.
                            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x, v, 141, 101, -1, -1)

                            ' Str pads positive numbers with a leading space, which Trim removes:
                            ' k = 12 becomes "x 12", right-aligned to the card's right edge at x +
                            ' 140.
                            sb = "x " + Trim(Str(k))
                            sd1 = g.MeasureString(sb, game.BradatroFont16)
                            DrawMod.DrawTextColouredBradatro(g, sb, game.BradatroFont16, x + 140 - sd1.Width, v + 82, Color.White, False)

                            ' Only full visibility adds the EP box, the offence and defence
                            ' modifier badges and the airfield penalty. k is reused for the unit's
                            ' EP after the quantity has already been printed.
                            If reconmin.x = 3 Then
                                k = game.HandyFunctionsObj.GetUnitEP(unr)
                                ' The EP box appears only for types with EP above 0, but the
                                ' number shown is the value GetUnitEP returns for the whole unit.
                                If game.Data.SFTypeObj(game.Data.SFObj(t).Type).EP > 0 Then
                                    DrawMod.DrawBlockGradient2(g, x, v + 84, 52, 16, Color.FromArgb(0, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B), game.BradatroCol3)
                                    DrawMod.DrawTextColouredBradatro(g, Trim(Str(k)) + " EP", game.BradatroFont16, x + 0, v + 82, Color.White, False)
                                End If
                                ' Str gives no sign for positive values, so "+" is added by hand,
                                ' while negative values already carry "-". A zero modifier draws
                                ' no badge. Offence badges sit at the top left in red and defence
                                ' badges at the top right in blue.
                                If game.Data.SFObj(t).OffMod > 0 Then
                                    sd = "+" + Trim(Str(game.Data.SFObj(t).OffMod)) + "%"
                                    DrawMod.DrawBlockGradient2(g, x + 5, v + 22, 40, 16, Color.Red, Color.DarkRed)
                                    DrawMod.DrawTextColouredBradatro(g, sd, game.BradatroFont4, x + 5, v + 20, Color.White, False)
                                ElseIf game.Data.SFObj(t).OffMod < 0 Then
                                    sd = Trim(Str(game.Data.SFObj(t).OffMod)) + "%"
                                    DrawMod.DrawBlockGradient2(g, x + 5, v + 22, 40, 16, Color.Red, Color.DarkRed)
                                    DrawMod.DrawTextColouredBradatro(g, sd, game.BradatroFont4, x + 5, v + 20, Color.White, False)
                                End If
                                If game.Data.SFObj(t).DefMod > 0 Then
                                    sd = "+" + Trim(Str(game.Data.SFObj(t).DefMod)) + "%"
                                    DrawMod.DrawBlockGradient2(g, x + 95, v + 22, 40, 16, Color.Blue, Color.DarkBlue)
                                    DrawMod.DrawTextColouredBradatro(g, sd, game.BradatroFont4, x + 95, v + 20, Color.White, False)
                                ElseIf game.Data.SFObj(t).DefMod < 0 Then
                                    sd = Trim(Str(game.Data.SFObj(t).DefMod)) + "%"
                                    DrawMod.DrawBlockGradient2(g, x + 95, v + 22, 40, 16, Color.Blue, Color.DarkBlue)
                                    DrawMod.DrawTextColouredBradatro(g, sd, game.BradatroFont4, x + 95, v + 20, Color.White, False)
                                End If

                                ' Air theater types show a penalty when the airfield stack
                                ' modifier at the unit's hex is below 1. Then j = 0.33 + 0.66 ×
                                ' modifier, and the label is -(100 - 100j) rounded by CInt: a
                                ' modifier of 0.5 gives j = 0.66 and "-34%", and a modifier of 0
                                ' gives "-67%".
                                If game.Data.SFTypeObj(game.Data.SFObj(t).Type).Theater = 2 Then
                                    If game.HandyFunctionsObj.GetAirFieldStackModifier(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, -1) < 1 Then
                                        j = 0.33 + (0.66 * game.HandyFunctionsObj.GetAirFieldStackModifier(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, -1))
                                    Else
                                        j = 1
                                    End If

                                    If j < 1 Then
                                        k = 0 - CInt(100 - (100 * j))
                                        DrawMod.DrawBlockGradient2(g, x + 10, v + 75, 41, 15, Color.DarkGreen, Color.Black)
                                        sd = Trim(Str(k)) + "%"
                                        DrawMod.DrawTextVic(g, sd, game.BradatroFont4, x + 11, v + 73, game.VicColor1, game.VicColor1Shade)
                                    End If
                                End If
                            End If

                            ' The upper-cased name is right-aligned at x + 122, leaving the
                            ' top-right corner free for the flag drawn at x + 124.
                            sa = UCase(sa)
                            sd1 = g.MeasureString(sa, game.BradatroFont5)
                            DrawMod.DrawTextColouredBradatro(g, sa, game.BradatroFont5, x + 122 - sd1.Width, v + 5, Color.White, False)

                            ' People whose national file is exactly systemgraphics/trans.bmp fall
                            ' back to the owning regime's national icon. A historical unit's
                            ' UsePeopleGfx override wins over both.
                            If game.Data.PeopleObj(game.Data.SFObj(t).People).NationalFileName = "systemgraphics/trans.bmp" Then
                                flagSprite = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).NationalIconSprite
                            Else
                                flagSprite = game.Data.PeopleObj(game.Data.SFObj(t).People).NationalSpriteID
                            End If

                            If game.Data.UnitObj(unr).Historical > -1 Then
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).UsePeopleGfx > -1 Then
                                    flagSprite = game.Data.PeopleObj(game.Data.HistoricalUnitObj(game.Data.UnitObj(unr).Historical).UsePeopleGfx).NationalSpriteID
                                End If
                            End If

                            d1 = BitmapStore.GetBitmap(flagSprite, 1)
                            DrawMod.DrawSimple(g, d1, x + 124, v + 3)

                            ' The whole card is clickable, using code 99000 plus the subformation
                            ' index; passenger cards use the separate 9999000 range.
                            AddMouse(New Rectangle(x, v, 140, 100), "TROOPS", "Click for detailed info on selected troops", 99000 + sfsub.Id(d), -1)

                        End If
                    End If
                Next

                ' Passengers are listed only for the player's own or allied units, when fog of war
                ' is off, or in round 0; other units show just their troops.
                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.UnitObj(unr).Regime, False) Or game.Data.FOWOn = False Or game.Data.Round = 0 Then
                    If game.Data.UnitObj(unr).PassengerCounter > -1 Then
                        For e = 0 To game.Data.UnitObj(unr).PassengerCounter
                            ' Passengers continue after the highest slot used. With c = 2, the
                            ' first passenger takes slot 3 at the end of the top row and the
                            ' second starts the bottom row at slot 4.
                            d = e + c + 1
                            f = game.Data.UnitObj(unr).PassengerList(e)
                            x = (w - 1024) / 2
                            x = x + 440
                            x += deltaX
                            If d <= 3 Then
                                x += d * 145
                                v = 5
                            Else
                                x += (d - 4) * 145
                                v = 110
                            End If
                            v += deltaY


                            DrawMod.DrawBlockGradient2(g, x, v, 140, 20, game.BradatroCol3, game.BradatroCol2)

                            DrawMod.DrawBlockGradient2(g, x + 88, v + 84, 52, 16, Color.FromArgb(0, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B), game.BradatroCol3)

                            ' SFSelected is compared with the slot number d, so the highlighted
                            ' passenger is the one whose card sits in that slot.
                            If game.EditObj.SFSelected = d Then

                                DrawMod.DrawBlockGradient2(g, x + 2, v + 22, 136, 74, Color.FromArgb(128, 255, 0, 0), Color.FromArgb(32, 255, 0, 0))
                                DrawMod.DrawRectangle(g, x + 2, v + 22, 136, 74, 255, 0, 0, 200, 2)
                            End If

                            ' The passenger unit's counter is drawn inside the card, 12 pixels
                            ' right of and 23 pixels below the card's corner.
                            game.CustomBitmapObj.DrawUnitBig(f, False, g, x + 12, v + 23, False, -1, -1, -1, False)

                            DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, x, v, 141, 101, -1, -1)

                            ' The passenger's lowest AP is centred on x + 114, the middle of the
                            ' 32-pixel AP icon at x + 98, and printed 24 pixels below the icon's
                            ' top.
                            sa = Trim(Str(game.HandyFunctionsObj.GetLowestAp(f, False)))
                            sd1 = g.MeasureString(sa, game.BradatroFont8b)
                            DrawMod.DrawTextColouredBradatro(g, sa, game.BradatroFont8b, x + 98 + 16 - sd1.Width / 2, v + 56, Color.White, False)

                            d1 = BitmapStore.GetBitmap(game.ICONAP1, 0)
                            DrawMod.DrawSimple(g, d1, x + 98, v + 32)
                            AddMouse(New Rectangle(x + 98, v + 32, 32, 36), "ACTION POINTS", "Passenger must have more then 0 AP to be unloaded outside a port.", 0, -1)
                            sa = game.Data.UnitObj(f).Name
                            sa = UCase(sa)
                            ' Passenger names over 20 characters are cut to 18 and get "...",
                            ' giving 21 characters.
                            If Len(sa) > 20 Then sa = Left(sa, 18) + "..."
                            sd1 = g.MeasureString(sa, game.BradatroFont5)
                            DrawMod.DrawTextColouredBradatro(g, sa, game.BradatroFont5, x + 122 - sd1.Width, v + 5, Color.White, False)

                            ' Click code 9999000 plus the slot number identifies which passenger
                            ' card was clicked.
                            AddMouse(New Rectangle(x, v, 140, 100), "PASSENGER UNIT", "Select this unit to make the unloading button show up.", 9999000 + d, -1)

                        Next
                    End If
                End If

            Else
                ' In list mode, three list parts sit side by side 180 pixels apart, under headings
                ' drawn at y = 11.
                x = (w - 1024) / 2
                x = x + 440

                y = 0
                Dim typelist As New SimpleList
                ' Collects the reinforcement type of every subformation (SFList entries 0 to
                ' SFCount) for the first filter list.
                For e = 0 To game.Data.UnitObj(unr).SFCount
                    t = game.Data.UnitObj(unr).SFList(e) ' subformation pos
                    u = game.Data.SFObj(t).Type ' subformation type ID
                    m = game.Data.SFObj(t).People ' people id
                    typelist.Add(game.Data.SFTypeObj(u).ReinforcementType, 1, 0, 0, 0, 0, 0, True, False)
                Next
                rlistobj = New ListClass
                ' Row 0 is "All". y counts the 1-based row of each type after it, and q becomes
                ' the row matching detailnr, staying 0 ("All") when nothing matches.
                rlistobj.add("All", 99999, "", "", "", "", -1, Nothing, -1)
                q = 0
                y = 0
                For e = 0 To typelist.Counter
                    y += 1
                    rlistobj.add(game.Data.ReinfName(typelist.Id(e)), typelist.Id(e), "", "", "", "", -1, Nothing, -1)
                    If typelist.Id(e) = detailnr Then q = y
                Next
                ' The returned id is kept in the rlistid field, and q is passed as the initially
                ' selected row.
                rlistid = AddSubPart(New ListSubPartClass(rlistobj, 10, 160, q, game, False, "", False, True, 0, False, 50, False, OwnBitmap, x, 29, True, Nothing, 16), x, 29, 160, 176, 0)
                DrawMod.DrawTextColouredBradatro(g, "REINFORC.TYPE", game.BradatroFont8b, x + 7, 11, Color.White, False)

                typelist = New SimpleList
                For e = 0 To game.Data.UnitObj(unr).SFCount
                    t = game.Data.UnitObj(unr).SFList(e) ' subformation pos
                    u = game.Data.SFObj(t).Type ' subformation type ID
                    m = game.Data.SFObj(t).People ' people id
                    typelist.Add(m, 1, 0, 0, 0, 0, 0, True, False)
                Next
                ' Same pattern for the people filter, with the preselected row taken from
                ' detailnr3.
                rlist3obj = New ListClass
                rlist3obj.add("All", 99999, "", "", "", "", -1, Nothing, -1)
                q = 0
                y = 0
                For e = 0 To typelist.Counter
                    y += 1
                    rlist3obj.add(game.Data.PeopleObj(typelist.Id(e)).Name, typelist.Id(e), "", "", "", "", -1, Nothing, -1)
                    If typelist.Id(e) = detailnr3 Then q = y
                Next
                rlist3id = AddSubPart(New ListSubPartClass(rlist3obj, 10, 160, q, game, False, "", False, True, 0, False, 50, False, OwnBitmap, x + 180, 29, True, Nothing, 16), x + 180, 29, 160, 176, 0)
                DrawMod.DrawTextColouredBradatro(g, "PEOPLE", game.BradatroFont8b, x + 7 + 180, 11, Color.White, False)

                typelist = New SimpleList
                ' Keeps subformations that match both filters, where -1 in detailnr or detailnr3
                ' means no filter. Each kept entry stores its SFList position as Id, Qty × Ratio
                ' in Data1, the subformation index in Data2 and the people in Data3.
                For e = 0 To game.Data.UnitObj(unr).SFCount
                    t = game.Data.UnitObj(unr).SFList(e) ' subformation pos
                    u = game.Data.SFObj(t).Type ' subformation type ID
                    m = game.Data.SFObj(t).People ' people id
                    If game.Data.SFTypeObj(u).ReinforcementType = detailnr Or detailnr = -1 Then
                        If game.Data.SFObj(t).People = detailnr3 Or detailnr3 = -1 Then
                            typelist.Add(e, 1, game.Data.SFObj(t).Qty * game.Data.SFTypeObj(u).Ratio, t, m, 0, 0, True, False)
                        End If
                    End If
                Next
                rlist2obj = New ListClass
                For e = 0 To typelist.Counter
                    z += 1
                    ' Row text is the scaled quantity and the type name, so Qty 3 with Ratio 4
                    ' gives "12x " before the name. The people name fills the second column and
                    ' the type's symbol sprite is the row icon.
                    rlist2obj.add(typelist.Data1(e).ToString + "x " + game.Data.SFTypeObj(game.Data.SFObj(typelist.Data2(e)).Type).Name, typelist.Id(e), game.Data.PeopleObj(typelist.Data3(e)).Name, "", "", "", -1, BitmapStore.GetBitmap(game.Data.SFTypeObj(game.Data.SFObj(typelist.Data2(e)).Type).SymbolSpriteID, -1), -1)
                Next
                ' detailnr2Top restores the troop list's scroll position; no row is preselected
                ' (-1).
                y = detailnr2Top
                rlist2id = AddSubPart(New ListSubPartClass(rlist2obj, 10, 220, -1, game, False, "", False, False, y, True, 80, False, OwnBitmap, x + 360, 29, True, Nothing, 16), x + 360, 29, 220, 176, 0)
                DrawMod.DrawTextColouredBradatro(g, "TROOPS", game.BradatroFont8b, x + 7 + 360, 11, Color.White, False)
                ' Tooltip area covering the troop list.
                AddMouse(New Rectangle(x + 360, 29, 240, 176), "Troops", "Click on a troop type to get detailed information.", -1, -1)
            End If
        End If
    End Sub
End Class
