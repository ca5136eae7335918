''' <summary>The orders of an AI plan; Counter is the last used slot (-1 = empty).</summary>
Public Class AIMoveList
    Public Counter As Integer = -1
    Public Move(0) As AIMove
    Public ArtPresent As Boolean

    Public Sub AddMove(ByVal tmove As AIMove)
        Counter += 1
        If Counter > Move.GetUpperBound(0) Then ReDim Preserve Move(Counter * 2 + 8)
        Move(Counter) = tmove
    End Sub

    Public Function Clone() As AIMoveList
        Dim c As New AIMoveList
        c.ArtPresent = ArtPresent
        For i As Integer = 0 To Counter
            c.AddMove(Move(i).Clone())
        Next
        Return c
    End Function
End Class
