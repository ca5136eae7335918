''' <summary>
''' A battle shown full height (old-look games: MapWindowClass sends (3,5)): CombatResultWindowClass2
''' in the middle. Its close (6) goes back to the play screen, since this screen is no popup.
''' </summary>
Public Class CombatScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tgame As GameClass)
        Me.New(tgame, New CombatResultWindowClass2(tgame, tgame.ScreenHeight), 1010, tgame.ScreenHeight)
    End Sub

    ''' <summary>A screen showing one window win of w x h in the middle, left for the play screen.</summary>
    Protected Sub New(ByRef tgame As GameClass, ByVal win As WindowClass, ByVal w As Integer, ByVal h As Integer)
        MyBase.New(tgame, tgame.BACKGROUND1BRADATRO)
        If Not IsNothing(win) Then AddCentered(win, w, h)
    End Sub

    ''' <summary>Turns a close (6) into a switch to the play screen (11 new look, 3 old).</summary>
    Protected Function BackToPlay(ByVal res As ScreenReturnClass) As ScreenReturnClass
        If res.ClosePopUp Then
            res.ClosePopUp = False
            res.NewScreen = If(Game.Data.RuleVar(839) = 1, 11, 3)
        End If
        Return res
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Return BackToPlay(MyBase.HandleMouseClick(x, y, b))
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Return BackToPlay(MyBase.HandleKeyPress(nr))
    End Function

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Return BackToPlay(MyBase.HandleTimer())
    End Function
End Class
