Imports System.Drawing.Imaging
Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Draws hex (cx, cy) of map cmap at zoom -1 (32x24), 0 (64x48) or 1 (128x96): landscape
    ''' sprite, special picture, height map overlay, rivers, roads and bridges, the owner's frame, the top unit (showUnits, unless
    ''' EditObj.HideUnit), the location name (showLocation), the hex name (showName) and the raster
    ''' (EditObj.HexRasterOn). A shrouded hex is black unless fullView > 0. With toG it draws there
    ''' at (tx, ty), after clearing that spot when clearFirst, and returns Nothing; otherwise it
    ''' returns the hex as a new bitmap (or drawn into reuseBmp).
    ''' </summary>
    Public Function DrawHex(ByVal cx As Integer, ByVal cy As Integer, ByVal cmap As Integer, Optional ByVal showUnits As Boolean = False, Optional ByVal showLocation As Boolean = False, Optional ByVal showName As Boolean = False, Optional ByVal toG As Graphics = Nothing, Optional ByVal tx As Integer = 0, Optional ByVal ty As Integer = 0, Optional ByVal fullView As Integer = 0, Optional ByVal zoom As Integer = 0, Optional ByVal forInteriorSea As Boolean = False, Optional ByVal heightMap As Boolean = True, Optional ByVal clearFirst As Boolean = False, Optional ByVal reuseBmp As Bitmap = Nothing, Optional ByVal terrainOnly As Boolean = False) As Bitmap
        Dim w As Integer = If(zoom < 0, 32, If(zoom = 0, 64, 128))
        Dim h As Integer = w * 3 \ 4
        Dim bmp As Bitmap = Nothing
        Dim g As Graphics = toG
        If IsNothing(g) Then
            bmp = reuseBmp
            If IsNothing(bmp) Then
                bmp = New Bitmap(w, h, PixelFormat.Format32bppPArgb)
                bmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
            End If
            g = Graphics.FromImage(bmp)
            clearFirst = True
        End If
        If clearFirst Then
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.FillRectangle(New SolidBrush(Color.Transparent), tx, ty, w, h)
            g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        End If
        With game.Data.MapObj(cmap).HexObj(cx, cy)
            If fullView = 0 AndAlso game.Data.Round > 0 AndAlso game.Data.ShrowdOn AndAlso .FogObj(game.Data.Turn) < 1 Then
                DrawMod.DrawSimplePart2ColouredNew(g, BitmapStore.GetBitmap(game.WHITEHEX, zoom), New Rectangle(0, 0, w, h), New Rectangle(tx, ty, w, h), 0, 0, 0, 1)
            Else
                DrawMod.DrawScaled(g, BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(.LandscapeType).BasicSpriteID(.SpriteNr), zoom), tx, ty, w, h, False)
                If .SpecialType > -1 And .SpecialSprite > -1 Then DrawMod.DrawScaled(g, BitmapStore.GetBitmap(game.Data.LandscapeTypeObj(.SpecialType).BasicSpriteID(.SpecialSprite), zoom), tx, ty, w, h, False)
                If heightMap Then
                    DrawHeightMap(g, cx, cy, cmap, tx, ty, zoom, forInteriorSea)
                    DrawHeightMapLate(g, cx, cy, cmap, tx, ty, zoom)
                End If
                ' River, road and bridge sprites are strips of six frames, one a side (0 = top, clockwise).
                For side As Integer = 0 To 5
                    If .RiverType(side) > -1 Then DrawHexSide(g, game.Data.RiverTypeObj(.RiverType(side)).SpriteID, side, zoom, tx, ty, w, h)
                    If .RoadType(side) > -1 Then DrawHexSide(g, game.Data.RoadTypeObj(.RoadType(side)).SpriteID, side, zoom, tx, ty, w, h)
                    If .Bridge(side) Then DrawHexSide(g, game.Data.BridgeObj(0).SpriteID, side, zoom, tx, ty, w, h)
                Next
                If Not terrainOnly Then
                    ' The owner's colour frames the hex; the history replay (OrderType 26) shows the replayed owner.
                    Dim owner As Integer = .Regime
                    If game.EditObj.OrderType = 26 AndAlso cmap <= game.EditObj.HisOwner.GetUpperBound(0) AndAlso Not IsNothing(game.EditObj.HisOwner(cmap)) Then owner = game.EditObj.HisOwner(cmap).Value(cx, cy)
                    If owner > -1 Then
                        Dim q As Integer = w \ 4
                        Dim pn As New Pen(Color.FromArgb(170, game.Data.RegimeObj(owner).Red, game.Data.RegimeObj(owner).Green, game.Data.RegimeObj(owner).Blue), 2)
                        g.DrawPolygon(pn, New Point() {New Point(tx + q, ty + 1), New Point(tx + w - q, ty + 1), New Point(tx + w - 2, ty + h \ 2), New Point(tx + w - q, ty + h - 2), New Point(tx + q, ty + h - 2), New Point(tx + 1, ty + h \ 2)})
                        pn.Dispose()
                    End If
                    If showUnits AndAlso game.EditObj.HideUnit = 0 AndAlso .UnitCounter > -1 Then
                        DrawUnit(.UnitList(.UnitCounter), False, g, tx + (w - 38) \ 2, ty + (h - 38) \ 2)
                    End If
                    If showLocation AndAlso .Location > -1 Then DrawMod.DrawTextColoured(g, game.Data.LocObj(.Location).Name, stdFont2, tx + 2, ty + h - 12, Color.White)
                    If showName AndAlso Len(.Name) > 0 Then DrawMod.DrawTextColoured(g, .Name, stdFont2, tx + 2, ty + 1, Color.White)
                    If game.EditObj.HexRasterOn Then
                        Dim q As Integer = w \ 4
                        g.DrawPolygon(Pens.Black, New Point() {New Point(tx + q, ty), New Point(tx + w - q, ty), New Point(tx + w - 1, ty + h \ 2), New Point(tx + w - q, ty + h - 1), New Point(tx + q, ty + h - 1), New Point(tx, ty + h \ 2)})
                    End If
                End If
            End If
        End With
        If IsNothing(toG) Then
            g.Dispose()
            Return bmp
        End If
        Return Nothing
    End Function

    Sub DrawHexSide(ByVal g As Graphics, ByVal sprite As Integer, ByVal side As Integer, ByVal zoom As Integer, ByVal tx As Integer, ByVal ty As Integer, ByVal w As Integer, ByVal h As Integer)
        Dim bmp As Bitmap = BitmapStore.GetBitmap(sprite, zoom)
        DrawMod.DrawSimplePart2(g, bmp, New Rectangle(side * (bmp.Width \ 6), 0, bmp.Width \ 6, bmp.Height), New Rectangle(tx, ty, w, h))
    End Sub

    ''' <summary>
    ''' (Re)makes bmp as a w x h overview of the selected map: one block per hex in the colour of
    ''' its owner (showOwner) or of land and sea, darkened where shrouded for the regime whose turn
    ''' it is (showFog), with a dot on hexes holding units (showUnits) and on victory point hexes
    ''' (showVP). forRegime > -1 colours only that regime's hexes.
    ''' </summary>
    Public Sub MakeMiniMap(ByRef bmp As Bitmap, ByVal w As Integer, ByVal h As Integer, Optional ByVal showUnits As Boolean = False, Optional ByVal showFog As Boolean = False, Optional ByVal showOwner As Boolean = True, Optional ByVal showVP As Boolean = False, Optional ByVal forRegime As Integer = -1, Optional ByVal b9 As Boolean = False, Optional ByVal b10 As Boolean = False, Optional ByVal b11 As Boolean = False, Optional ByVal b12 As Boolean = False, Optional ByVal b13 As Boolean = False, Optional ByVal b14 As Boolean = False, Optional ByVal b15 As Boolean = False)
        Dim m As Integer = game.EditObj.MapSelected
        If m < 0 Or m > game.Data.MapCounter Then m = 0
        If IsNothing(bmp) OrElse bmp.Width <> w OrElse bmp.Height <> h Then
            bmp = New Bitmap(w, h, PixelFormat.Format32bppPArgb)
            bmp.SetResolution(DrawMod.DPIx, DrawMod.DPIy)
        End If
        Dim g As Graphics = Graphics.FromImage(bmp)
        g.Clear(Color.Black)
        Dim mw As Integer = game.Data.MapObj(m).MapWidth + 1
        Dim mh As Integer = game.Data.MapObj(m).MapHeight + 1
        Dim cw As Single = w / mw
        Dim ch As Single = h / (mh + 0.5F)
        Dim col As Color
        For x As Integer = 0 To mw - 1
            For y As Integer = 0 To mh - 1
                With game.Data.MapObj(m).HexObj(x, y)
                    If game.Data.LandscapeTypeObj(.LandscapeType).IsSea Then col = Color.FromArgb(255, 40, 70, 130) Else col = Color.FromArgb(255, 120, 130, 90)
                    If showOwner AndAlso .Regime > -1 AndAlso (forRegime = -1 Or forRegime = .Regime) AndAlso Not game.Data.LandscapeTypeObj(.LandscapeType).IsSea Then
                        col = Color.FromArgb(255, game.Data.RegimeObj(.Regime).Red, game.Data.RegimeObj(.Regime).Green, game.Data.RegimeObj(.Regime).Blue)
                    End If
                    If showFog AndAlso game.Data.ShrowdOn AndAlso .FogObj(game.Data.Turn) < 1 Then col = Color.FromArgb(255, col.R \ 3, col.G \ 3, col.B \ 3)
                    Dim px As Single = x * cw
                    Dim py As Single = y * ch + If(x Mod 2 = 1, ch / 2, 0)
                    g.FillRectangle(New SolidBrush(col), px, py, cw + 0.5F, ch + 0.5F)
                    If (showUnits And .UnitCounter > -1) Or (showVP And .VP > 0) Then g.FillEllipse(Brushes.Black, px + cw / 4, py + ch / 4, Math.Max(1, cw / 2), Math.Max(1, ch / 2))
                End With
            Next
        Next
        g.Dispose()
    End Sub
End Class
