''' <summary>The new-look history replay: HistoryScreenClass over MapWindowClass2.</summary>
Public Class HistoryScreenClass2
    Inherits HistoryScreenClass

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, New MapWindowClass2(tgame, 250, 0, -2))
    End Sub
End Class
