''' <summary>
''' The simple editor's dashboard (window 95): the scenario's name, designers and description
''' (each edited with its button) with what it holds, and the buttons to the editor's other screens:
''' troop types (18), historical units (19), officers (20), maps (21) and graphics (25).
''' </summary>
Public Class SimpleEditDashboardWindowClass
    Inherits PlayPanelClass
    Dim NameId, DesignerId, DescriptionId As Integer
    ''' <summary>
    ''' Screens holds the screen each lower button opens, in the same order as the captions below.
    ''' ScreenIds keeps each button's id at the same index, so Clicked can map a click back to its
    ''' screen through Array.IndexOf.
    ''' </summary>
    ReadOnly Screens() As Integer = {18, 19, 20, 21, 25}
    Dim ScreenIds(4) As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight - 50)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        Dim g As Graphics = Clear()
        Dim d As DataClass = game.Data
        Text(g, d.Name, 10, 8, game.BradatroFont2)
        Dim s As String = "Designer: " & d.Designer & " " & d.Designer2 & vbCrLf & "Round " & d.Round.ToString & vbCrLf & vbCrLf
        ' Each counter holds the last index, so the count shown is the counter plus 1. A list with
        ' counter -1 shows 0, and a counter of 4 shows 5.
        s &= (d.RegimeCounter + 1).ToString & " regimes, " & (d.UnitCounter + 1).ToString & " units, " & (d.SFTypeCounter + 1).ToString & " troop types, " & (d.HistoricalUnitCounter + 1).ToString & " historical units, " & (d.MapCounter + 1).ToString & " maps, " & (d.LibraryCounter + 1).ToString & " libraries" & vbCrLf & vbCrLf & d.Description
        g.DrawString(s, game.BradatroFont5, Brushes.WhiteSmoke, New RectangleF(220, 40, OwnBitmap.Width - 230, OwnBitmap.Height - 60))
        g.Dispose()
        NameId = Button("Name", 10, 40, 190)
        DesignerId = Button("Designer", 10, 76, 190)
        DescriptionId = Button("Description", 10, 112, 190)
        Dim captions() As String = {"Troop types", "Historical units", "Officers", "Maps", "Graphics"}
        For k As Integer = 0 To 4
            ' The buttons stack 36 pixels apart from y 184, so the fifth one (Graphics) sits at
            ' 184 + 4 * 36 = 328.
            ScreenIds(k) = Button(captions(k), 10, 184 + k * 36, 190)
        Next
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        ' IndexOf gives -1 for any id that is not a screen button, so the click falls through to
        ' the Name, Designer and Description checks.
        Dim k As Integer = Array.IndexOf(ScreenIds, id)
        If k > -1 Then
            ' Command 3 carries the number of the screen to show, as GoBack's 3/17 does in
            ' SimpleEditListWindowClass.
            r.AddCommand(3, Screens(k))
        ElseIf id = NameId Then
            game.Data.Name = Ask("Scenario name:", game.Data.Name)
        ElseIf id = DesignerId Then
            game.Data.Designer = Ask("Designer:", game.Data.Designer)
        ElseIf id = DescriptionId Then
            EditText(2, 0)
        End If
    End Sub

    ''' <summary>The answer, or the old value when cancelled.</summary>
    Function Ask(ByVal question As String, ByVal old As String) As String
        Dim s As String = InputBox(question, "Dashboard", old)
        ' InputBox returns an empty string on Cancel, and also when the answer is left blank. In
        ' both cases the old value is kept, so a field can't be blanked here.
        Return If(s = "", old, s)
    End Function
End Class
