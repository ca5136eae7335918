''' <summary>
''' Sound. A STAND-IN: the game's sound is a device, and this module plays nothing audible. Its
''' calls run and keep the state the game reads (NOSOUND, the last background song for
''' RestartLastBackground), so every caller works as with sound.
''' </summary>
Public Module SoundMod
    ''' <summary>Sound is muted (Form1 sets it while the window has no focus).</summary>
    Public NOSOUND As Boolean
    ''' <summary>The background song last asked for, played again by RestartLastBackground.</summary>
    Public LastSong As String = ""
    Public PlayingBackground As String = ""

    Public Sub PlayEventBackground(ByVal filename As String, ByVal tEditObj As EditClass)
        LastSong = filename
        If Not NOSOUND Then PlayingBackground = filename
    End Sub

    Public Sub RestartLastBackground(ByVal tEditObj As EditClass)
        If LastSong <> "" Then PlayEventBackground(LastSong, tEditObj)
    End Sub

    Public Sub STopEventBackground()
        PlayingBackground = ""
    End Sub

    Public Sub PlayEventWave(ByVal filename As String, ByVal tEditObj As EditClass)
    End Sub

    Public Sub PlayAWave(ByVal filename As String, ByVal tEditObj As EditClass, Optional ByVal b3 As Boolean = False, Optional ByVal i4 As Integer = 0)
    End Sub

    Public Sub STopEventWave()
    End Sub

    ''' <summary>Called on every tick of Form1's timer (a device would stream here).</summary>
    Public Sub dssTimer(ByVal tEditObj As EditClass)
    End Sub

    Public Sub EndSound()
        STopEventBackground()
    End Sub
End Module
