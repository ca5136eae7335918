''' <summary>
''' The hex map seen from game.CornerX, CornerY. Hex columns step 53 by 48 pixels at zoom 0 (half
''' at zoom -1, double at zoom 1) and odd columns sit half a row lower. Each hex is drawn by
''' CustomBitmapClass.DrawHex, with its top visible unit, the darkening of hexes a move order
''' cannot reach and the frame of the selected hex. Paint repaints only the hexes in
''' EditObj.TempCoordList when it holds any, else the whole view.
''' </summary>
Public Class MapPartClass
    Inherits SubPartClass
    Dim game As GameClass
    Dim ZoomLevel As Integer

    ''' <summary>tZoomLevel -2 follows EditObj.Zoom. b4 and b6 are passed False by every caller.</summary>
    Public Sub New(ByVal tw As Integer, ByVal th As Integer, ByVal tgame As GameClass, Optional ByVal b4 As Boolean = False, Optional ByVal tZoomLevel As Integer = -2, Optional ByVal b6 As Boolean = False)
        MyBase.New(tw, th)
        game = tgame
        ZoomLevel = tZoomLevel
        MouseOver = True
    End Sub

    ''' <summary>The zoom drawn at: the part's own, or EditObj.Zoom when it follows that.</summary>
    Function Zoom() As Integer
        Return If(ZoomLevel = -2, game.EditObj.Zoom, ZoomLevel)
    End Function

    Function Scale() As Single
        Return CSng(2 ^ Zoom())
    End Function

    Function StepW() As Integer
        Return CInt(53 * Scale())
    End Function

    Function StepH() As Integer
        Return CInt(48 * Scale())
    End Function

    ''' <summary>Top-left pixel of hex x, y's tile; a looping map wraps columns left of the corner.</summary>
    Function HexPos(ByVal x As Integer, ByVal y As Integer) As Point
        Dim col As Integer = x - game.CornerX
        If col < 0 And game.Data.MapObj(game.EditObj.MapSelected).MapLoop Then col = col + game.Data.MapObj(game.EditObj.MapSelected).MapWidth + 1
        Return New Point(col * StepW(), (y - game.CornerY) * StepH() + (x Mod 2) * StepH() \ 2)
    End Function

    Function HexPoints(ByVal p As Point) As Point()
        Dim w As Integer = CInt(64 * Scale())
        Dim h As Integer = StepH()
        Dim e As Integer = w - StepW()
        Return New Point() {New Point(p.X + e, p.Y), New Point(p.X + w - e, p.Y), New Point(p.X + w, p.Y + h \ 2), New Point(p.X + w - e, p.Y + h), New Point(p.X + e, p.Y + h), New Point(p.X, p.Y + h \ 2)}
    End Function

    Public Overrides Function Paint() As Bitmap
        Dim list As CoordList = game.EditObj.TempCoordList
        If IsNothing(list) OrElse list.counter = -1 Then Return PaintAll()
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        For i As Integer = 0 To list.counter
            PaintHex(g, list.coord(i).x, list.coord(i).y, list.coord(i).map, 255)
        Next
        g.Dispose()
        Return OwnBitmap
    End Function

    Function PaintAll() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        g.Clear(Color.Black)
        For c As Integer = -1 To OwnBitmap.Width \ StepW() + 1
            For r As Integer = -1 To OwnBitmap.Height \ StepH() + 1
                PaintHex(g, game.CornerX + c, game.CornerY + r, game.EditObj.MapSelected, 255)
            Next
        Next
        g.Dispose()
        Return OwnBitmap
    End Function

    ''' <summary>Repaints one hex; with g Nothing into the part's own bitmap. alpha is the selection frame's.</summary>
    Public Overrides Sub PaintCoordinate(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal alpha As Integer, Optional ByVal tbmp As Bitmap = Nothing)
        Dim own As Boolean = IsNothing(g)
        If own Then g = Graphics.FromImage(OwnBitmap)
        PaintHex(g, x, y, map, alpha)
        If own Then g.Dispose()
    End Sub

    Sub PaintHex(ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal alpha As Integer)
        If map < 0 Or map > game.Data.MapCounter Then map = game.EditObj.MapSelected
        Dim mp As MapClass = game.Data.MapObj(map)
        If mp.MapLoop And x > mp.MapWidth Then x = x - (mp.MapWidth + 1)
        If x < 0 Or y < 0 Or x > mp.MapWidth Or y > mp.MapHeight Then Exit Sub
        Dim p As Point = HexPos(x, y)
        Dim w As Integer = CInt(64 * Scale())
        ' The hex is cleared as PaintAll clears the view, so its last frame and counter do not stay.
        g.FillPolygon(Brushes.Black, HexPoints(p))
        game.CustomBitmapObj.DrawHex(x, y, map, False, False, False, g, p.X, p.Y, 0, Zoom())
        ' Unit counters are drawn at their own size, so only from zoom 0 up. The history replay
        ' (OrderType 26) draws the replayed owner's counter from EditObj.HisForce and its fellows.
        If Scale() >= 1 AndAlso game.EditObj.OrderType = 26 AndAlso Not IsNothing(game.EditObj.HisForce) AndAlso map <= game.EditObj.HisForce.GetUpperBound(0) Then
            If game.EditObj.HisForce(map).Value(x, y) > 0 Then DrawMod.DrawSimple(g, game.CustomBitmapObj.DrawHistoryForce(game.EditObj.HisOwner(map).Value(x, y), game.EditObj.HisForce(map).Value(x, y), game.EditObj.HisSFType(map).Value(x, y), game.EditObj.HisHis(map).Value(x, y)), p.X + (w - 38) \ 2, p.Y + (StepH() - 38) \ 2)
            If x = game.EditObj.HisHotX And y = game.EditObj.HisHotY And map = game.EditObj.HisHotMap Then g.DrawPolygon(New Pen(Color.Red, 3), HexPoints(p))
        ElseIf Scale() >= 1 Then
            For v As Integer = mp.HexObj(x, y).UnitCounter To 0 Step -1
                Dim unr As Integer = mp.HexObj(x, y).UnitList(v)
                If game.HandyFunctionsObj.CanWeSeeUnit(unr, game.Data.Turn) > 0 Then
                    game.CustomBitmapObj.DrawUnit(unr, unr = game.EditObj.UnitSelected, g, p.X + (w - 38) \ 2, p.Y + (StepH() - 38) \ 2)
                    Exit For
                End If
            Next
        End If
        If game.EditObj.OrderType = 1 AndAlso game.EditObj.TempValue(map).Value(x, y) >= 9999 Then
            Dim br As New SolidBrush(Color.FromArgb(110, 0, 0, 0))
            g.FillPolygon(br, HexPoints(p))
            br.Dispose()
        End If
        If x = game.SelectX And y = game.SelectY And map = game.EditObj.MapSelected Then
            ' The frame keeps inside the hex (the clip), so clearing the hex clears it too.
            Dim pn As New Pen(Color.FromArgb(alpha, 255, 255, 255), 4)
            Dim hp As New Drawing2D.GraphicsPath
            hp.AddPolygon(HexPoints(p))
            g.SetClip(hp)
            g.DrawPolygon(pn, HexPoints(p))
            g.ResetClip()
            hp.Dispose()
            pn.Dispose()
        End If
    End Sub

    ''' <summary>The hex under pixel x, y (onmap False when it is off the map).</summary>
    Public Overrides Function ClickMap(ByVal x As Integer, ByVal y As Integer) As Coordinate
        Dim c As Coordinate
        Dim mp As MapClass = game.Data.MapObj(game.EditObj.MapSelected)
        c.x = game.CornerX + x \ StepW()
        If mp.MapLoop And c.x > mp.MapWidth Then c.x = c.x - (mp.MapWidth + 1)
        c.y = game.CornerY + CInt(Int((y - (c.x Mod 2) * StepH() \ 2) / StepH()))
        c.map = game.EditObj.MapSelected
        c.onmap = c.x >= 0 And c.y >= 0 And c.x <= mp.MapWidth And c.y <= mp.MapHeight
        Return c
    End Function

    ' The window has moved game.CornerX/CornerY before a shift, so each repaints the view.
    Public Overrides Sub ShiftLeft()
        PaintAll()
    End Sub

    Public Overrides Sub ShiftRight()
        PaintAll()
    End Sub

    Public Overrides Sub ShiftUp()
        PaintAll()
    End Sub

    Public Overrides Sub ShiftDown()
        PaintAll()
    End Sub
End Class
