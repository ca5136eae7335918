''' <summary>
''' The model designer of the SF screen (1024 x 768, order type 47): the troop design panel
''' (SFDesignWindowClass: new models of base types, improved models) on a full window; Close
''' returns to the play screen.
''' </summary>
Public Class ModelDesignerWindowClass
    Inherits SFDesignWindowClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, Nothing, -1, -1, -1, -1)
        NewBackGroundAndClearAll(1024, 768)
        DoRefresh()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim r As WindowReturnClass = MyBase.HandleMouseClick(x, y, b)
        ' Close asks for the play screen's bottom panel (commands 1 and 2); here it leaves the screen.
        If r.Counter > -1 AndAlso r.CommandType(0) = 1 Then
            r = New WindowReturnClass
            SFWindowClass.BackToPlay(game, r)
        End If
        Return r
    End Function
End Class
