' Paints the height-map overlay for one hex onto a Graphics at pixel position tx, ty. It builds
' HexHeightMapData for the hex and for its six neighbours. It takes per-level tint colours,
' opacity limits and line colours from built-in tables, or from string lists named by RuleVar 415,
' 416 and 417. It then stacks its output in a fixed order: a flat base tint, beach overlays,
' contour shadows and lines for each line index from highest down, and finally river-side shadows.
' CurrHeight carries the opacity already laid down, so each later layer adds only the missing
' part.
Option Strict Off
Option Explicit On
Imports System.Math
Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Draws into useg only. The hex is always read from map 0 at cx, cy, while cmap is only passed
    ''' on to HexHeightMapData. Zoom 0 and -1 give 64x48 and 32x24 tiles and any other value gives
    ''' 128x96, but the piece tables below are filled only for 1, 0 and -1. The order of the
    ''' sections in this method is the order in which the layers stack on screen.
    ''' </summary>
    Sub DrawHeightMap(ByRef useg As Graphics, cx As Integer, cy As Integer, cmap As Integer, tx As Integer, ty As Integer, Zoom As Integer, forInteriorSea As Boolean)
        ' When height maps are switched off, nothing is drawn and no data is built.
        If game.AllowHeightMap = False Then Exit Sub

        Dim ra, rb As Integer
        Dim THINLINES As Boolean = True

        Dim c, e, col As Integer
        Dim a, b As Integer
        Dim CurrHeight, rad As Integer
        Dim minrad() As Integer
        Dim shade_red(), shade_green(), shade_blue() As Single
        Dim line_red(), line_green(), line_blue(), line_solidity() As Single
        Dim beach_red, beach_green, beach_blue As Single
        Dim sx, sy, sheet As Integer
        Dim bright As Single
        Dim i As Integer
        Dim minheight, maxheight As Integer
        Dim heightlimit() As Integer
        Dim hd As HexHeightMapData
        Dim h, h2, c1, c2, r, r2 As Integer
        Dim line_used() As Integer
        Dim beachline_used() As Boolean
        Dim drawshadow, foundline As Boolean
        Dim riverheight() As Integer
        Dim heightdifference, brushheight As Integer
        Dim riverline(), edgeline(), drawline() As Integer
        Dim shadow_brush, brightest_shadow As Integer
        Dim found, seahex As Boolean


        ' seahex decides which palette, opacity limits and line defaults apply. In the
        ' interior-sea pass an interior sea counts as land, so it gets the land palette and the
        ' river and beach steps, while open sea stays sea.
        seahex = False
        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True Then seahex = True
        If seahex = True And forInteriorSea = True Then
            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).Interior = True Then seahex = False
        End If
        ' hd holds this hex's level (cHeight), its contour levels (lineHeightLevel, maxLines),
        ' neighbour heights and coordinates, and river flags; almost every later decision reads
        ' it.
        hd = New HexHeightMapData(game, cx, cy, cmap, forInteriorSea)


        ' Each tile is cut into seven rectangles indexed like the sides: 0 is the centre block and
        ' 1 to 6 are the edge pieces around it. Offsets are relative to the tile's top-left
        ' corner. They are used both on the sprite sheet and on the target, so one piece of a
        ' sprite can be swapped for a junction cell without touching the rest.
        Dim x_offset(6) As Integer
        Dim y_offset(6) As Integer
        Dim x_width(6) As Integer
        Dim y_width(6) As Integer

        ' Zoom 1 values for a 128x96 tile: the 64x64 centre, a 64x16 strip at the top centre (1)
        ' and at the bottom centre (4), 32x48 blocks at the upper and lower right (2, 3) and at
        ' the lower and upper left (5, 6). Together they cover the tile exactly.
        If Zoom = 1 Then
            x_offset(0) = 32
            y_offset(0) = 16
            x_width(0) = 64
            y_width(0) = 64

            x_offset(1) = 32
            y_offset(1) = 0
            x_width(1) = 64
            y_width(1) = 16

            x_offset(2) = 96
            y_offset(2) = 0
            x_width(2) = 32
            y_width(2) = 48

            x_offset(3) = 96
            y_offset(3) = 48
            x_width(3) = 32
            y_width(3) = 48

            x_offset(4) = 32
            y_offset(4) = 80
            x_width(4) = 64
            y_width(4) = 16

            x_offset(5) = 0
            y_offset(5) = 48
            x_width(5) = 32
            y_width(5) = 48

            x_offset(6) = 0
            y_offset(6) = 0
            x_width(6) = 32
            y_width(6) = 48
        ElseIf Zoom = 0 Then
            x_offset(0) = 16
            y_offset(0) = 8
            x_width(0) = 32
            y_width(0) = 32

            x_offset(1) = 16
            y_offset(1) = 0
            x_width(1) = 32
            y_width(1) = 8

            x_offset(2) = 48
            y_offset(2) = 0
            x_width(2) = 16
            y_width(2) = 24

            x_offset(3) = 48
            y_offset(3) = 24
            x_width(3) = 16
            y_width(3) = 24

            x_offset(4) = 16
            y_offset(4) = 40
            x_width(4) = 32
            y_width(4) = 8

            x_offset(5) = 0
            y_offset(5) = 24
            x_width(5) = 16
            y_width(5) = 24

            x_offset(6) = 0
            y_offset(6) = 0
            x_width(6) = 16
            y_width(6) = 24
        ElseIf Zoom = -1 Then
            x_offset(0) = 8
            y_offset(0) = 4
            x_width(0) = 16
            y_width(0) = 16

            x_offset(1) = 8
            y_offset(1) = 0
            x_width(1) = 16
            y_width(1) = 4

            x_offset(2) = 24
            y_offset(2) = 0
            x_width(2) = 8
            y_width(2) = 12

            x_offset(3) = 24
            y_offset(3) = 12
            x_width(3) = 8
            y_width(3) = 12

            x_offset(4) = 8
            y_offset(4) = 20
            x_width(4) = 16
            y_width(4) = 4

            x_offset(5) = 0
            y_offset(5) = 12
            x_width(5) = 8
            y_width(5) = 12

            x_offset(6) = 0
            y_offset(6) = 0
            x_width(6) = 8
            y_width(6) = 12
        End If

        bright = 0.5

        ReDim line_red(9)
        ReDim line_green(9)
        ReDim line_blue(9)
        ReDim line_solidity(9)

        ' Default line colours when no string list overrides them. Sea levels get solidity 0, so
        ' their contour lines are drawn with zero opacity. Land levels get white lines at 0.6
        ' opacity.
        For c = 0 To 9
            If seahex = True Then
                line_red(c) = 0
                line_green(c) = 0
                line_blue(c) = 0
                line_solidity(c) = 0
            Else
                line_red(c) = 1
                line_green(c) = 1
                line_blue(c) = 1
                line_solidity(c) = 0.6
            End If
        Next

        ' The tints stay 0, which is black, unless a string list supplies them.
        ReDim shade_red(9)
        ReDim shade_green(9)
        ReDim shade_blue(9)

        ' heightlimit(level) is the total opacity, out of 255, that the overlay should reach at
        ' that level; values outside 1 to 254 skip the tint. Sea opacity rises toward level 0,
        ' from 0 at level 9 to 90 at level 0. Land opacity falls from 70 at level 0 to 0 from
        ' level 6 up.
        ReDim heightlimit(9)
        CurrHeight = 0
        If seahex = True Then
            heightlimit(0) = 90
            heightlimit(1) = 80
            heightlimit(2) = 70
            heightlimit(3) = 60
            heightlimit(4) = 50
            heightlimit(5) = 40
            heightlimit(6) = 30
            heightlimit(7) = 20
            heightlimit(8) = 10
            heightlimit(9) = 0
        Else
            heightlimit(0) = 70
            heightlimit(1) = 50
            heightlimit(2) = 32
            heightlimit(3) = 20
            heightlimit(4) = 10
            heightlimit(5) = 5
            heightlimit(6) = 0
            heightlimit(7) = 0
            heightlimit(8) = 0
            heightlimit(9) = 0
        End If

        ' Every per-level array holds indices 0 to 9, so only those hex levels are drawn; any
        ' other level ends the method after the palette is loaded.
        minheight = 0
        maxheight = 9
        Dim listid As Integer = -1
        ' RuleVar 415 names the land palette list and 416 the water one. A rule that is set but
        ' finds no list ends the draw with nothing painted. An unset rule keeps the built-in
        ' tables.
        If game.Data.RuleVar(415) > 0 And seahex = False Then
            listid = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(415)))

            If listid = -1 Then Exit Sub
        End If

        If game.Data.RuleVar(416) > 0 And seahex = True Then 'Water colours
            listid = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(416)))
            If listid = -1 Then Exit Sub
        End If

        If listid > -1 Then
            ' Each list row gives tint RGB in columns 0 to 2, the opacity limit in column 3, line
            ' RGB in columns 4 to 6 and line solidity in column 7. Colours and solidity are scaled
            ' from 0-255 to 0-1, and the limit is kept raw. Water rows are stored reversed, so row
            ' 0 fills level 9 and row 9 fills level 0.
            For c = 0 To game.Data.StringListObj(listid).Length
                c2 = c
                If seahex = True Then c2 = 9 - c

                ' Val reads the leading number of each cell and gives 0 when the text does not
                ' start with one.
                shade_red(c2) = Val(game.Data.StringListObj(listid).Data(c, 0)) / 255
                shade_green(c2) = Val(game.Data.StringListObj(listid).Data(c, 1)) / 255
                shade_blue(c2) = Val(game.Data.StringListObj(listid).Data(c, 2)) / 255
                heightlimit(c2) = Val(game.Data.StringListObj(listid).Data(c, 3))
                line_red(c2) = Val(game.Data.StringListObj(listid).Data(c, 4)) / 255
                line_green(c2) = Val(game.Data.StringListObj(listid).Data(c, 5)) / 255
                line_blue(c2) = Val(game.Data.StringListObj(listid).Data(c, 6)) / 255
                line_solidity(c2) = Val(game.Data.StringListObj(listid).Data(c, 7)) / 255
            Next
        End If


        h = 0

        ' Tile size in pixels, used for the source cell on every sprite sheet and for the target
        ' rectangle alike.
        Dim xsize, ysize As Integer
        If Zoom = 0 Then
            xsize = 64
            ysize = 48
        ElseIf Zoom = -1 Then
            xsize = 32
            ysize = 24
        Else
            xsize = 128
            ysize = 96
        End If


        ' Base layer: the white hex shape, tinted with this level's colour at opacity limit/255.
        ' For example, a land hex at level 1 with the defaults gets 50/255, and CurrHeight becomes
        ' 50 so later layers add only the rest. A limit of 0 draws nothing and leaves CurrHeight
        ' at 0.
        If hd.cHeight >= minheight And hd.cHeight <= maxheight Then
            c = heightlimit(hd.cHeight)
            ' This test reads the landscape directly. So in the interior-sea pass every sea,
            ' including an interior one that seahex counts as land, uses the level-0 limit
            ' whatever its own level.
            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True And forInteriorSea = True Then
                c = heightlimit(0)
            End If

            If c > 0 And c < 255 Then

                DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.WHITEHEX, Zoom), New Rectangle(0, 0, xsize, ysize), New Rectangle(tx, ty, xsize, ysize), shade_red(hd.cHeight), shade_green(hd.cHeight), shade_blue(hd.cHeight), c / 255, Nothing)
                CurrHeight = c
            End If
        Else
            Exit Sub
        End If



        ' In the interior-sea pass a sea hex gets only the base tint; rivers, beaches and contours
        ' are skipped.
        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True Then
            If forInteriorSea = True Then Exit Sub
        End If

        ' Height-map data for the six neighbours, indexed 1 to 6 by side, with slot 0 left empty.
        ' Later tests check hd.neighbourCoord(c).onmap before relying on a neighbour.
        Dim HexPlus(6) As HexHeightMapData
        For c = 1 To 6
            HexPlus(c) = New HexHeightMapData(game, hd.neighbourCoord(c).x, hd.neighbourCoord(c).y, hd.neighbourCoord(c).map, forInteriorSea)
        Next

        ' riverline(c) = 1 marks side c for a river-side shadow in the last section. drawshadow
        ' records whether any side was marked.
        ReDim riverline(6)


        ' River shadows are considered only for land hexes above level 0, and only toward
        ' neighbours that are on the map and also above level 0.
        If seahex = False Then
            If hd.cHeight > 0 Then
                For c = 1 To 6
                    If hd.neighbourCoord(c).onmap = True And HexPlus(c).cHeight > 0 Then
                        ' Side numbers wrap around 1 to 6. For side c: a is the side opposite c
                        ' plus one, c1 the side after a, b the side before c, rb the side after c,
                        ' and rad the side before b. For example, c = 1 gives a = 5, c1 = 6, b =
                        ' 6, rb = 2 and rad = 5.
                        a = c + 3
                        If a > 6 Then a -= 6

                        a += 1
                        If a > 6 Then a = 1

                        c1 = a + 1
                        If c1 > 6 Then c1 = 1

                        b = c - 1
                        If b < 1 Then b = 6
                        c2 = b + 3

                        rb = c + 1
                        If rb > 6 Then rb = 1

                        If c2 > 6 Then c2 -= 6

                        rad = b - 1
                        If rad < 1 Then rad = 6

                        Dim a_riverheight, b_riverheight As Integer

                        ' RiverType is indexed by side minus one. A river on side c
                        ' (a_riverheight) or side b (b_riverheight) counts only when its
                        ' GetRiverHeight at that side is at least 1; otherwise it is set to -1,
                        ' meaning no river.
                        a_riverheight = game.Data.MapObj(0).HexObj(cx, cy).RiverType(c - 1)
                        If a_riverheight > -1 Then
                            If game.Data.RiverTypeObj(a_riverheight).GetRiverHeight(game, cx, cy, c - 1) < 1 Then a_riverheight = -1
                        End If
                        b_riverheight = game.Data.MapObj(0).HexObj(cx, cy).RiverType(b - 1)
                        If b_riverheight > -1 Then
                            If game.Data.RiverTypeObj(b_riverheight).GetRiverHeight(game, cx, cy, b - 1) < 1 Then b_riverheight = -1
                        End If

                        ' With no counting river on side c or b, the shadow is marked when
                        ' neighbour c has a river height applied on its side a but this hex has
                        ' none on sides c and b. It is dropped when neighbour b or c has a first
                        ' contour at or above this hex's first contour, or when neighbour c, b or
                        ' rb is off the map.
                        If a_riverheight = -1 And b_riverheight = -1 Then
                            If HexPlus(c).riverHeightApplied(a) = 1 AndAlso hd.riverHeightApplied(c) = 0 AndAlso hd.riverHeightApplied(b) = 0 Then

                                Dim drawriver As Boolean
                                drawriver = True
                                If hd.lineHeightLevel(1) <= HexPlus(b).lineHeightLevel(1) And HexPlus(b).lineHeightLevel(1) >= 1 Then drawriver = False
                                If hd.lineHeightLevel(1) <= HexPlus(c).lineHeightLevel(1) And HexPlus(c).lineHeightLevel(1) >= 1 Then drawriver = False

                                If hd.neighbourCoord(c).onmap = False Then drawriver = False
                                If hd.neighbourCoord(b).onmap = False Then drawriver = False
                                If hd.neighbourCoord(rb).onmap = False Then drawriver = False
                                If drawriver = True Then
                                    drawshadow = True
                                    riverline(c) = 1
                                End If
                            End If

                        Else
                            ' When a counting river touches side c or b, the shadow also needs a
                            ' river of height at least 1 on neighbour c's side a. The rules below
                            ' run in order, and each overwrites drawriver, so later ones win. The
                            ' two rules after the height-difference test can turn it back on, and
                            ' everything from the zero-height test down can only turn it off.
                            Dim riverht As Integer = game.Data.MapObj(0).HexObj(hd.neighbourCoord(c).x, hd.neighbourCoord(c).y).RiverType(a - 1)
                            If riverht > -1 Then
                                If game.Data.RiverTypeObj(riverht).GetRiverHeight(game, hd.neighbourCoord(c).x, hd.neighbourCoord(c).y, a - 1) < 1 Then riverht = -1
                            End If

                            If (riverht > -1) Then
                                Dim drawriver As Boolean
                                drawriver = False
                                ' Start true when this hex is as high as the higher of neighbours
                                ' b and c, or when neighbour rb or rad has three lines. Then
                                ' require neighbours b and c to differ by exactly one level.
                                If System.Math.Max(HexPlus(b).cHeight, HexPlus(c).cHeight) = hd.cHeight Then drawriver = True
                                If HexPlus(rb).maxLines = 3 Then drawriver = True
                                If HexPlus(rad).maxLines = 3 Then drawriver = True

                                If Math.Abs(HexPlus(b).cHeight - HexPlus(c).cHeight) <> 1 Then drawriver = False

                                ' Turn it back on when this hex is more than one level above
                                ' neighbour c but not above neighbour b; for example, levels 4, 2
                                ' and 5 for this hex, c and b.
                                If hd.cHeight > HexPlus(c).cHeight + 1 And hd.cHeight <= HexPlus(b).cHeight Then drawriver = True

                                ' Also true when a counting river on side b or c has no river
                                ' height applied on this hex's side yet, while neighbour c has one
                                ' applied on its side a or c1. And binds tighter than Or, so the
                                ' first group reads as (river on b and b not applied) or (river on
                                ' c and c not applied).
                                If (b_riverheight > -1 And hd.riverHeightApplied(b) < 1 Or a_riverheight > -1 And hd.riverHeightApplied(c) < 1) AndAlso (HexPlus(c).riverHeightApplied(a) > 0 Or HexPlus(c).riverHeightApplied(c1) > 0) Then drawriver = True

                                ' Vetoes: a neighbour at level 0; a river on side b where
                                ' neighbour rad is no higher than b and lower than this hex; a
                                ' neighbour exactly three levels up; a hex that has lines but
                                ' whose first contour is level 0.
                                If (HexPlus(b).cHeight = 0 Or HexPlus(c).cHeight = 0) Then drawriver = False
                                If b_riverheight > -1 AndAlso (HexPlus(rad).cHeight <= HexPlus(b).cHeight And HexPlus(rad).cHeight < hd.cHeight) Then drawriver = False
                                If (HexPlus(c).cHeight - hd.cHeight) = 3 Then drawriver = False
                                If (HexPlus(b).cHeight - hd.cHeight) = 3 Then drawriver = False
                                If hd.maxLines > 0 And hd.lineHeightLevel(1) = 0 Then drawriver = False
                                ' Further vetoes: this hex's first contour equals neighbour b's or
                                ' c's first or second contour while the raw river entry on side b,
                                ' or for second contours on both b and c, is -1. This hex having
                                ' three lines, or neighbour c being off the map, also vetoes.
                                If hd.lineHeightLevel(1) = HexPlus(b).lineHeightLevel(1) And HexPlus(b).lineHeightLevel(1) >= 1 AndAlso game.Data.MapObj(0).HexObj(cx, cy).RiverType(b - 1) = -1 Then drawriver = False
                                If hd.lineHeightLevel(1) = HexPlus(c).lineHeightLevel(1) And HexPlus(c).lineHeightLevel(1) >= 1 AndAlso game.Data.MapObj(0).HexObj(cx, cy).RiverType(b - 1) = -1 Then drawriver = False

                                If hd.lineHeightLevel(1) = HexPlus(b).lineHeightLevel(2) And HexPlus(b).lineHeightLevel(2) >= 1 AndAlso (game.Data.MapObj(0).HexObj(cx, cy).RiverType(b - 1) = -1 And game.Data.MapObj(0).HexObj(cx, cy).RiverType(c - 1) = -1) Then drawriver = False
                                If hd.lineHeightLevel(1) = HexPlus(c).lineHeightLevel(2) And HexPlus(c).lineHeightLevel(2) >= 1 AndAlso (game.Data.MapObj(0).HexObj(cx, cy).RiverType(b - 1) = -1 And game.Data.MapObj(0).HexObj(cx, cy).RiverType(c - 1) = -1) Then drawriver = False

                                If hd.maxLines = 3 Then drawriver = False

                                If hd.neighbourCoord(c).onmap = False Then drawriver = False
                                If drawriver = True Then
                                    drawshadow = True
                                    riverline(c) = 1
                                End If
                            End If

                        End If
                    End If
                Next

            End If
        End If

        'shows beach dots
        If THINLINES = True And seahex = False Then
            ' Beaches are drawn only for land hexes that are not interior seas, and only when
            ' RuleVar 417 names a string list that exists.
            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).IsSea = True And game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cx, cy).LandscapeType).Interior = True Then
            Else
                listid = -1
                If game.Data.RuleVar(417) > 0 Then
                    listid = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(417)))
                End If

                If listid > -1 Then
                    drawline = New Integer(6) {}
                    Dim sumdrawline As Integer = 0 'cHeight = 0 and no sea hex neighbours lower than land

                    beachline_used = New Boolean(6) {}
                    Dim sumline_used As Integer = 0

                    ' drawline(c) = 0 marks a level-0 hex touching sea on side c; these sides pick
                    ' the full beach sprite. Otherwise a corner mark (beachline_used) is decided
                    ' by looking past neighbour c across its side rb, the side opposite c plus one
                    ' (c = 1 gives rb = 5). A mark is set for a level-0 neighbour with sea beyond
                    ' it, or for a sea neighbour with level-0 land beyond it when this hex is
                    ' above level 0.
                    For c = 1 To 6
                        drawline(c) = 1
                        beachline_used(c) = False
                        If HexPlus(c).seaHex = True And hd.cHeight = 0 Then
                            drawline(c) = 0
                            sumdrawline += 1
                        Else
                            rb = c + 3
                            If rb > 6 Then rb = rb - 6

                            rb += 1
                            If rb > 6 Then rb = 1

                            If HexPlus(c).neighbourCoord(rb).onmap = True And HexPlus(c).cHeight = 0 Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(HexPlus(c).neighbourCoord(rb).x, HexPlus(c).neighbourCoord(rb).y).LandscapeType).IsSea = True Then
                                    beachline_used(c) = True
                                    sumline_used += 1
                                End If
                            End If
                            If HexPlus(c).neighbourCoord(rb).onmap = True And HexPlus(c).seaHex = True And hd.cHeight > 0 Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(HexPlus(c).neighbourCoord(rb).x, HexPlus(c).neighbourCoord(rb).y).LandscapeType).IsSea = False Then
                                    If game.Data.MapObj(0).HexObj(HexPlus(c).neighbourCoord(rb).x, HexPlus(c).neighbourCoord(rb).y).HeightLevel = 0 Then
                                        beachline_used(c) = True
                                        sumline_used += 1
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' The defaults are a sand colour at opacity 175/255. Every row of the beach
                    ' list overwrites them, so the values of its last row are the ones drawn.
                    If sumdrawline > 0 Or sumline_used > 0 Then
                        beach_red = 0.9
                        beach_green = 0.8
                        beach_blue = 0.7
                        col = 175

                        If listid > -1 Then
                            For c = 0 To game.Data.StringListObj(listid).Length
                                c2 = c
                                If seahex = True Then c2 = 9 - c
                                beach_red = Val(game.Data.StringListObj(listid).Data(c, 0)) / 255
                                beach_green = Val(game.Data.StringListObj(listid).Data(c, 1)) / 255
                                beach_blue = Val(game.Data.StringListObj(listid).Data(c, 2)) / 255
                                col = Val(game.Data.StringListObj(listid).Data(c, 3))
                            Next
                        End If

                        ' A level-0 hex with sea neighbours gets the full beach sprite chosen by
                        ' the six side flags, and its corner marks are cleared so they are not
                        ' drawn over it. SPRITE64 turns the six 0/1 flags into a sheet index, and
                        ' SHEETX and SHEETY give that cell's column and row; every whole-tile
                        ' sprite below uses the same lookup. An opacity of 0 skips the sprite.
                        If sumdrawline > 0 Then
                            For c = 1 To 6
                                beachline_used(c) = False
                            Next
                            sheet = game.SPRITE64(drawline(1), drawline(2), drawline(3), drawline(4), drawline(5), drawline(6))
                            If col > 0 Then
                                DrawMod.DrawSimplePart2ColouredNew(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_BEACH, Zoom), New Rectangle(game.SHEETX(sheet) * xsize, game.SHEETY(sheet) * ysize, xsize, ysize), New Rectangle(tx, ty, xsize, ysize), beach_red, beach_green, beach_blue, col / 255)
                            End If
                        End If

                        ' Each remaining corner mark is column 4, row c - 1 of the transition
                        ' shadow sheet, tinted with the beach colour. At zoom 1, side 3 reads the
                        ' cell at (512, 192).
                        For c = 1 To 6
                            If beachline_used(c) = True Then
                                ra = 4
                                rb = c - 1
                                DrawMod.DrawSimplePart2ColouredNew(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle(ra * xsize, rb * ysize, xsize, ysize), New Rectangle(tx, ty, xsize, ysize), beach_red, beach_green, beach_blue, col / 255)
                            End If
                        Next
                    End If
                End If
            End If
        End If

        ' Contours are drawn per line index, from hd.maxLines down to 1, so lower indices land on
        ' top; a level of -999 means that line is absent. Each pass works out which sides are low
        ' (drawline) and which sides need a junction with a neighbour's line (edgeline). It then
        ' draws either one whole sprite or a sprite built from the seven tile pieces.
        For h = hd.maxLines To 1 Step -1
            If hd.lineHeightLevel(h) > -999 Then
                drawline = New Integer(6) {}
                Dim havedrawline As Boolean = False

                edgeline = New Integer(6) {}
                Dim offset() As Integer = New Integer(6) {}
                line_used = New Integer(6) {}
                Dim usesecondline(6) As Boolean

                ' drawline(c) is 0 for sides whose neighbour is at or below this contour level and
                ' 1 for higher neighbours. havedrawline records that at least one side is low
                ' enough for the contour to show. edgeline starts as a copy of drawline.
                For c = 1 To 6
                    If hd.neighbourHeight(c) <= hd.lineHeightLevel(h) Then
                        drawline(c) = 0
                        havedrawline = True
                        edgeline(c) = 0
                    Else
                        drawline(c) = 1
                        edgeline(c) = 1
                    End If
                Next

                For c = 1 To 6
                    If drawline(c) = 1 Then

                        ' a and rad are the sides before and after c. A high side c flanked by two
                        ' low sides is cleared when neighbour c has lines and its level at the
                        ' same index differs from this one.
                        a = c - 1
                        rad = c + 1
                        If a < 1 Then a = 6
                        If rad > 6 Then rad = 1

                        If drawline(a) = 0 And drawline(rad) = 0 Then '1 thin wide lines do not draw 3 lines from same point
                            If HexPlus(c).maxLines > 0 Then
                                If HexPlus(c).lineHeightLevel(h) <> hd.lineHeightLevel(h) Then
                                    drawline(c) = 0
                                    edgeline(c) = 0
                                    usesecondline(c) = True

                                End If
                            End If
                        End If

                        If drawline(c) = 1 Then
                            '2 draw land contours in-between two heights
                            b = c + 3
                            ' b is the side opposite c, and rb and ra are the sides either side of
                            ' b, read on neighbour c. For example, c = 2 gives b = 5, rb = 4 and
                            ' ra = 6.
                            If b > 6 Then b -= 6
                            rb = b - 1
                            If rb < 1 Then rb = 6
                            ra = b + 1
                            If ra > 6 Then ra = 1

                            ' A high side c is also cleared when all of the following hold. Each
                            ' flank is either low or has a river height on neighbour c. Neighbour
                            ' c has lines and a river height at rb or ra. Neighbour c is less than
                            ' two levels above this contour. This contour equals neighbour rad's
                            ' or a's level at the same index. The one exception is the first line
                            ' matching neighbour c's first line, which leaves it unchanged.
                            If (drawline(rad) = 0 Or HexPlus(c).HexRiverHeight(rb) > 0) And (drawline(a) = 0 Or HexPlus(c).HexRiverHeight(ra) > 0) Then
                                If HexPlus(c).maxLines > 0 And (HexPlus(c).HexRiverHeight(rb) > 0 Or HexPlus(c).HexRiverHeight(ra) > 0) Then
                                    If HexPlus(c).cHeight - 2 < hd.lineHeightLevel(h) Then
                                        If h = 1 And HexPlus(c).lineHeightLevel(h) = hd.lineHeightLevel(h) Then
                                            'do nothing
                                        Else
                                            If hd.lineHeightLevel(h) = HexPlus(rad).lineHeightLevel(h) Then
                                                drawline(c) = 0
                                                usesecondline(c) = True
                                                edgeline(c) = 0
                                            End If
                                            If hd.lineHeightLevel(h) = HexPlus(a).lineHeightLevel(h) Then
                                                drawline(c) = 0
                                                usesecondline(c) = True
                                                edgeline(c) = 0
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End If
                Next

                ' line_used(c) records which flank of a remaining junction side is higher: 1 when
                ' side a is higher, 2 when side rad is higher, 0 when they are equal. For a sea
                ' hex, land neighbours count as level 9, the top of the range.
                For c = 1 To 6
                    line_used(c) = 0
                    If edgeline(c) = 1 Then

                        a = c - 1
                        rad = c + 1
                        If a < 1 Then a = 6
                        If rad > 6 Then rad = 1
                        If seahex = True Then
                            ra = HexPlus(a).cHeight
                            rb = HexPlus(rad).cHeight
                            If HexPlus(a).seaHex = False Then ra = 9
                            If HexPlus(rad).seaHex = False Then rb = 9
                            If ra > rb Then line_used(c) = 1
                            If ra < rb Then line_used(c) = 2

                        Else
                            If HexPlus(a).cHeight > HexPlus(rad).cHeight Then line_used(c) = 1
                            If HexPlus(a).cHeight < HexPlus(rad).cHeight Then line_used(c) = 2
                        End If

                        If seahex = False Then

                            ' On land, a counting river on flank a or rad overrides this when the
                            ' contour is one level below the hex. A river on a gives 2 and a river
                            ' on rad gives 1; if both exist, the rad check runs second and wins.
                            ' For example, cHeight 3, contour level 2 and a river on side a give
                            ' line_used = 2.
                            Dim river_a As Integer = game.Data.MapObj(0).HexObj(cx, cy).RiverType(a - 1)
                            If river_a > -1 Then
                                If game.Data.RiverTypeObj(river_a).GetRiverHeight(game, cx, cy, a - 1) < 1 Then river_a = -1
                            End If
                            Dim river_b As Integer = game.Data.MapObj(0).HexObj(cx, cy).RiverType(rad - 1)
                            If river_b > -1 Then
                                If game.Data.RiverTypeObj(river_b).GetRiverHeight(game, cx, cy, rad - 1) < 1 Then river_b = -1
                            End If


                            If river_a > -1 Then
                                r2 = 1
                                If hd.lineHeightLevel(h) = hd.cHeight - r2 Then line_used(c) = 2

                            End If
                            If river_b > -1 Then
                                r2 = 1
                                If hd.lineHeightLevel(h) = hd.cHeight - r2 Then line_used(c) = 1

                            End If
                        End If

                        ' A junction side is dropped when both of its flanks are high, or when
                        ' neighbour c is off the map.
                        If drawline(a) > 0 And drawline(rad) > 0 Then edgeline(c) = 0

                        If hd.neighbourCoord(c).onmap = False Then
                            edgeline(c) = 0
                        End If

                    End If
                Next c
                foundline = False

                ' Each remaining junction side looks for the same level among neighbour c's lines.
                ' If it is found at a different index, edgeline becomes 3, offset keeps that
                ' index, and foundline switches this pass to piecewise drawing. Otherwise edgeline
                ' becomes 2.
                For c = 1 To 6
                    If edgeline(c) = 1 Then
                        a = 999
                        For r = 1 To HexPlus(c).maxLines
                            If HexPlus(c).lineHeightLevel(r) = hd.lineHeightLevel(h) Then
                                a = r
                                Exit For
                            End If
                        Next
                        If a < 999 And a <> h Then
                            'draw on same level as neighbouring line
                            edgeline(c) = 3
                            offset(c) = a
                            foundline = True
                        Else
                            edgeline(c) = 2
                        End If
                    End If

                Next

                ' Without junctions the whole tile is drawn at once: the shadow sprite for this
                ' line index, tinted with this level's colour, then the line sprite. Only indices
                ' 1 to 3 have sprites.
                If havedrawline = True Then
                    If foundline = False Then

                        sheet = game.SPRITE64(drawline(1), drawline(2), drawline(3), drawline(4), drawline(5), drawline(6))
                        c = heightlimit(hd.lineHeightLevel(h))
                        c1 = hd.lineHeightLevel(h)
                        If c > 0 And c < 255 Then
                            ' The opacity is chosen so that the total over what is already laid
                            ' reaches the level's limit: col = 255 (c - CurrHeight) / (255 -
                            ' CurrHeight). With a base of 32 and a limit of 50, col = 255 * 18 /
                            ' 223, about 21; composited over 32/255, this brings coverage to about
                            ' 50/255. A limit at or below CurrHeight gives a col of zero or less.
                            col = CInt(255 * (c - CurrHeight) / (255 - CurrHeight))


                            If h = 1 Then
                                DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW1, Zoom), New Rectangle(game.SHEETX(sheet) * xsize, game.SHEETY(sheet) * ysize, xsize, ysize), New Rectangle(tx, ty, xsize, ysize), shade_red(c1), shade_green(c1), shade_blue(c1), col / 255, Nothing)
                            End If
                            If h = 2 Then
                                DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW2, Zoom), New Rectangle(game.SHEETX(sheet) * xsize, game.SHEETY(sheet) * ysize, xsize, ysize), New Rectangle(tx, ty, xsize, ysize), shade_red(c1), shade_green(c1), shade_blue(c1), col / 255, Nothing)
                            End If
                            If h = 3 Then
                                DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW3, Zoom), New Rectangle(game.SHEETX(sheet) * xsize, game.SHEETY(sheet) * ysize, xsize, ysize), New Rectangle(tx, ty, xsize, ysize), shade_red(c1), shade_green(c1), shade_blue(c1), col / 255, Nothing)
                            End If
                            ' CurrHeight follows the limit only when the shadow's limit was in
                            ' range.
                            CurrHeight = c
                        End If

                        ' A solidity of exactly 1 draws the line sprite in its own colours. Any
                        ' other value tints it with the level's line colour and uses the solidity
                        ' as opacity.
                        If line_solidity(c1) = 1 Then
                            If h = 1 Then
                                DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle(game.SHEETX(sheet) * xsize, game.SHEETY(sheet) * ysize, xsize, ysize), New Rectangle(tx, ty, xsize, ysize))
                            End If
                            If h = 2 Then
                                DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle(game.SHEETX(sheet) * xsize, game.SHEETY(sheet) * ysize, xsize, ysize), New Rectangle(tx, ty, xsize, ysize))
                            End If
                            If h = 3 Then
                                DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle(game.SHEETX(sheet) * xsize, game.SHEETY(sheet) * ysize, xsize, ysize), New Rectangle(tx, ty, xsize, ysize))
                            End If
                        Else
                            If h = 1 Then
                                DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle(game.SHEETX(sheet) * xsize, game.SHEETY(sheet) * ysize, xsize, ysize), New Rectangle(tx, ty, xsize, ysize), line_red(c1), line_green(c1), line_blue(c1), line_solidity(c1), Nothing)
                            End If
                            If h = 2 Then
                                DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle(game.SHEETX(sheet) * xsize, game.SHEETY(sheet) * ysize, xsize, ysize), New Rectangle(tx, ty, xsize, ysize), line_red(c1), line_green(c1), line_blue(c1), line_solidity(c1), Nothing)
                            End If
                            If h = 3 Then
                                DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle(game.SHEETX(sheet) * xsize, game.SHEETY(sheet) * ysize, xsize, ysize), New Rectangle(tx, ty, xsize, ysize), line_red(c1), line_green(c1), line_blue(c1), line_solidity(c1), Nothing)
                            End If
                        End If

                    ElseIf foundline = True Then
                        'T-junctions to rivers
                        brightest_shadow = CurrHeight
                        ' With junctions the tile is built piece by piece. Pieces 0 to 6 all
                        ' measure opacity from the same starting CurrHeight, and brightest_shadow
                        ' collects the highest limit drawn. CurrHeight is raised only after the
                        ' loop, so pieces of the same level do not dim each other. Piece 0, the
                        ' centre, never passes a junction test and always takes the ordinary
                        ' contour sprite.
                        For c = 0 To 6
                            If c >= 1 And c <= 3 And edgeline(c) = 3 And h > 1 Then

                                a = 0
                                rad = 0
                                rb = 0

                                ' Sides 1 to 3 with a junction, from the second line index up,
                                ' take a cell of the transition sheets. The row is 2(c - 1), plus
                                ' 1 when flank a is higher, and column rad comes from the pair
                                ' (offset, h). For example, c = 2, line_used 1, offset 1 and h = 3
                                ' give row 3, column 2, so at zoom 1 piece 2 is read from (352,
                                ' 288) at 32x48.
                                shadow_brush = (c - 1) * 2
                                rad = 0
                                If line_used(c) = 1 Then shadow_brush += 1

                                If offset(c) = 1 And h = 2 Then
                                    rad = 0
                                End If
                                If offset(c) = 3 And h = 2 Then
                                    rad = 1
                                End If

                                If offset(c) = 1 And h = 3 Then
                                    rad = 2
                                End If
                                If offset(c) = 2 And h = 3 Then
                                    rad = 3
                                End If

                                c1 = heightlimit(hd.lineHeightLevel(h))
                                c2 = hd.lineHeightLevel(h)
                                If c1 > 0 And c1 < 255 Then
                                    col = CInt(255 * (c1 - CurrHeight) / (255 - CurrHeight))

                                    DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle(rad * xsize + x_offset(c), shadow_brush * ysize + y_offset(c), x_width(c), y_width(c)), New Rectangle(tx + x_offset(c), ty + y_offset(c), x_width(c), y_width(c)), shade_red(c2), shade_green(c2), shade_blue(c2), col / 255, Nothing)

                                    If c1 > brightest_shadow Then brightest_shadow = c1
                                End If

                                If line_solidity(c2) = 1 Then
                                    DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(rad * xsize + x_offset(c), shadow_brush * ysize + y_offset(c), x_width(c), y_width(c)), New Rectangle(tx + x_offset(c), ty + y_offset(c), x_width(c), y_width(c)))
                                Else
                                    DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(rad * xsize + x_offset(c), shadow_brush * ysize + y_offset(c), x_width(c), y_width(c)), New Rectangle(tx + x_offset(c), ty + y_offset(c), x_width(c), y_width(c)), line_red(c2), line_green(c2), line_blue(c2), line_solidity(c2), Nothing)
                                End If

                            ElseIf c >= 4 And c <= 6 And edgeline(c) = 3 And offset(c) = 1 Then

                                a = 0
                                rad = 0
                                rb = 0

                                ' Sides 4 to 6 take a junction cell only when the matching line is
                                ' the neighbour's first. Side 4 uses row 6, side 5 row 10 and side
                                ' 6 row 8, plus 1 when flank rad is higher. Sides 5 and 6 use the
                                ' columns in mirror order: h = 2 gives column 3 and h = 3 gives
                                ' column 1.
                                shadow_brush = (c - 1) * 2
                                rad = 0
                                If c = 5 Then shadow_brush += 2
                                If c = 6 Then shadow_brush -= 2

                                If line_used(c) = 2 Then shadow_brush += 1

                                If c = 4 Then
                                    If offset(c) = 1 And h = 2 Then
                                        rad = 0
                                    End If
                                    If offset(c) = 3 And h = 2 Then
                                        rad = 1
                                    End If

                                    If offset(c) = 1 And h = 3 Then
                                        rad = 2
                                    End If
                                    If offset(c) = 2 And h = 3 Then
                                        rad = 3
                                    End If

                                ElseIf c = 5 Or c = 6 Then
                                    If offset(c) = 1 And h = 2 Then
                                        rad = 3
                                    End If
                                    If offset(c) = 3 And h = 2 Then
                                        rad = 2
                                    End If

                                    If offset(c) = 1 And h = 3 Then
                                        rad = 1
                                    End If
                                    If offset(c) = 2 And h = 3 Then
                                        rad = 0
                                    End If
                                End If

                                c1 = heightlimit(hd.lineHeightLevel(h))
                                c2 = hd.lineHeightLevel(h)
                                If c1 > 0 And c1 < 255 Then
                                    col = CInt(255 * (c1 - CurrHeight) / (255 - CurrHeight))

                                    DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle(rad * xsize + x_offset(c), shadow_brush * ysize + y_offset(c), x_width(c), y_width(c)), New Rectangle(tx + x_offset(c), ty + y_offset(c), x_width(c), y_width(c)), shade_red(c2), shade_green(c2), shade_blue(c2), col / 255, Nothing)

                                    If c1 > brightest_shadow Then brightest_shadow = c1
                                End If

                                If line_solidity(c2) = 1 Then
                                    DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(rad * xsize + x_offset(c), shadow_brush * ysize + y_offset(c), x_width(c), y_width(c)), New Rectangle(tx + x_offset(c), ty + y_offset(c), x_width(c), y_width(c)))
                                Else
                                    DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(rad * xsize + x_offset(c), shadow_brush * ysize + y_offset(c), x_width(c), y_width(c)), New Rectangle(tx + x_offset(c), ty + y_offset(c), x_width(c), y_width(c)), line_red(c2), line_green(c2), line_blue(c2), line_solidity(c2), Nothing)
                                End If


                            Else     'draw land contour lines

                                ' Every other piece, including junction sides outside the two
                                ' cases above, is cut from the ordinary contour sprites at that
                                ' piece's rectangle.
                                sheet = game.SPRITE64(drawline(1), drawline(2), drawline(3), drawline(4), drawline(5), drawline(6))
                                c1 = heightlimit(hd.lineHeightLevel(h))
                                c2 = hd.lineHeightLevel(h)
                                If c1 > 0 And c1 < 255 Then

                                    col = CInt(255 * (c1 - CurrHeight) / (255 - CurrHeight))


                                    If h = 1 Then
                                        DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW1, Zoom), New Rectangle(game.SHEETX(sheet) * xsize + x_offset(c), game.SHEETY(sheet) * ysize + y_offset(c), x_width(c), y_width(c)), New Rectangle(tx + x_offset(c), ty + y_offset(c), x_width(c), y_width(c)), shade_red(c2), shade_green(c2), shade_blue(c2), col / 255, Nothing)
                                    End If
                                    If h = 2 Then
                                        DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW2, Zoom), New Rectangle(game.SHEETX(sheet) * xsize + x_offset(c), game.SHEETY(sheet) * ysize + y_offset(c), x_width(c), y_width(c)), New Rectangle(tx + x_offset(c), ty + y_offset(c), x_width(c), y_width(c)), shade_red(c2), shade_green(c2), shade_blue(c2), col / 255, Nothing)
                                    End If
                                    If h = 3 Then
                                        DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_SHADOW3, Zoom), New Rectangle(game.SHEETX(sheet) * xsize + x_offset(c), game.SHEETY(sheet) * ysize + y_offset(c), x_width(c), y_width(c)), New Rectangle(tx + x_offset(c), ty + y_offset(c), x_width(c), y_width(c)), shade_red(c2), shade_green(c2), shade_blue(c2), col / 255, Nothing)
                                    End If
                                    If c1 > brightest_shadow Then brightest_shadow = c1
                                End If

                                If line_solidity(c2) = 1 Then

                                    If h = 1 Then
                                        DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle(game.SHEETX(sheet) * xsize + x_offset(c), game.SHEETY(sheet) * ysize + y_offset(c), x_width(c), y_width(c)), New Rectangle(tx + x_offset(c), ty + y_offset(c), x_width(c), y_width(c)))
                                    End If
                                    If h = 2 Then
                                        DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle(game.SHEETX(sheet) * xsize + x_offset(c), game.SHEETY(sheet) * ysize + y_offset(c), x_width(c), y_width(c)), New Rectangle(tx + x_offset(c), ty + y_offset(c), x_width(c), y_width(c)))
                                    End If
                                    If h = 3 Then
                                        DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle(game.SHEETX(sheet) * xsize + x_offset(c), game.SHEETY(sheet) * ysize + y_offset(c), x_width(c), y_width(c)), New Rectangle(tx + x_offset(c), ty + y_offset(c), x_width(c), y_width(c)))
                                    End If

                                Else

                                    If h = 1 Then
                                        DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE1, Zoom), New Rectangle(game.SHEETX(sheet) * xsize + x_offset(c), game.SHEETY(sheet) * ysize + y_offset(c), x_width(c), y_width(c)), New Rectangle(tx + x_offset(c), ty + y_offset(c), x_width(c), y_width(c)), line_red(c2), line_green(c2), line_blue(c2), line_solidity(c2), Nothing)
                                    End If
                                    If h = 2 Then
                                        DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE2, Zoom), New Rectangle(game.SHEETX(sheet) * xsize + x_offset(c), game.SHEETY(sheet) * ysize + y_offset(c), x_width(c), y_width(c)), New Rectangle(tx + x_offset(c), ty + y_offset(c), x_width(c), y_width(c)), line_red(c2), line_green(c2), line_blue(c2), line_solidity(c2), Nothing)
                                    End If
                                    If h = 3 Then
                                        DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_LINE3, Zoom), New Rectangle(game.SHEETX(sheet) * xsize + x_offset(c), game.SHEETY(sheet) * ysize + y_offset(c), x_width(c), y_width(c)), New Rectangle(tx + x_offset(c), ty + y_offset(c), x_width(c), y_width(c)), line_red(c2), line_green(c2), line_blue(c2), line_solidity(c2), Nothing)
                                    End If
                                End If
                            End If
                        Next
                        ' The next line index and the river shadows measure their opacity from the
                        ' highest limit reached by any piece.
                        CurrHeight = brightest_shadow
                    End If
                End If
            End If
        Next

        ' River-side shadows use column 4, row c - 1 of the transition sheets, at the level just
        ' below this hex (cHeight - 1). Column 5 is used when neighbours c and b share this hex's
        ' level and neighbour c's second line is one level below it. For example, a land hex at
        ' level 3 uses the limit heightlimit(2) = 32.
        If drawshadow = True Then
            If seahex = False Then
                For c = 1 To 6
                    If riverline(c) = 1 And hd.cHeight > 0 Then

                        rad = 4

                        rb = c - 1
                        b = c - 1
                        If b < 1 Then b = 6

                        If hd.cHeight = HexPlus(c).cHeight And hd.cHeight = HexPlus(b).cHeight And HexPlus(c).maxLines > 1 Then
                            If HexPlus(c).lineHeightLevel(2) = hd.cHeight - 1 Then rad = 5
                        End If

                        c1 = heightlimit(hd.cHeight - 1)
                        c2 = hd.cHeight - 1
                        If c1 > 0 And c1 < 255 Then
                            col = CInt(255 * (c1 - CurrHeight) / (255 - CurrHeight))

                            ' Each drawn river shadow raises CurrHeight, so a later marked side is
                            ' measured against the one before it.
                            DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_SHADOW, Zoom), New Rectangle(rad * xsize, rb * ysize, xsize, ysize), New Rectangle(tx, ty, xsize, ysize), shade_red(c2), shade_green(c2), shade_blue(c2), col / 255, Nothing)

                            CurrHeight = c1
                        End If

                        If line_solidity(c2) = 1 Then
                            DrawMod.DrawSimplePart2(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(rad * xsize, rb * ysize, xsize, ysize), New Rectangle(tx, ty, xsize, ysize))
                        Else
                            DrawMod.DrawSimplePart2ColouredNewFast(useg, BitmapStore.GetBitmap(game.HEIGHTMAP_TRANS_LINE, Zoom), New Rectangle(rad * xsize, rb * ysize, xsize, ysize), New Rectangle(tx, ty, xsize, ysize), line_red(c2), line_green(c2), line_blue(c2), line_solidity(c2), Nothing)
                        End If
                    End If
                Next

            End If
        End If

    End Sub
End Class
