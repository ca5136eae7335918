' Draws the information panel for the location on the currently selected hex, or nothing when that
' hex has no location. Whether the hex belongs to the regime whose turn it is, together with the
' fog-of-war setting, decides two things: whether values show as "?" (FOWHide) and whether the
' mode blocks get mouse regions (CanEditSB). The top block shows the location picture, name and
' type, then a row of 75-pixel stat columns, each with a hover region added through AddMouse. When
' values are not hidden, five supply-base mode blocks follow, then one or two stat lists rendered
' through ListSubPartClass. The running x positions ql, qn and tx are reused from step to step, so
' each drawing step depends on the value the previous one left.
Option Strict Off
Option Explicit On

Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports System.Runtime.InteropServices

Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Reads the selection from game.SelectX/SelectY and draws with fixed pixel coordinates for a
    ''' 1280-wide layout.
    ''' </summary>
    Public Sub DrawLocInfo1280(ByVal g As Graphics)
        Dim i As Integer
        Dim st As String
        Dim newstring As String
        Dim texts As String
        Dim uc As String
        Dim uz As String

        Dim SizeX As SizeF = New SizeF
        Dim LocNr As Integer
        Dim LocType As Integer

        LocNr = -1
        LocType = -1
        Dim CanEditSB As Boolean = True
        Dim FOWHide As Boolean = True

        Dim bp As Bitmap
        Dim sr As Rectangle
        Dim dr As Rectangle
        Dim tx As Integer
        Dim d1 As ListClass
        Dim lspc As ListSubPartClass
        Dim colA As Color
        Dim colB As Color
        Dim colText As Color
        Dim ql As Integer
        Dim qm As Integer
        Dim qn As Integer
        Dim qo As Integer
        Dim qq As Integer
        Dim qr As Integer

        ' Location2 holds an index into LocObj, where -1 means the hex has no location and nothing
        ' is drawn.
        LocNr = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location2
        If LocNr = -1 Then Exit Sub
        LocType = game.Data.LocObj(LocNr).Type

        ' Only the regime whose turn it is sees real values and may change the supply-base mode.
        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Then
            CanEditSB = True
            FOWHide = False
        Else
            CanEditSB = False
            FOWHide = True
        End If

        ' With fog of war off, another regime's values and mode blocks are shown, but CanEditSB
        ' stays False, so the mode blocks get no mouse regions.
        If game.Data.FOWOn = False Then
            FOWHide = False
        End If

        ql = (w - 1280) / 2
        ql = 0

        ' The top block's origin ends up at x=33, and every position in that block is an offset
        ' from ql.
        ql += 33

        ' The gradient is one pixel smaller than the 410x100 frame drawn over it.
        DrawMod.DrawBlockGradient2(g, ql + 20, 5, 409, 99, game.BradatroCol1, game.BradatroCol2)
        DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, ql + 20, 5, 410, 100, -1, -1)

        'Picture Base
        qr = game.Data.LocTypeObj(LocType).SmallGraphic
        ' The supply-base mode picks the column of the small-graphic sheet, since the source x is
        ' 128*qm. For example, mode 3 (Deplete) reads x=384 to 512.
        qm = game.Data.LocObj(LocNr).supplyBaseMode

        'Do not paint FLAG when this unit has reached maximum supply OR Is an Enemy Unit (see FOWhide)
        If qm = 1 Then
            ' Regular falls back to the plain picture only when both supply and fuel are at their
            ' type maximum. If either one is short, the regular flag stays.
            If game.Data.LocObj(LocNr).supply >= game.Data.LocTypeObj(LocType).maxSupply AndAlso game.Data.LocObj(LocNr).fuel >= game.Data.LocTypeObj(LocType).maxFuel Then qm = 0
        End If

        ' Hidden locations always use column 0, so the picture does not reveal the mode.
        If FOWHide = True Then qm = 0

        'Picture Flag
        bp = BitmapStore.GetBitmap(game.Data.SmallPicNr(qr), 1)
        ' Every frame on the sheet is 128x96 and is copied at the same size.
        sr = New Rectangle(128 * qm, 0, 128, 96)
        dr = New Rectangle(ql + 10, 5, 128, 96)
        DrawMod.DrawSimplePart2(g, bp, sr, dr)

        st = game.Data.LocObj(LocNr).Name
        DrawMod.DrawTextColouredBradatro(g, st, game.BradatroFont8b, ql + 20 + 108, 10, Color.White, False)

        st = game.Data.LocTypeObj(LocType).Name
        DrawMod.DrawTextColouredBradatro(g, st, game.BradatroFont13, ql + 20 + 108, 30, Color.White, False)

        'Draw Little Blocks at top
        tx = 128
        DrawMod.DrawBlock(g, ql + tx, 50, 300, 2, game.BradatroCol3.R, game.BradatroCol3.G, game.BradatroCol3.B, 255)
        ' The dividers sit at tx = 128, 203, 278 and 353, and the loop stops at 428. They mark the
        ' edges of the 75-pixel stat columns that start at ql+128.
        Do While tx < 370
            DrawMod.DrawBlockGradient2(g, ql + tx, 51, 2, 51, game.BradatroCol3, game.BradatroCol2)

            tx += 75
        Loop

        'Draw text at top left to display various Supply and Fuel Content
        qn = ql + 20 + 108
        ' Under Option Strict Off the number is converted to a string implicitly.
        st = game.Data.LocObj(LocNr).supply
        newstring = game.Data.LocTypeObj(LocType).maxSupply
        If FOWHide = True Then
            st = "?"
            newstring = "?"
        End If
        SizeX = g.MeasureString(st, game.BradatroFont8b)
        ' Centres the text on qn+39, the middle of the 75-wide column that starts at qn. For
        ' example, text 20 pixels wide gives tx=qn+29, and the assignment to an Integer rounds any
        ' fraction.
        tx = (qn + 39 - SizeX.Width / 2)
        DrawMod.DrawTextColouredBradatro(g, st, game.BradatroFont8b, tx, 79, Color.White, False)

        ' The icon sits 23 pixels into the column, and the hover rectangle below steps back to the
        ' column's left edge (qn-23) and covers its full 75x50 area.
        qn += 23
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONSUP2, 0), qn, 58)
        AddMouse(New Rectangle(qn - 23, 51, 75, 50), "SUPPLY POINTS", "This Supply Dump has " & st & " of its ideal " & newstring & " Supply reserves.", 0, -1)


        ' Adding 23 and then 52 moves qn exactly one 75-pixel column to the right.
        qn += 52
        st = game.Data.LocObj(LocNr).fuel
        newstring = game.Data.LocTypeObj(LocType).maxFuel
        If FOWHide = True Then
            st = "?"
            newstring = "?"
        End If
        SizeX = g.MeasureString(st, game.BradatroFont8b)
        tx = (qn + 39 - SizeX.Width / 2)
        DrawMod.DrawTextColouredBradatro(g, st, game.BradatroFont8b, tx, 79, Color.White, False)

        qn += 23
        DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONSU1, 0), qn, 58)
        AddMouse(New Rectangle(qn - 23, 51, 75, 50), "FUEL POINTS", "This Supply Dump has " & st & " of its ideal " & newstring & " Fuel reserves.", 0, -1)

        'Only Supply Bases (not Off Map Supply Sources) can run into combat and must have Structural Pts, Logistical bonus

        qn += 52

        ' Only supply bases add the Structural and Logistical columns, so for other types the row
        ' ends after Fuel.
        If game.Data.LocTypeObj(LocType).isSupplyBase = True Then

            'Draw Structural Points
            st = game.Data.LocObj(LocNr).StructuralPts
            newstring = game.Data.LocTypeObj(LocType).StructuralPts
            ' Shows structural points as a percentage of the type's ideal. For example, 30 of 40
            ' gives 75%, and CInt rounds halves to even, so 12.5 gives 12.
            texts = CInt(100 * game.Data.LocObj(LocNr).StructuralPts / game.Data.LocTypeObj(LocType).StructuralPts).ToString & "%"
            If FOWHide = True Then
                st = "?"
                newstring = "?"
                texts = "?"
            End If
            SizeX = g.MeasureString(texts, game.BradatroFont8b)
            tx = (qn + 39 - SizeX.Width / 2)
            DrawMod.DrawTextColouredBradatro(g, texts, game.BradatroFont8b, tx, 79, Color.White, False)

            qn += 23
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONSTR, 0), qn, 58)
            AddMouse(New Rectangle(qn - 23, 51, 75, 50), "STRUCTURAL POINTS", "This Supply Dump has " & st & " of its ideal " & newstring & " Structural points.", 0, -1)

            qn += 52
            'Draw Logistical Bonus
            st = "0%"
            ' The maxFuel > 0 guard keeps a type with no fuel capacity at "0%" and avoids dividing
            ' by zero. The supply line below works the same way.
            If game.Data.LocTypeObj(LocType).maxFuel > 0 Then st = CInt(100 * (game.Data.LocObj(LocNr).fuel / game.Data.LocTypeObj(LocType).maxFuel)).ToString & "%"
            newstring = "0%"
            If game.Data.LocTypeObj(LocType).maxSupply > 0 Then newstring = CInt(100 * (game.Data.LocObj(LocNr).supply / game.Data.LocTypeObj(LocType).maxSupply)).ToString & "%"

            uc = CInt(100 * (game.Data.LocObj(LocNr).StructuralPts / game.Data.LocTypeObj(LocType).StructuralPts)).ToString & "%"

            ' The bonus scales the type's Logistical value by the structural fraction alone. For
            ' example, Logistical 10 at 30 of 40 points gives 7.5, which CInt turns into 8.
            qo = CInt(game.Data.LocTypeObj(LocType).Logistical * (game.Data.LocObj(LocNr).StructuralPts / game.Data.LocTypeObj(LocType).StructuralPts))
            texts = "+" & qo.ToString
            uz = game.Data.LocTypeObj(LocType).Logistical.ToString

            ' uc is not blanked here, so the structural percentage is still built from real values
            ' for hidden locations. It only appears in the Logistical tooltip.
            If FOWHide = True Then
                st = "?"
                newstring = "?"
                texts = "?"
                uz = "?"
            End If
            SizeX = g.MeasureString(texts, game.BradatroFont8b)
            tx = (qn + 39 - SizeX.Width / 2)
            DrawMod.DrawTextColouredBradatro(g, texts, game.BradatroFont8b, tx, 79, Color.White, False)

            qn += 23
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONAP1, 0), qn, 58)
            ' The supply and fuel percentages appear only in this tooltip text and do not enter
            ' qo.
            AddMouse(New Rectangle(qn - 23, 51, 75, 50), "LOGISTICAL BONUS", "This Supply Dump gives " & texts & " of its ideal +" & uz & " AP of Logistical Bonus. This is because the base has " & newstring & " Supply reserves and " & st & " Fuel reserves. Structural Points are at " & uc & ".", 0, -1)

            qn += 52
        End If

        'Draw supply base FLAGS
        tx = ql + 22

        ' Mode blocks and stat lists are drawn only when values are visible.
        If FOWHide = False Then
            If game.Data.LocTypeObj(LocType).isSupplyBase = True Then
                'Draw little type blocks at the bottom of the big block
                For i = 1 To 5

                    colA = game.BradatroCol1
                    colB = game.BradatroCol2
                    colText = Color.White
                    ' The current mode keeps the base colours. When the mode is fixed, the other
                    ' blocks are darkened more strongly (-130, or -150 for text) than the -70 used
                    ' when it can still be changed.
                    If game.Data.LocObj(LocNr).supplyBaseFixed > 0 Then
                        If i = game.Data.LocObj(LocNr).supplyBaseMode Then
                        Else
                            colA = DrawMod.LightenColor(colA, -130)
                            colB = DrawMod.LightenColor(colB, -130)
                            colText = DrawMod.LightenColor(colText, -150)
                        End If
                    Else
                        If i = game.Data.LocObj(LocNr).supplyBaseMode Then
                        Else
                            colA = DrawMod.LightenColor(colA, -70)
                            colB = DrawMod.LightenColor(colB, -70)
                            colText = DrawMod.LightenColor(colText, -70)
                        End If
                    End If

                    DrawMod.DrawBlockGradient2(g, tx, 110, 75, 99, colA, colB)
                    DrawMod.DrawFrame(Me.OwnBitmap, Me.BackBitmap, g, tx, 110, 75, 100, -1, -1)


                    ' The label index matches the supplyBaseMode values tested above, so the block
                    ' at i is mode i.
                    st = ""
                    If i = 1 Then st = "Regular"
                    If i = 2 Then st = "Build-Up"
                    If i = 3 Then st = "Deplete"
                    If i = 4 Then st = "Evacuate"
                    If i = 5 Then st = "Destroy"

                    SizeX = g.MeasureString(st, game.BradatroFont8b)
                    qn = tx + 37 - SizeX.Width / 2
                    DrawMod.DrawTextColouredBradatro(g, st, game.BradatroFont8b, qn, 120, colText, False)

                    ' The flag icon marks the block of the current mode.
                    If i = game.Data.LocObj(LocNr).supplyBaseMode Then DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.ICONFLAG, 0), tx + 24, 140)

                    'Draw text FIXED if Supply Base is Fixed
                    If game.Data.LocObj(LocNr).supplyBaseFixed > 0 And i = game.Data.LocObj(LocNr).supplyBaseMode Then
                        texts = "FIXED"
                        SizeX = g.MeasureString(texts, game.BradatroFont8b)
                        qn = tx + 37 - SizeX.Width / 2
                        DrawMod.DrawTextColouredBradatro(g, texts, game.BradatroFont8b, qn, 182, colText, False)
                    End If

                    ' Each block gets the code 200+i (201 to 205) for its mouse region. The code
                    ' becomes -1 for the current mode or whenever the mode is fixed.
                    qq = 200 + i
                    If i = game.Data.LocObj(LocNr).supplyBaseMode Then qq = -1
                    If game.Data.LocObj(LocNr).supplyBaseFixed > 0 Then qq = -1

                    If i = 1 Then newstring = "The Supply Base functions as a Logistical Node. It will NOT request any missing Supply or Fuel."
                    If i = 2 Then newstring = "The Supply Base functions as a Logistical Node. It will request any missing Supply or Fuel."
                    If i = 3 Then newstring = "The Supply Base has not Logistical function. Its Supply and Fuel will be used by your Units."
                    If i = 4 Then newstring = "The Supply Base has not Logistical function. Its Supply and Fuel will be transferred back to high command HQs."
                    If i = 5 Then newstring = "The Supply Base has not Logistical function. Its Supply and Fuel will be destroyed."
                    ' Regions are added only when CanEditSB is True, so under fog-off viewing of
                    ' another regime the blocks are drawn without tooltips or codes.
                    If CanEditSB = True Then AddMouse(New Rectangle(tx, 110, 75, 100), st.ToUpper, newstring, qq, -1)


                    ' Moves to the next block: 75 pixels of width plus an 8-pixel gap.
                    tx += 83
                Next i
            End If

            'Draw Supply Amounts
            ql = 700
            ' Collects label/value rows for the first stat list, placed at the absolute x=700 set
            ' just above.
            Dim li As New ListClass


            ' The heading sits at ql+7, and the list is drawn below it at y=29.
            DrawMod.DrawTextColouredBradatro(g, "SUPPLY STATS", game.BradatroFont8b, ql + 7, 11, Color.White, False)
            ' Supply bases list reserves, in/requested flows, and output, evacuated and destroyed
            ' totals.
            If game.Data.LocTypeObj(LocType).isSupplyBase = True Then


                st = game.Data.LocObj(LocNr).supply.ToString
                li.add("Supply reserves", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocObj(LocNr).fuel.ToString
                li.add("Fuel reserves", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocObj(LocNr).supplyIn.ToString & "/" & game.Data.LocObj(LocNr).supplyReq.ToString
                li.add("Supply In/Req", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocObj(LocNr).fuelIn.ToString & "/" & game.Data.LocObj(LocNr).fuelReq.ToString
                li.add("Fuel In/Req", -1, st, "", "", "", -1, Nothing, -1)

                st = game.Data.LocObj(LocNr).supplyOutUnits.ToString
                li.add("Supply to Units", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocObj(LocNr).fuelOutUnits.ToString
                li.add("Fuel to Units", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocObj(LocNr).supplyEvacuated.ToString
                li.add("Supply evacuated", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocObj(LocNr).fuelEvacuated.ToString
                li.add("Fuel evacuated", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocObj(LocNr).supplyDestroyed.ToString
                li.add("Supply destroyed", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocObj(LocNr).fuelDestroyed.ToString
                li.add("Fuel destroyed", -1, st, "", "", "", -1, Nothing, -1)

            End If

            ' Supply sources add off-map reserves and inflows. A type flagged as both base and
            ' source puts both sets of rows into the same list.
            If game.Data.LocTypeObj(LocType).isSupplySource = True Then


                st = game.Data.LocObj(LocNr).supply.ToString
                li.add("Supply reserves Off-Map", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocObj(LocNr).fuel.ToString
                li.add("Fuel reserves Off Map", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocObj(LocNr).supplyIn.ToString
                li.add("Supply In", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocObj(LocNr).fuelIn.ToString
                li.add("Fuel In", -1, st, "", "", "", -1, Nothing, -1)

                st = game.Data.LocObj(LocNr).supplyOutUnits.ToString
                li.add("Supply to Units", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocObj(LocNr).fuelOutUnits.ToString
                li.add("Fuel to Units", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocObj(LocNr).supplyEvacuated.ToString
                li.add("Supply evacuated", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocObj(LocNr).fuelEvacuated.ToString
                li.add("Fuel evacuated", -1, st, "", "", "", -1, Nothing, -1)
            End If

            d1 = li
            ' The list part is built at ql, 29. Its painted bitmap is drawn at the same spot, and
            ' the part is disposed right after.
            lspc = New ListSubPartClass(d1, 10, 270, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, ql, 29, True, Nothing, 16)
            DrawMod.DrawSimple(g, lspc.Paint, ql, 29)
            lspc.Dispose()

            'Supply Type Stats
            li = New ListClass

            If game.Data.LocTypeObj(LocType).isSupplyBase = True Then
                ' The type-stats list goes 285 pixels to the right of the first list, at x=985.
                ql += 285
                DrawMod.DrawTextColouredBradatro(g, "SUPPLY BASE TYPE STATS", game.BradatroFont8b, ql + 7, 11, Color.White, False)
                ' These values come from the location type, not from this location, so they show a
                ' base's capacities and rates.
                st = game.Data.LocTypeObj(LocType).maxSupply
                li.add("Max Supply reserve", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocTypeObj(LocType).maxFuel
                li.add("Max Fuel reserve", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocTypeObj(LocType).Logistical
                li.add("Max Logistical bonus", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocTypeObj(LocType).StructuralPts
                li.add("Ideal Structural points", -1, st, "", "", "", -1, Nothing, -1)
                st = game.Data.LocTypeObj(LocType).AutoRecoverPts
                li.add("Auto-Repair", -1, st, "", "", "", -1, Nothing, -1)

                ' Supply range is given in AP, and the evacuate and destroy limits below are
                ' percentages per turn.
                st = (game.Data.LocTypeObj(LocType).supplyRange.ToString & " AP")
                li.add("Supply Range", -1, st, "", "", "", -1, Nothing, -1)

                st = (game.Data.LocTypeObj(LocType).maxEvacuate.ToString & "%")
                li.add("Max Evacuate per Turn", -1, st, "", "", "", -1, Nothing, -1)
                st = (game.Data.LocTypeObj(LocType).maxDestroy.ToString & "%")
                li.add("Max Destroy per Turn", -1, st, "", "", "", -1, Nothing, -1)

                d1 = li
                ' Uses the same list geometry as the first list, so both columns line up at y=29.
                lspc = New ListSubPartClass(d1, 10, 270, -1, game, False, "", False, False, 0, True, 60, False, OwnBitmap, ql, 29, True, Nothing, 16)
                DrawMod.DrawSimple(g, lspc.Paint, ql, 29)
                lspc.Dispose()
            End If
        End If

    End Sub

End Class
