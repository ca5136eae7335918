''' <summary>
''' The new-style main menu (the screen the intro cinematics end at): the menu of FirstScreenClass,
''' whose loaded games go to the new-style game loop (screen 13).
''' </summary>
Public Class FirstScreenClass2
    Inherits FirstScreenClass

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1, ByVal newGfx As Boolean)
        MyBase.New(tgame, tformref)
        LoopScreen = 13
    End Sub
End Class
