''' <summary>The event report (BigMessageWindowClass, on EditObj.FromMessage) as a screen of its own; closing it returns to play.</summary>
Public Class EventScreenClass
    Inherits CombatScreenClass

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, New BigMessageWindowClass(tgame), 960, 750)
    End Sub
End Class
