' Draws the bottom info panel for the currently selected map hex and exits without drawing
' anything if that hex has no landscape type. Two stacked tab buttons at the right edge pick the
' view through currentView4. A framed block on the left shows a rendered image of the hex, its
' landscape name and its location type (or "Hex") with coordinates. Right of that, view 1 builds a
' clickable fire-log list from a rule-selected string list into the rlist6obj/rlist6id fields, and
' view 0 paints six static placeholder lists. The EditObj display flags are changed only around
' the hex render and then put back.
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Rebuilds the panel on every call: tab and list subparts are added again each time, so their
    ''' handles in midTab5, midTab6 and rlist6id always refer to the latest draw.
    ''' </summary>
    Sub DrawHexInfo1280(ByVal g As Graphics)
        Dim rx, ry, rx2, ry2, rx3, ry3 As Integer
        Dim b3, b4, b5 As Boolean
        Dim hb2 As Bitmap
        Dim ok, some As Boolean
        Dim c, r, c2, r2, c3, r3 As Integer
        Dim p, id2 As Integer
        Dim snap, snap2 As Boolean
        Dim co As Coordinate
        Dim showsubs As Boolean
        Dim displayscale, displayscale2 As Single
        Dim cellwidth As Single
        Dim i3, i4, i5 As Integer


        Dim szf As New SizeF
        Dim t, t2, t3, t4 As String

        Dim rloc, rloctype, rlandtype As Integer


        ' A value of -1 in rloc or rloctype means the hex has no location, which later selects the
        ' plain "Hex" title.
        rloc = -1
        rloctype = -1
        some = True
        rlandtype = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).LandscapeType
        If rlandtype = -1 Then Exit Sub
        rloc = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Location
        If rloc > -1 Then rloctype = game.Data.LocObj(rloc).Type
        Dim ww1 As Integer
        Dim ww2 As Integer
        If game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Then
        Else
            some = False
        End If




        b3 = True
        showsubs = False


        Dim p4 As Integer
        p4 = (w - 1280) / 2
        ' The tab column is pinned to the right edge and is 50 wide, starting at w - 50; for w =
        ' 1280 it starts at x 1230.
        p4 = w - 51
        p4 += 1

        showsubs = False
        b3 = True
        ' showsubs marks the active tab, and since b3 is True the buttons always receive False for
        ' the Not b3 argument.
        If currentView4 = 0 Then showsubs = True

        midTab5 = AddSubPart(New TextButtonPartClass2(1, "Stat", 50, "Click to view Hex statistical details", BackBitmap, p4, 2, Not b3, showsubs, 106, 15, Nothing), p4, 2, 50, 106, 1)


        showsubs = False
        b3 = True
        If currentView4 = 1 Then showsubs = True

        ' The Fire tab sits directly below the Stat tab: both are 106 high, at y 2 and y 106.
        midTab6 = AddSubPart(New TextButtonPartClass2(1, "Fire", 50, "Click to view Fire List details", BackBitmap, p4, 106, Not b3, showsubs, 106, 15, Nothing), p4, 106, 50, 106, 1)


        p4 = 0

        p4 += 33
        ' With p4 = 33 the block starts at x 53; the frame is one pixel wider and taller than the
        ' gradient so it covers its edges.
        DrawBlockGradient2(g, p4 + 20, 5, 379, 204, game.BradatroCol1, game.BradatroCol2)

        DrawFrame(OwnBitmap, BackBitmap, g, p4 + 20, 5, 380, 205, -1, -1)

        ' Each EditObj flag is saved and then cleared or forced, so DrawHex renders a bare hex
        ' without units, raster, order overlays or details. The saved values are restored right
        ' after the render; without that step the main map would keep these settings.
        i3 = game.EditObj.HideUnit
        game.EditObj.HideUnit = 0

        b4 = game.EditObj.HexRasterOn
        game.EditObj.HexRasterOn = False

        i4 = game.EditObj.OrderType
        game.EditObj.OrderType = 0
        i5 = game.EditObj.udsUnitOrderMode
        game.EditObj.udsUnitOrderMode = 0
        b5 = game.EditObj.HideDetail
        game.EditObj.HideDetail = True
        ok = game.EditObj.HideAS
        game.EditObj.HideAS = True


        hb2 = game.CustomBitmapObj.DrawHex(game.SelectX, game.SelectY, 0, True, True, False, Nothing, 0, 0, 0, 1, False, True, False, Nothing, False)
        ' The rendered hex is scaled into a 192x148 box at x 63, y 53.
        DrawScaled(g, hb2, p4 + 30, 53, 192, 148, True)

        game.EditObj.HideUnit = i3
        game.EditObj.HexRasterOn = b4
        game.EditObj.OrderType = i4
        game.EditObj.udsUnitOrderMode = i5
        game.EditObj.HideDetail = b5
        game.EditObj.HideAS = ok

        t = game.Data.LandscapeTypeObj(rlandtype).Name
        ' An x of p4 + 30 + 96 is the horizontal centre of the 192-wide hex image, so both title
        ' lines centre over it.
        DrawTextColouredBradatroCenter(g, t, game.BradatroFont8b, p4 + 30 + 96, 14, Color.White, False)


        If rloc > -1 Then
            t = game.Data.LocTypeObj(rloctype).Name
        Else
            t = "Hex"
        End If
        ' Produces titles such as "Hex (12,7)" when there is no location, or the location type
        ' name followed by the coordinates.
        t = t & " (" & game.SelectX.ToString & "," & game.SelectY.ToString & ")"
        DrawTextColouredBradatroCenter(g, t, game.BradatroFont13, p4 + 30 + 96, 34, Color.White, False)

        ' Both views place their lists from x 450, just right of the hex block.
        p4 = 450
        If currentView4 = 1 Then

            DrawTextColouredBradatro(g, "FIRE LOG ENTRIES", game.BradatroFont8b, p4 + 7, 11, Color.White, False)

            ' The fire list takes the remaining screen width; at ScreenWidth 1280 that is 760.
            Dim width3 As Integer = game.ScreenWidth - 520

            Dim listid As Integer
            Dim rx5, ry5 As Integer
            Dim pr1, pr2, pr3 As Integer
            Dim show1, show2 As Boolean
            Dim turn0 As Integer
            Dim t5, t6, t7 As String


            ' RuleVar 485 holds a string list ID, which is resolved to an index into
            ' StringListObj; a negative result yields a single placeholder row.
            listid = Val(game.Data.RuleVar(485))
            listid = game.HandyFunctionsObj.GetStringListByID(listid)

            rlist6obj = New ListClass
            If listid < 0 Then
                rlist6obj.add("Placeholder", -1, "", "", "", "", -1, Nothing, -1)
            Else
                ' The loop runs from 0 To Length inclusive. A row is kept only when column 1
                ' equals SelectX, column 2 equals SelectY and column 0 equals game.Data.Turn;
                ' columns 3 to 5 and 7 to 9 are read only for those rows.
                For r = 0 To game.Data.StringListObj(listid).Length
                    rx5 = Val(game.Data.StringListObj(listid).Data(r, 1))
                    If rx5 = game.SelectX Then
                        ry5 = Val(game.Data.StringListObj(listid).Data(r, 2))
                        If ry5 = game.SelectY Then
                            turn0 = Val(game.Data.StringListObj(listid).Data(r, 0))
                            If turn0 = game.Data.Turn Then
                                pr1 = Val(game.Data.StringListObj(listid).Data(r, 3))
                                pr2 = Val(game.Data.StringListObj(listid).Data(r, 4))
                                pr3 = Val(game.Data.StringListObj(listid).Data(r, 5))
                                c2 = Val(game.Data.StringListObj(listid).Data(r, 7))
                                r3 = Val(game.Data.StringListObj(listid).Data(r, 8))

                                t5 = game.Data.StringListObj(listid).Data(r, 9)

                                t6 = game.Data.RegimeObj(pr2).Name
                                t7 = game.Data.RegimeObj(pr3).Name


                                snap2 = False
                                ' A row counts as "This turn" only when column 7 equals the
                                ' current Round and column 8 equals Turn; every other kept row is
                                ' labelled "Previous turn".
                                If c2 = game.Data.Round And r3 = game.Data.Turn Then snap2 = True

                                t4 = ""
                                ' Column 4 names the firing regime, which is OUR when it equals
                                ' Turn and ENEMY otherwise.
                                If pr2 = game.Data.Turn Then t4 = "OUR" Else t4 = "ENEMY"
                                snap = False
                                ' Column 3 selects the wording: 1 is source and 2 is target. The
                                ' fire is called Ranged when column 4 equals column 8, and
                                ' Intercept otherwise.
                                If pr1 = 1 Then
                                    If pr2 = r3 Then
                                        t = "Hex is Source of " & t4 & " Ranged Fire: " & t5
                                    Else
                                        t = "Hex is Source of " & t4 & " Intercept Fire: " & t5
                                    End If
                                ElseIf pr1 = 2 Then
                                    If pr2 = r3 Then
                                        t = "Hex is Target of " & t4 & " Ranged Fire: " & t5
                                    Else
                                        t = "Hex is Target of " & t4 & " Intercept Fire: " & t5
                                    End If

                                End If
                                If snap2 Then
                                    t = "This turn: " & t
                                Else
                                    t = "Previous turn: " & t
                                End If

                                ' This turn's OUR entries are left out of the list. For example, a
                                ' row from this round where column 4 equals Turn is dropped, while
                                ' the same row from an earlier round is listed as "Previous turn".
                                If snap2 And t4 = "OUR" Then snap = True
                                If Not snap Then rlist6obj.add(t, -1, "", "", "", "", -1, Nothing, -1)
                            End If
                        End If
                    End If
                Next
            End If
            ' The list is registered as a subpart 180 high at (450, 29), so it can scroll and take
            ' clicks; its handle goes into rlist6id.
            rlist6id = AddSubPart(New ListSubPartClass(rlist6obj, 8, width3, -1, game, False, "", False, False, 0, True, 350, False, OwnBitmap, p4, 29, True, game.BradatroFont4, 20), p4, 29, width3, 180, 0)
        End If


        If currentView4 = 0 Then

            'If the window is too narrow to fit the lists then reduce the list width and provide less space between.
            Dim width As Integer = (game.ScreenWidth - 450) / 6
            ' pnt is the gap between lists. At ScreenWidth 1280 the width is 830/6 ≈ 138, minus 10
            ' gives 128, so the gap stays 5. At 1920 it is 245 - 10 = 235, which is at least 200,
            ' so the gap becomes 30 and the width 210.
            Dim pnt As Integer = 5
            width -= 10
            If width >= 200 Then
                pnt += 25
                width -= 25
            ElseIf width >= 180 Then
                pnt += 15
                width -= 15
            ElseIf width >= 160 Then
                pnt += 5
                width -= 5
            End If

            ' Lists wider than 230 grow taller. At ScreenWidth 2560 the width is 352 - 10 - 25 =
            ' 317, giving a height of 60 + 87/3 = 89.
            Dim listheight As Integer = 60
            If width > 230 Then
                listheight += (width - 230) / 3
            End If


            ' This local rlist6obj hides the field of the same name, so these lists leave the fire
            ' list's field untouched.
            Dim rlist6obj As ListClass
            Dim lsp As ListSubPartClass

            DrawTextColouredBradatro(g, "LT MOVE", game.BradatroFont8b, p4 + 7, 11, Color.White, False)

            rlist6obj = New ListClass
            t = "..."
            rlist6obj.add("Placeholder", -1, t, "", "", "", -1, Nothing, -1)
            ' Each list is painted once into g and then disposed rather than added as a subpart,
            ' so it is a static image showing only a "..." row.
            lsp = New ListSubPartClass(rlist6obj, 10, width, -1, game, False, "", False, False, 0, True, listheight, False, OwnBitmap, p4, 29, True, Nothing, 16)
            hb2 = lsp.Paint
            DrawSimple(g, hb2, p4, 29)

            ' Each following list is shifted right by its width plus the gap.
            p4 += width + pnt
            lsp.Dispose()

            rlist6obj = New ListClass
            DrawTextColouredBradatro(g, "LT COMBAT", game.BradatroFont8b, p4 + 7, 11, Color.White, False)
            t = "..."
            rlist6obj.add("Placeholder", -1, t, "", "", "", -1, Nothing, -1)
            lsp = New ListSubPartClass(rlist6obj, 10, width, -1, game, False, "", False, False, 0, True, listheight, False, OwnBitmap, p4, 29, True, Nothing, 16)
            hb2 = lsp.Paint
            DrawSimple(g, hb2, p4, 29)

            p4 += width + pnt
            lsp.Dispose()

            rlist6obj = New ListClass
            DrawTextColouredBradatro(g, "LT ENTRECH", game.BradatroFont8b, p4 + 7, 11, Color.White, False)
            t = "..."
            rlist6obj.add("Placeholder", -1, t, "", "", "", -1, Nothing, -1)
            lsp = New ListSubPartClass(rlist6obj, 10, width, -1, game, False, "", False, False, 0, True, listheight, False, OwnBitmap, p4, 29, True, Nothing, 16)
            hb2 = lsp.Paint
            DrawSimple(g, hb2, p4, 29)

            p4 += width + pnt
            lsp.Dispose()

            rlist6obj = New ListClass
            DrawTextColouredBradatro(g, "RIVER MOVE", game.BradatroFont8b, p4 + 7, 11, Color.White, False)
            t = "..."
            rlist6obj.add("Placeholder", -1, t, "", "", "", -1, Nothing, -1)
            lsp = New ListSubPartClass(rlist6obj, 10, width, -1, game, False, "", False, False, 0, True, listheight, False, OwnBitmap, p4, 29, True, Nothing, 16)
            hb2 = lsp.Paint
            DrawSimple(g, hb2, p4, 29)

            p4 += width + pnt
            lsp.Dispose()


            rlist6obj = New ListClass
            DrawTextColouredBradatro(g, "RIVER COMBAT", game.BradatroFont8b, p4 + 7, 11, Color.White, False)
            t = "..."
            rlist6obj.add("Placeholder", -1, t, "", "", "", -1, Nothing, -1)
            lsp = New ListSubPartClass(rlist6obj, 10, width, -1, game, False, "", False, False, 0, True, listheight, False, OwnBitmap, p4, 29, True, Nothing, 16)
            hb2 = lsp.Paint
            DrawSimple(g, hb2, p4, 29)

            p4 += width + pnt
            lsp.Dispose()

            rlist6obj = New ListClass
            DrawTextColouredBradatro(g, "ROAD MOVE", game.BradatroFont8b, p4 + 7, 11, Color.White, False)
            t = "..."
            rlist6obj.add("Placeholder", -1, t, "", "", "", -1, Nothing, -1)
            lsp = New ListSubPartClass(rlist6obj, 10, width, -1, game, False, "", False, False, 0, True, listheight, False, OwnBitmap, p4, 29, True, Nothing, 16)
            hb2 = lsp.Paint
            DrawSimple(g, hb2, p4, 29)
            ' The last list does not advance p4 because nothing is drawn after it.
            lsp.Dispose()


        End If


    End Sub


End Class
