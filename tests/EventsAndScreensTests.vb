Imports System.Reflection

''' <summary>
''' Event commands with their arguments, the folders the program writes into, the screens and
''' dialogs the play and editor screens open, and quitting from the main menu.
''' </summary>
Public Class EventsAndScreensTests
    <Fact>
    Public Sub QuitOnTheMainMenuClosesTheFormWithoutRepaintingIt()
        Dim f As Form1 = ScreenTests.Started()
        Dim g As GameClass = DrawMod.TGame
        Dim rows As Integer = 4
        If IO.Directory.Exists(g.AppPath & "scenarios") Then rows += IO.Directory.GetFiles(g.AppPath & "scenarios", "*.dc4").Length
        ScreenTests.Click(f, g.ScreenWidth \ 2, Math.Max(40, (g.ScreenHeight - 40 * rows) \ 2) + 40 * (rows - 1) + 16) ' QUIT
        Assert.True(f.IsDisposed)
    End Sub
End Class
