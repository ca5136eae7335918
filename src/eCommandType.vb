' WindowReturnClass command type 6 = close the popup.
Public Enum eCommandType
    WindowClose = 6
End Enum
