''' <summary>
''' Members take implicit values from 0, Initialize, to 11, UploadInstance.
''' </summary>
Public Enum ServerCommandType
    Initialize
    Register
    Login
    Logout
    CheckPlayer
    Refresh
    Challenge
    AcceptChallenge
    CancelChallenge
    Claim
    PlayTurn
    UploadInstance
End Enum
