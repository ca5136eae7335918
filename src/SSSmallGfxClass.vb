''' <summary>The small graphics panel of the SS editor screen (window 123): as SSEventPicsClass.</summary>
Public Class SSSmallGfxClass
    Inherits SSEventPicsClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, True)
    End Sub
End Class
