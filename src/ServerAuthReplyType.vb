' Reply code 0 is success.
Public Enum ServerAuthReplyType
    AuthSucces = 0
    AuthFailure = 1
End Enum
