''' <summary>
''' The preferences panel (bottom slot): switches for the saved preferences of EditClass. Each
''' change is saved at once to editobj.txt. A new layout rebuilds the screen (CameFrom 45 brings
''' this panel back).
''' </summary>
Public Class PrefsWindowClass
    Inherits PlayPanelClass
    ''' <summary>
    ''' The order of these captions is the switch index shared with IsOn and Clicked. Indexes 0 to 5
    ''' are EditObj flags and 6 is the layout switch, so a new switch must be added in all three
    ''' places.
    ''' </summary>
    Shared ReadOnly Names() As String = {"Sound", "Hex raster", "Mouse-over info", "Auto combat", "Combat numbers", "Full screen (next start)", "Second side panel"}
    Dim Ids(6) As Integer
    Dim CloseId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, tBack, bx, by)
        DoRefresh()
    End Sub

    Function IsOn(ByVal nr As Integer) As Boolean
        With game.EditObj
            Select Case nr
                Case 0 : Return .SoundOn
                Case 1 : Return .HexRasterOn
                Case 2 : Return .ShowMouseOver
                Case 3 : Return .AutoCombat
                Case 4 : Return .CombatNumbers
                Case 5 : Return .FullScreen
            End Select
            ' Index 6, and any index outside 0 to 5, reports whether Layout is 1.
            Return .Layout = 1
        End With
    End Function

    Public Overrides Sub DoRefresh()
        Dim g As Graphics = Clear()
        Text(g, "Preferences (lit = on)", 20, 8, game.BradatroFont4)
        g.Dispose()
        For i As Integer = 0 To 6
            ' Places four buttons per row, 250 px apart, with rows 45 px apart. Example: index 5
            ' sits at x 270, y 85. The returned ids go into Ids so that Clicked can turn a click
            ' back into its index.
            Ids(i) = Button(Names(i), 20 + (i Mod 4) * 250, 40 + (i \ 4) * 45, 240, IsOn(i))
        Next
        CloseId = Button("Close", 895, 160, 110)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        Dim nr As Integer = Array.IndexOf(Ids, id)
        If id = CloseId Then BackToExtra(r)
        If nr = -1 Then Exit Sub
        With game.EditObj
            Select Case nr
                Case 0 : .SoundOn = Not .SoundOn
                Case 1 : .HexRasterOn = Not .HexRasterOn
                Case 2 : .ShowMouseOver = Not .ShowMouseOver
                Case 3 : .AutoCombat = Not .AutoCombat
                Case 4 : .CombatNumbers = Not .CombatNumbers
                Case 5 : .FullScreen = Not .FullScreen
                Case 6
                    ' 1 - Layout swaps 0 and 1.
                    .Layout = 1 - .Layout
                    .CameFrom = 45
                    r.AddCommand(3, 3)
            End Select
            .Save(game.AppPath & "editobj.txt")
        End With
        ' Only the hex raster switch adds command (4, 12), and it does so after the save.
        If nr = 1 Then r.AddCommand(4, 12)
    End Sub
End Class
