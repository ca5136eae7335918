''' <summary>The new-style game loop screen: GameLoopScreenClass with the new-look window (screen 13, history 16).</summary>
Public Class GameLoopScreenClass2
    Inherits GameLoopScreenClass

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1, ByVal newGfx As Boolean)
        MyBase.New(tgame, tformref, New GameLoopMainWindowClass(tgame, newGfx), tgame.BACKGROUND1BRADATRO)
        OwnScreen = 13
        HistoryScreen = 16
    End Sub
End Class
