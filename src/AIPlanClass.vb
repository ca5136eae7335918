''' <summary>An old-style AI plan that a unit points to (UnitClass.AIPlanRef): the HQ that carries it out, the area it starts from and its sea target.</summary>
Public Class AIPlanClass
    Public HQ As Integer = -1
    Public FromArea As Coordinate
    Public SeaTarget As Integer
End Class
