''' <summary>
''' The outcome of an order: OK, an ErrorString, a Data value, the path moved (CList) and, when
''' a move ran into a battle, the unit and hex (BattleUnit -1 = no battle).
''' </summary>
Public Class OrderResult
    Public OK As Boolean
    Public ErrorString As String = ""
    Public Data As Integer
    Public CList As New CoordList
    Public BattleUnit As Integer = -1
    Public BattleX As Integer
    Public BattleY As Integer
    Public BattleMap As Integer
    Public BattleIntercept As Boolean
End Class
