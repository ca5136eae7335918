''' <summary>
''' Plain record of one challenge: challenger name and side, game and army details, issue date and
''' integer flags, with no behaviour of its own.
''' </summary>
Public Class ChallengeClass
    Public challengeID As Integer
    Public challengerUserName As String
    Public challengerSide As Integer
    Public firstPlayerSide As Integer
    Public gameName As String
    Public dateIssued As Date
    Public challengePrivate As Integer
    Public productID As Integer
    Public armyName As String
    Public armyPoints As Integer
    Public showName As Integer
    Public miscData As String

End Class
