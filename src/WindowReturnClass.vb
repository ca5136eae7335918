''' <summary>
''' What a window hands back to its screen from each handler: Flag asks for a repaint, Overlay says
''' the window now shows a highlighted part, and the commands (CommandType/CommandData pairs,
''' Counter = -1 for none) ask the screen to act: 1 remove a window, 2 add one, 3 switch screen, 4
''' refresh a window, 5 open a popup screen, 6 close the popup.
''' </summary>
Public Class WindowReturnClass
    Public Flag As Boolean
    Public Overlay As Boolean
    Public Counter As Integer = -1
    Public CommandType() As Integer = New Integer(0) {}
    Public CommandData() As Integer = New Integer(0) {}
    ''' <summary>The window swallows the click: windows below it do not get it.</summary>
    Public NoMouseClickBelow As Boolean
    ''' <summary>Other windows may react to the same mouse move.</summary>
    Public allowOtherMouseOverWindow As Boolean

    Public Sub AddCommand(ByVal tType As Integer, Optional ByVal tData As Integer = 0)
        Counter += 1
        ReDim Preserve CommandType(Counter)
        ReDim Preserve CommandData(Counter)
        CommandType(Counter) = tType
        CommandData(Counter) = tData
    End Sub

    Public Sub SetFlag(ByVal tFlag As Boolean)
        Flag = tFlag
    End Sub

    Public Sub SetOverlay(ByVal tOverlay As Boolean)
        Overlay = tOverlay
    End Sub
End Class
