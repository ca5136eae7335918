' The button number Form1 passes to HandleMouseClick: 1 left, 2 right.
Public Enum eMouseButton
    Left = 1
    Right = 2
End Enum
