' Values of the DC2 AI's owner matrix (0 none, 1 self, 2 enemy), front stances (4 = full retreat) and front types.
' The theaters also branch on front types 8, 9, 11 and 12, which the code does not tell apart:
' 8 and 9 force the attack prediction (SetMoveCost), 11 and 12 both hold encircled units
' (SetScore), 11 supplied from its best city, 12 in mobile combat; none is named or built here.
Public Module AIConstants
    Public Const REGIME_SELF As Integer = 1
    Public Const REGIME_ENEMY As Integer = 2
    Public Const FRONTSTANCE_RETREAT As Integer = 1
    Public Const FRONTSTANCE_HOLD As Integer = 2
    Public Const FRONTSTANCE_ATTACK As Integer = 3
    Public Const FRONTTYPE_FRONTLINE As Integer = 1
    Public Const FRONTTYPE_RESERVE As Integer = 2
    Public Const FRONTTYPE_ENGINEER As Integer = 6
End Module
