''' <summary>The maps panel of the SS editor screen (window 95): as SimpleMapDashboardWindowClass.</summary>
Public Class SSMapDashboardWindowClass
    Inherits SimpleMapDashboardWindowClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame)
    End Sub
End Class
