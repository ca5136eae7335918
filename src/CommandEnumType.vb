' WindowReturnClass command types: 4 = refresh window, 5 = open popup screen.
Public Enum CommandEnumType
    RedrawScreen = 4
    Popup = 5
End Enum
