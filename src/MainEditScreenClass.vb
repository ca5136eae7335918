''' <summary>
''' The old editor: the whole map (MapWindowClass, whose clicks paint with EditObj's pencil in
''' round 0) under the editor's options bar, with the commands of the simple editor.
''' </summary>
Public Class MainEditScreenClass
    Inherits SimpleEditScreenClass

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tformref)
        WindowCommand(1, 3)
        ' The map stands where a panel would: no panel button is marked.
        EditObj.SimpleEditWindow = 0
        WindowCommand(4, 94)
        Wmiddle = AddWindow(New MapWindowClass(tgame, 50, 0, -2), 0, 50, ScreenWidth, ScreenHeight - 50)
    End Sub

    ''' <summary>While the map fills the middle (no panel marked), the bar's map refresh (4/12) is for it.</summary>
    Protected Overrides Sub WindowCommand(ByVal type As Integer, ByVal data As Integer)
        If type = 4 And data = 12 And EditObj.SimpleEditWindow = 0 Then RefreshWindow(Wmiddle) : Exit Sub
        MyBase.WindowCommand(type, data)
    End Sub
End Class
