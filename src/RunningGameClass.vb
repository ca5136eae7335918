''' <summary>
''' Plain data record for one running PBEM++ game as the server's games list reports it
''' (ServerClass fills it, one per line), with no behaviour of its own.
''' </summary>
Public Class RunningGameClass
    Public gameInstanceID As Integer
    Public pairedGameID As Integer
    Public playerToUserName As String
    Public Player1UserName As String
    Public Player2UserName As String
    Public TurnNo As Integer
    Public GameName As String
    Public DateIssued As Date
    Public lastUploaded As Date
    Public GameOver As Boolean
    Public Player1Losses As Single
    Public Player2Losses As Single
    Public Viewed As Integer
    Public lastTurnUploaded As Date
    Public MiscData As String
End Class
