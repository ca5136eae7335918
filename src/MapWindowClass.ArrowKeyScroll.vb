Partial Public Class MapWindowClass
    ''' <summary>
    ''' Arrow keys 37 left, 38 up, 39 right and 40 down move the view one hex (two when zoomed out)
    ''' and repaint the map. Other keys do nothing here.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Return ScrollKey(Me, MapId, nr)
    End Function

    ''' <summary>Arrow key nr scrolls the view and the map part mapId of win; the return asks for a repaint then.</summary>
    Friend Shared Function ScrollKey(ByVal win As WindowClass, ByVal mapId As Integer, ByVal nr As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        If ScrollCorner(win.game, nr) Then
            Dim p As Integer = win.SubpartNr(mapId)
            ScrollPart(win.SubPartList(p), nr)
            win.SubPartFlag(p) = True
            ret.SetFlag(True)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Moves game.CornerX/CornerY for arrow key nr, kept on the map (a looping map wraps its
    ''' columns). False when nr is no arrow key.
    ''' </summary>
    Friend Shared Function ScrollCorner(ByVal game As GameClass, ByVal nr As Integer) As Boolean
        If nr < 37 Or nr > 40 Then Return False
        Dim mp As MapClass = game.Data.MapObj(game.EditObj.MapSelected)
        Dim st As Integer = If(game.EditObj.Zoom < 0, 2, 1)
        If nr = 37 Then game.CornerX -= st
        If nr = 39 Then game.CornerX += st
        If nr = 38 Then game.CornerY -= st
        If nr = 40 Then game.CornerY += st
        If mp.MapLoop Then
            If game.CornerX < 0 Then game.CornerX += mp.MapWidth + 1
            If game.CornerX > mp.MapWidth Then game.CornerX -= mp.MapWidth + 1
        Else
            game.CornerX = Math.Max(0, Math.Min(mp.MapWidth, game.CornerX))
        End If
        game.CornerY = Math.Max(0, Math.Min(mp.MapHeight, game.CornerY))
        Return True
    End Function

    ''' <summary>Repaints the map part for the scroll that ScrollCorner made.</summary>
    Friend Shared Sub ScrollPart(ByVal part As SubPartClass, ByVal nr As Integer)
        Select Case nr
            Case 37 : part.ShiftLeft()
            Case 38 : part.ShiftUp()
            Case 39 : part.ShiftRight()
            Case 40 : part.ShiftDown()
        End Select
    End Sub
End Class
