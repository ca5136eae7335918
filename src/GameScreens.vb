' Screens (Form1 screen numbers) the dynamic cinematics return to: the main menu when testing, else the play screen.
Public Enum GameScreens
    dynamicscreen = 11
    winterstart = 12
End Enum
