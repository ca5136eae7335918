''' <summary>
''' Mouse regions shared by windows and parts: rectangles with a tooltip title and text and one or
''' two data values (MouseCounter = -1 when there are none).
''' </summary>
Public MustInherit Class MouseRegionsClass
    Public MouseCounter As Integer = -1
    Public MouseRect() As Rectangle = New Rectangle(0) {}
    Public MouseTitle() As String = New String(0) {}
    Public MouseText() As String = New String(0) {}
    Public MouseData() As Integer = New Integer(0) {}
    Public MouseData2() As Integer = New Integer(0) {}

    Public Sub AddMouse(ByVal tRect As Rectangle, Optional ByVal tTitle As String = "", Optional ByVal tText As String = "", Optional ByVal tData As Integer = 0, Optional ByVal tData2 As Integer = -1)
        MouseCounter += 1
        ReDim Preserve MouseRect(MouseCounter)
        ReDim Preserve MouseTitle(MouseCounter)
        ReDim Preserve MouseText(MouseCounter)
        ReDim Preserve MouseData(MouseCounter)
        ReDim Preserve MouseData2(MouseCounter)
        MouseRect(MouseCounter) = tRect
        MouseTitle(MouseCounter) = tTitle
        MouseText(MouseCounter) = tText
        MouseData(MouseCounter) = tData
        MouseData2(MouseCounter) = tData2
    End Sub

    Public Sub ClearMouse()
        MouseCounter = -1
    End Sub

    ''' <summary>Index of the first region holding the point (edges excluded), or -1.</summary>
    Public Function MouseRegionAt(ByVal x As Integer, ByVal y As Integer) As Integer
        For i As Integer = 0 To MouseCounter
            If x > MouseRect(i).X And x < MouseRect(i).X + MouseRect(i).Width And y > MouseRect(i).Y And y < MouseRect(i).Y + MouseRect(i).Height Then Return i
        Next
        Return -1
    End Function
End Class
