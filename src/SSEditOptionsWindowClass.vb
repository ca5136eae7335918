''' <summary>
''' The SS editor screen's bar (window 94 of screen 25): maps (95), event pictures (122), small
''' graphics (123), tables (101), Save, and back to the simple editor (screen 17); as
''' SimpleEditOptionsWindowClass.
''' </summary>
Public Class SSEditOptionsWindowClass
    Inherits SimpleEditOptionsWindowClass

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, tBack, bx, by, {"Maps", "Event pics", "Small gfx", "Tables", "Save", "Editor"}, {95, 122, 123, 101, SaveIt, -17})
    End Sub
End Class
