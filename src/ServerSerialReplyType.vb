' Reply codes: 0 registered, 5 not registered, 900 no connection, others failure.
Public Enum ServerSerialReplyType
    SerialRegistered = 0
    SerialFailure = 1
    SerialNotRegistered = 5
    NoConnection = 900
End Enum
