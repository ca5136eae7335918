''' <summary>
''' A borderless game form the user cannot drag around unless Moveable is set: the system move
''' command is ignored while Moveable is False.
''' </summary>
Public Class ImmoveableForm
    Inherits Form
    Public Moveable As Boolean

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' WM_SYSCOMMAND with SC_MOVE.
        If Not Moveable AndAlso m.Msg = &H112 AndAlso (m.WParam.ToInt32() And &HFFF0) = &HF010 Then Exit Sub
        MyBase.WndProc(m)
    End Sub
End Class
