''' <summary>The fronts of the DC2 AI; Counter is the last used slot (-1 = empty).</summary>
Public Class AIFrontList
    Public Counter As Integer = -1
    Public Front(0) As AIFront

    Public Sub AddFront(ByVal tfront As AIFront)
        Counter += 1
        If Counter > Front.GetUpperBound(0) Then ReDim Preserve Front(Counter * 2 + 8)
        Front(Counter) = tfront
    End Sub

    ''' <summary>The slot of the front with this id, or -1.</summary>
    Public Function GetFrontNr(ByVal frontid As Integer) As Integer
        For i As Integer = 0 To Counter
            If Front(i).FrontID = frontid Then Return i
        Next
        Return -1
    End Function

    ''' <summary>The front with this id, or Nothing.</summary>
    Public Function FindFront(ByVal frontid As Integer) As AIFront
        Dim nr As Integer = GetFrontNr(frontid)
        If nr = -1 Then Return Nothing
        Return Front(nr)
    End Function
End Class
