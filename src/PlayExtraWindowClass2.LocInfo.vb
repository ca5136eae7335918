' Draws the location panel for the map's selected hex, laid out in a 1024-pixel-wide block centred
' in the window. The panel has a header with the location picture, name and type, then a row of
' 75-pixel stat cells for supply, fuel and, for supply bases, structural and logistical values,
' each with hover help. Below that are five supply-base mode buttons, and to the right are up to
' two stat lists. Whether the numbers, buttons and hover areas appear depends on the hex's owning
' regime compared with the current turn and on the fog-of-war setting.
Imports System.Math

Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Does nothing when the selected hex has no location. The hover rectangles registered through
    ''' AddMouse carry the same coordinates as the drawing, so the drawn layout and the hit areas
    ''' must be moved together.
    ''' </summary>
    Public Sub DrawLocInfo(ByVal g As Graphics)

        ' When the rule variable is positive and left/right-click mode is on, all drawing is
        ' handed to DrawLocInfo1280 and none of the code below runs.
        If Game.Data.RuleVar(701) > 0 And Game.EditObj.useLeftRightClickMode = True Then
            DrawLocInfo1280(g)
            Exit Sub
        End If


        Dim i1 As Integer
        Dim s1 As String
        Dim s2 As String
        Dim s4 As String
        Dim s5 As String
        Dim s3 As String
        Dim size1 As SizeF
        Dim cx As Integer
        Dim locNr As Integer
        Dim locType As Integer
        Dim fow As Boolean
        Dim selectable As Boolean
        Dim sourceLocNr As Integer
        Dim i2 As Integer
        Dim lt As Integer
        Dim supplyBaseMode As Integer
        Dim col1 As Color
        Dim col2 As Color
        Dim col4 As Color
        Dim sr As Rectangle
        Dim dr As Rectangle

        size1 = New SizeF
        locNr = -1
        locType = -1
        fow = True
        selectable = True
        ' Location2 holds the location index for the hex, and -1 means the hex has no location.
        locNr = Game.Data.MapObj(0).HexObj(Game.SelectX, Game.SelectY).Location2
        If locNr = -1 Then
            Exit Sub
        End If
        locType = Game.Data.LocObj(locNr).Type
        ' A hex held by another regime hides the numbers behind "?" (unless fog of war is off)
        ' and suppresses the mode hover help.
        If Game.Data.MapObj(0).HexObj(Game.SelectX, Game.SelectY).Regime <> Game.Data.Turn Then
            fow = False
            selectable = False
        End If
        ' With fog of war off, a foreign hex shows its real numbers and mode buttons. fow stays
        ' False, though, so the buttons get no hover help or click action.
        If Game.Data.FOWOn = False Then
            selectable = True
        End If

        ' This centres the 1024-wide layout in the window. For example, w = 1280 gives cx = 128,
        ' and every x below is offset from it.
        cx = CInt(((w - 1024) / 2))

        DrawMod.DrawBlockGradient2(g, cx + 20, 5, 409, 99, Game.BradatroCol1, Game.BradatroCol2)
        DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, cx + 20, 5, 410, 100, -1, -1)


        lt = Game.Data.LocTypeObj(locType).SmallGraphic
        supplyBaseMode = Game.Data.LocObj(locNr).supplyBaseMode
        ' A base in mode 1 whose supply and fuel are both at or above the type's maximums is drawn
        ' with sprite column 0, the same as a hidden location.
        If supplyBaseMode = 1 AndAlso Game.Data.LocObj(locNr).supply >= Game.Data.LocTypeObj(locType).maxSupply AndAlso Game.Data.LocObj(locNr).fuel >= Game.Data.LocTypeObj(locType).maxFuel Then
            supplyBaseMode = 0
        End If
        If selectable = False Then
            supplyBaseMode = 0
        End If

        ' The small graphic is a strip of 128x96 frames, and the mode selects the column. For
        ' example, mode 3 reads the source rectangle starting at x = 384.
        sr = New Rectangle(128 * supplyBaseMode, 0, 128, 96)
        dr = New Rectangle(cx + 10, 5, 128, 96)
        DrawMod.DrawSimplePart2(g, BitmapStore.GetBitmap(Game.Data.SmallPicNr(lt), 1), sr, dr)

        'draw text
        s1 = Game.Data.LocObj(locNr).Name
        DrawMod.DrawTextColouredBradatro(g, s1, Game.BradatroFont8b, cx + 20 + 108, 10, Color.White, False)
        s1 = Game.Data.LocTypeObj(locType).Name
        DrawMod.DrawTextColouredBradatro(g, s1, Game.BradatroFont13, cx + 20 + 108, 30, Color.White, False)


        ' A 300-pixel rule is drawn at y = 50, followed by vertical gradient dividers at cx+128,
        ' 203, 278 and 353. The loop stops once i1 reaches 428, which gives four dividers 75
        ' pixels apart that frame the stat cells.
        i1 = 128
        DrawMod.DrawBlock(g, cx + i1, 50, 300, 2, Game.BradatroCol3.R, Game.BradatroCol3.G, Game.BradatroCol3.B, 255)
        While i1 < 370
            DrawMod.DrawBlockGradient2(g, cx + i1, 51, 2, 51, Game.BradatroCol3, Game.BradatroCol2)
            i1 += 75
        End While

        ' i2 tracks the left edge of the current stat cell. Each cell centres its value at i2+39
        ' and then moves i2 forward by 23 and then 52, a 75-pixel step in total that matches the
        ' divider spacing.
        i2 = cx + 20 + 108

        'draw supply---------------------------------------------------------------------------------------
        s1 = Game.Data.LocObj(locNr).supply
        ' The numbers are assigned to strings through Visual Basic's implicit conversion. They are
        ' replaced with "?" when the hex belongs to another regime and fog of war is on.
        s2 = Game.Data.LocTypeObj(locType).maxSupply
        If selectable = False Then
            s1 = "?"
            s2 = "?"
        End If
        size1 = g.MeasureString(s1, Game.BradatroFont8b)
        ' The value is centred horizontally on the cell's midpoint by subtracting half its
        ' measured width.
        i1 = CInt(((i2 + 39) - (size1.Width / 2)))
        DrawMod.DrawTextColouredBradatro(g, s1, Game.BradatroFont8b, i1, 79, Color.White, False)

        'draw symbol
        i2 += 23

        ' After the 23-pixel step, the hover rectangle starts back at the cell's left edge (i2 -
        ' 23) and covers the full 75x50 cell below the rule.
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(Game.ICONSUP2, 0), i2, 58)
        'add mouseover
        AddMouse(New Rectangle(i2 - 23, 51, 75, 50), "SUPPLY POINTS", "This Supply Dump has " & s1 & " of its ideal " & s2 & " Supply reserves.", 0, -1)

        'draw fuel---------------------------------------------------------------------------------------
        i2 = i2 + 52
        s1 = Game.Data.LocObj(locNr).fuel
        s2 = Game.Data.LocTypeObj(locType).maxFuel
        If selectable = False Then
            s1 = "?"
            s2 = "?"
        End If
        size1 = g.MeasureString(s1, Game.BradatroFont8b)
        i1 = CInt(((i2 + 39) - (size1.Width / 2)))
        DrawMod.DrawTextColouredBradatro(g, s1, Game.BradatroFont8b, i1, 79, Color.White, False)

        'draw symbol
        i2 += 23

        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(Game.ICONSU1, 0), i2, 58)
        'add mouseover
        AddMouse(New Rectangle(i2 - 23, 51, 75, 50), "FUEL POINTS", "This Supply Dump has " & s1 & " of its ideal " & s2 & " Fuel reserves.", 0, -1)
        ' This moves i2 to the next cell, so the structural and logistical cells follow only for
        ' supply bases.
        i2 += 52

        'draw ideal structural an logistical------------------------------------------------------------------
        If Game.Data.LocTypeObj(locType).isSupplyBase = True Then
            'structural---------------------------------------------------------------------------------------
            s1 = Game.Data.LocObj(locNr).StructuralPts
            s2 = Game.Data.LocTypeObj(locType).StructuralPts
            ' The structural cell shows the current points as a percentage of the type's ideal,
            ' rounded by CInt. For example, 30 of 40 shows "75%".
            s3 = CInt(((100 * Game.Data.LocObj(locNr).StructuralPts) / Game.Data.LocTypeObj(locType).StructuralPts)).ToString & "%"
            If selectable = False Then
                s1 = "?"
                s2 = "?"
                s3 = "?"
            End If
            size1 = g.MeasureString(s3, Game.BradatroFont8b)
            i1 = CInt(((i2 + 39) - (size1.Width / 2)))
            DrawMod.DrawTextColouredBradatro(g, s3, Game.BradatroFont8b, i1, 79, Color.White, False)

            'draw symbol
            i2 += 23

            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(Game.ICONSTR, 0), i2, 58)
            'add mouseover
            AddMouse(New Rectangle(i2 - 23, 51, 75, 50), "STRUCTURAL POINTS", "This Supply Dump has " & s1 & " of its ideal " & s2 & " Structural points.", 0, -1)

            'logistical---------------------------------------------------------------------------------------
            i2 = i2 + 52

            ' A type's maxFuel or maxSupply of 0 shows as 0%. These divisions run before the values
            ' are masked.
            s1 = "0%"
            If Game.Data.LocTypeObj(locType).maxFuel > 0 Then s1 = CInt(100 * (Game.Data.LocObj(locNr).fuel / Game.Data.LocTypeObj(locType).maxFuel)).ToString & "%"
            s2 = "0%"
            If Game.Data.LocTypeObj(locType).maxSupply > 0 Then s2 = CInt(100 * (Game.Data.LocObj(locNr).supply / Game.Data.LocTypeObj(locType).maxSupply)).ToString & "%"
            s5 = CInt(100 * (Game.Data.LocObj(locNr).StructuralPts / Game.Data.LocTypeObj(locType).StructuralPts)).ToString & "%"
            ' The logistical bonus is scaled by the structural ratio and rounded with CInt's
            ' banker's rounding. For example, Logistical 10 with 30 of 40 points gives 7.5, which
            ' is shown as "+8".
            s3 = "+" & CInt(Game.Data.LocTypeObj(locType).Logistical * (Game.Data.LocObj(locNr).StructuralPts / Game.Data.LocTypeObj(locType).StructuralPts)).ToString
            s4 = Game.Data.LocTypeObj(locType).Logistical.ToString
            If selectable = False Then
                s1 = "?"
                s2 = "?"
                s3 = "?"
                s4 = "?"
            End If
            size1 = g.MeasureString(s3, Game.BradatroFont8b)
            i1 = CInt(((i2 + 39) - (size1.Width / 2)))
            DrawMod.DrawTextColouredBradatro(g, s3, Game.BradatroFont8b, i1, 79, Color.White, False)

            'draw symbol
            i2 += 23

            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(Game.ICONAP1, 0), i2, 58)
            'add mouseover

            AddMouse(New Rectangle(i2 - 23, 51, 75, 50), "LOGISTICAL BONUS", "This Supply Dump gives " & s3 & " of its ideal +" & s4 & " AP of Logistical Bonus. This is because the base has " & s2 & " Supply reserves and " & s1 & " Fuel reserves. Structural Points are at " & s5 & ".", 0, -1)

            i2 += 52
        End If

        'draw supply base mode
        i1 = cx + 22
        ' The mode buttons and both stat lists are drawn only when the numbers are visible. The
        ' five buttons themselves appear only for supply-base types.
        If selectable = True Then
            If Game.Data.LocTypeObj(locType).isSupplyBase = True Then
                For i = 1 To 5
                    col1 = Game.BradatroCol1
                    col2 = Game.BradatroCol2
                    col4 = Color.White
                    ' The current mode keeps full colour. When the mode is fixed, the other
                    ' buttons are darkened more strongly (-130 for the background and -150 for the
                    ' text instead of -70), which marks them as unavailable.
                    If Game.Data.LocObj(locNr).supplyBaseFixed > 0 Then
                        If i <> Game.Data.LocObj(locNr).supplyBaseMode Then
                            col1 = DrawMod.LightenColor(col1, -130)
                            col2 = DrawMod.LightenColor(col2, -130)
                            col4 = DrawMod.LightenColor(col4, -150)
                        End If
                    Else
                        If i <> Game.Data.LocObj(locNr).supplyBaseMode Then
                            col1 = DrawMod.LightenColor(col1, -70)
                            col2 = DrawMod.LightenColor(col2, -70)
                            col4 = DrawMod.LightenColor(col4, -70)
                        End If
                    End If

                    ' The buttons are 75 pixels wide and placed 83 pixels apart from cx+22, so
                    ' button 5 starts at cx+354.
                    DrawMod.DrawBlockGradient2(g, i1, 110, 75, 99, col1, col2)
                    DrawMod.DrawFrame(OwnBitmap, BackBitmap, g, i1, 110, 75, 100, -1, -1)

                    s1 = ""
                    If i = 1 Then s1 = "Regular"
                    If i = 2 Then s1 = "Build-Up"
                    If i = 3 Then s1 = "Deplete"
                    If i = 4 Then s1 = "Evacuate"
                    If i = 5 Then s1 = "Destroy"
                    size1 = g.MeasureString(s1, Game.BradatroFont8b)
                    i2 = CInt(((i1 + 37) - (size1.Width / 2)))
                    DrawMod.DrawTextColouredBradatro(g, s1, Game.BradatroFont8b, i2, 120, col4, False)

                    ' A flag icon marks the current mode. "FIXED" is drawn under it only when
                    ' supplyBaseFixed is positive.
                    If i = Game.Data.LocObj(locNr).supplyBaseMode Then
                        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(Game.ICONFLAG, 0), i1 + 24, 140)
                    End If

                    If Game.Data.LocObj(locNr).supplyBaseFixed > 0 And i = Game.Data.LocObj(locNr).supplyBaseMode Then
                        s3 = "FIXED"
                        size1 = g.MeasureString(s3, Game.BradatroFont8b)
                        i2 = CInt(((i1 + 37) - (size1.Width / 2)))
                        DrawMod.DrawTextColouredBradatro(g, s3, Game.BradatroFont8b, i2, 182, col4, False)
                    End If

                    ' The hover area's action code is 200 plus the mode number. It becomes -1,
                    ' meaning no action, for the mode already in use and for every button while
                    ' the mode is fixed.
                    i2 = 200 + i
                    If i = Game.Data.LocObj(locNr).supplyBaseMode Then
                        i2 = -1
                    End If
                    If Game.Data.LocObj(locNr).supplyBaseFixed > 0 Then
                        i2 = -1
                    End If

                    If i = 1 Then s2 = "The Supply Base functions as a Logistical Node. It will NOT request any missing Supply or Fuel."
                    If i = 2 Then s2 = "The Supply Base functions as a Logistical Node. It will request any missing Supply or Fuel."
                    If i = 3 Then s2 = "The Supply Base has no Logistical function. Its Supply and Fuel will be used by your Units."
                    If i = 4 Then s2 = "The Supply Base has no Logistical function. Its Supply and Fuel will be transferred back to high command HQs."
                    If i = 5 Then s2 = "The Supply Base has no Logistical function. Its Supply and Fuel will be destroyed."
                    ' Hover areas are added only for hexes held by the current regime. When fog of
                    ' war is off, foreign hexes get the buttons drawn but not registered.
                    If fow = True Then
                        AddMouse(New Rectangle(i1, 110, 75, 100), s1.ToUpper, s2, i2, -1)
                    End If

                    i1 += 83
                Next i
            End If

            'List Stats
            cx = CInt(((w - 1024) / 2))
            ' The stat lists start 460 pixels into the centred layout, to the right of the
            ' 410-pixel header box.
            cx += 460
            Dim li4 As New ListClass

            'supply stats
            DrawMod.DrawTextColouredBradatro(g, "SUPPLY STATS", Game.BradatroFont8b, cx + 7, 11, Color.White, False)
            ' A location type that is both a supply base and a supply source adds both sets of
            ' rows to the same list. In that case supply, fuel and the per-unit and evacuation
            ' figures appear twice under different labels.
            If Game.Data.LocTypeObj(locType).isSupplyBase = True Then
                s1 = Game.Data.LocObj(locNr).supply.ToString
                li4.add("Supply reserves", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).fuel.ToString
                li4.add("Fuel reserves", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).supplyIn.ToString & "/" & Game.Data.LocObj(locNr).supplyReq.ToString
                li4.add("Supply In/Req", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).fuelIn.ToString & "/" & Game.Data.LocObj(locNr).fuelReq.ToString
                li4.add("Fuel In/Req", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).supplyOutUnits.ToString
                li4.add("Supply to Units", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).fuelOutUnits.ToString
                li4.add("Fuel to Units", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).supplyEvacuated.ToString
                li4.add("Supply evacuated", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).fuelEvacuated.ToString
                li4.add("Fuel evacuated", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).supplyDestroyed.ToString
                li4.add("Supply destroyed", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).fuelDestroyed.ToString
                li4.add("Fuel destroyed", -1, s1, "", "", "", -1, Nothing, -1)
            End If

            ' For supply sources, the same supply and fuel fields are labelled as off-map
            ' reserves, and the request figures are left out.
            If Game.Data.LocTypeObj(locType).isSupplySource = True Then
                s1 = Game.Data.LocObj(locNr).supply.ToString
                li4.add("Supply reserves Off-Map", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).fuel.ToString
                li4.add("Fuel reserves Off Map", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).supplyIn.ToString
                li4.add("Supply In", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).fuelIn.ToString
                li4.add("Fuel In", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).supplyOutUnits.ToString
                li4.add("Supply to Units", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).fuelOutUnits.ToString
                li4.add("Fuel to Units", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).supplyEvacuated.ToString
                li4.add("Supply evacuated", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocObj(locNr).fuelEvacuated.ToString
                li4.add("Fuel evacuated", -1, s1, "", "", "", -1, Nothing, -1)
            End If


            ' The list is rendered into its own 270-pixel-wide bitmap, pasted at (cx, 29) and
            ' disposed right away. The part is not kept between paints, so it is rebuilt every
            ' time the panel is drawn.
            Dim lsp4 As New ListSubPartClass(li4, 10, 270, -1, Game, False, "", False, False, 0, True, 60, False, OwnBitmap, cx, 29, True, Nothing, 16)
            DrawMod.DrawSimple(g, lsp4.Paint, cx, 29)
            lsp4.Dispose()

            ' A fresh list is needed so that the type stats do not get appended after the location
            ' rows drawn above.
            li4 = New ListClass

            'supply base type stats
            If Game.Data.LocTypeObj(locType).isSupplyBase = True Then
                ' The type stats column sits 285 pixels further right and is drawn only for
                ' supply-base types. For other types the code ends with just the first list.
                cx += 285
                DrawMod.DrawTextColouredBradatro(g, "SUPPLY BASE TYPE STATS", Game.BradatroFont8b, cx + 7, 11, Color.White, False)
                s1 = Game.Data.LocTypeObj(locType).maxSupply
                li4.add("Max Supply reserve", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocTypeObj(locType).maxFuel
                li4.add("Max Fuel reserve", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocTypeObj(locType).Logistical
                li4.add("Max Logistical bonus", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocTypeObj(locType).StructuralPts
                li4.add("Ideal Structural points", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocTypeObj(locType).AutoRecoverPts
                li4.add("Auto-Repair", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocTypeObj(locType).supplyRange.ToString & " AP"
                li4.add("Supply Range", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocTypeObj(locType).maxEvacuate.ToString & "%"
                li4.add("Max Evacuate per Turn", -1, s1, "", "", "", -1, Nothing, -1)
                s1 = Game.Data.LocTypeObj(locType).maxDestroy.ToString & "%"
                li4.add("Max Destroy per Turn", -1, s1, "", "", "", -1, Nothing, -1)



                lsp4 = New ListSubPartClass(li4, 10, 270, -1, Game, False, "", False, False, 0, True, 60, False, OwnBitmap, cx, 29, True, Nothing, 16)
                DrawMod.DrawSimple(g, lsp4.Paint, cx, 29)
                lsp4.Dispose()
            End If
        End If

    End Sub


End Class
