' Reply code 0 is success.
Public Enum ServerRegisterReplyType
    RegisterationSucces = 0
    RegisterationFailure = 1
End Enum
