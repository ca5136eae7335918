' WindowReturnClass command types: 4 = refresh window, 5 = open popup screen.
Public Enum UserDialogsEnum
    draw_current_dialog = 4
    open_popup_window = 5
End Enum
