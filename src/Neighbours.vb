''' <summary>
''' Six neighbour slots, each set to -1 on creation.
''' </summary>
Public Class Neighbours
    Public data(5) As Integer
    Sub New()
        Dim i As Integer
        For i = 0 To 5
            data(i) = -1
        Next
    End Sub
End Class
