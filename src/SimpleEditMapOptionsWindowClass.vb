''' <summary>
''' The simple map screen's bar (window 108): map dashboard (107), replacement types (112), Save,
''' and back to the simple editor (screen 17); as SimpleEditOptionsWindowClass.
''' </summary>
Public Class SimpleEditMapOptionsWindowClass
    Inherits SimpleEditOptionsWindowClass

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, tBack, bx, by, {"Maps", "Replacements", "Save", "Editor"}, {107, 112, SaveIt, -17})
    End Sub
End Class
