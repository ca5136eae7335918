''' <summary>
''' One AI order: the unit (by AI id) moves to MoveTo and/or attacks AttackOn; finalTo is a
''' further destination, BridgeToo a hex side to bridge (-1 = none), isMode 4 an all-out attack.
''' </summary>
Public Class AIMove
    Public UnitAIid As Integer = -1
    Public MoveTo As Coordinate
    Public AttackOn As Coordinate
    Public finalTo As Coordinate
    Public IsArt As Boolean
    Public IsAir As Boolean
    Public IsTransportAir As Boolean
    Public BridgeToo As Integer = -1
    Public isMode As Integer

    Public Function Clone() As AIMove
        Return CType(MemberwiseClone(), AIMove)
    End Function
End Class
