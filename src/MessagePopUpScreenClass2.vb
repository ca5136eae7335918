''' <summary>The popup screen opened as screen 14; it chooses its window as MessagePopUpScreenClass does.</summary>
Public Class MessagePopUpScreenClass2
    Inherits MessagePopUpScreenClass

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tformref)
    End Sub
End Class
