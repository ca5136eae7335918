''' <summary>
''' Six neighbour slots set to -1 on creation, plus truck, rail and pull flags that all start True.
''' </summary>
Public Class NeighboursExtra
    Public data(5) As Integer
    Public truck As Boolean
    Public rail As Boolean
    Public pull As Boolean
    Sub New()
        Dim i As Integer
        For i = 0 To 5
            data(i) = -1
        Next
        truck = True
        rail = True
        pull = True
    End Sub
End Class
