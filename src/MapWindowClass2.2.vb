Partial Public Class MapWindowClass2
    ''' <summary>Arrow keys scroll the view as in MapWindowClass.</summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim ret As New WindowReturnClass
        If MapWindowClass.ScrollCorner(game, nr) Then
            MapWindowClass.ScrollPart(SubPartList(SubpartNr(MapId)), nr)
            SubPartFlag(SubpartNr(MapId)) = True
            ret.SetFlag(True)
        End If
        Return ret
    End Function
End Class
