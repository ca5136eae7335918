' Values of the DC2 AI's owner matrix (0 none, 1 self, 2 enemy), front stances (4 = full retreat) and front types.
Public Module AIConstants
    Public Const REGIME_SELF As Integer = 1
    Public Const REGIME_ENEMY As Integer = 2
    Public Const FRONTSTANCE_RETREAT As Integer = 1
    Public Const FRONTSTANCE_HOLD As Integer = 2
    Public Const FRONTSTANCE_ATTACK As Integer = 3
    Public Const FRONTTYPE_FRONTLINE As Integer = 1
    Public Const FRONTTYPE_RESERVE As Integer = 2
End Module
