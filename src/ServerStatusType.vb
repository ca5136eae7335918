''' <summary>
''' Members take implicit values from 0, Sending, to 3, Completed.
''' </summary>
Public Enum ServerStatusType
    Sending
    Receiving
    Received
    Completed
End Enum
