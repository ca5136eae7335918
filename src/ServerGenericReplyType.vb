' Reply code 0 is success.
Public Enum ServerGenericReplyType
    Succes = 0
    Failure = 1
End Enum
