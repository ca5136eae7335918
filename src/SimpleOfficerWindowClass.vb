''' <summary>
''' The officers screen of the simple editor (screen 20, full screen): the officer pool, kept as
''' historical units with Pool set; handled as SimpleHisWindowClass.
''' </summary>
Public Class SimpleOfficerWindowClass
    Inherits SimpleHisWindowClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, True)
    End Sub
End Class
