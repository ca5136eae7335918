Partial Public Class MapWindowClass2
    ''' <summary>Arrow keys scroll the view as in MapWindowClass.</summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Return MapWindowClass.ScrollKey(Me, MapId, nr)
    End Function
End Class
