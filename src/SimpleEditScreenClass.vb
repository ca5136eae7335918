''' <summary>
''' The simple editor: the options bar (50 high) on top and one editor panel below it, laid out
''' like the other Simple* screens. Commands: 1 removes (3/4 the panel, 5 the map under it, 13 the
''' bar), 2 adds a window by its number (94 bar, 95 dashboard, 96 library, 98 map and 99 unit editor
''' with 12 the map under them, 100 regimes, 101 tables, 107 map dashboard, 108 map bar, 112
''' replacements), 4 refreshes (94 bar, 20/69 panel, 12 map).
''' </summary>
Public Class SimpleEditScreenClass
    Inherits ScreenClass
    Dim WEditMenu As Integer = -1
    Protected Wmiddle As Integer = -1
    Dim wdown As Integer = -1

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND3BRADATRO, tformref)
        AllowRightMouse = True
        EditObj.InEditor = True
        EditObj.SimpleEditWindow = 95
        WindowCommand(2, 94)
        WindowCommand(2, 95)
    End Sub

    Protected Overrides Sub WindowCommand(ByVal type As Integer, ByVal data As Integer)
        Dim tg As GameClass = Game
        Dim h As Integer = ScreenHeight - 50
        If type = 1 Then
            If (data = 3 Or data = 4) And Wmiddle > -1 Then RemoveWindow(Wmiddle) : Wmiddle = -1
            If data = 5 And wdown > -1 Then RemoveWindow(wdown) : wdown = -1
            If data = 13 And WEditMenu > -1 Then RemoveWindow(WEditMenu) : WEditMenu = -1
        ElseIf type = 2 Then
            Select Case data
                Case 94 : WEditMenu = AddWindow(New SimpleEditOptionsWindowClass(tg, OwnBackground, 0, 0), 0, 0, ScreenWidth, 50)
                Case 108 : WEditMenu = AddWindow(New SimpleEditMapOptionsWindowClass(tg, OwnBackground, 0, 0), 0, 0, ScreenWidth, 50)
                Case 95 : Wmiddle = AddWindow(New SimpleEditDashboardWindowClass(tg), 0, 50, ScreenWidth, h)
                Case 96 : Wmiddle = AddWindow(New SimpleLibraryWindowClass(tg), 0, 50, ScreenWidth, h)
                Case 98 : Wmiddle = AddWindow(New SimpleEditMapWindowClass(tg), 0, 50, ScreenWidth, 300)
                Case 99 : Wmiddle = AddWindow(New SimpleEditUnitWindowClass(tg), 0, 50, ScreenWidth, 300)
                Case 100 : Wmiddle = AddWindow(New SimpleEditRegimeWindowClass(tg), 0, 50, ScreenWidth, h)
                Case 101 : Wmiddle = AddWindow(New SimpleEditTableWindowClass(tg), 0, 50, ScreenWidth, h)
                Case 107 : Wmiddle = AddWindow(New SimpleMapDashboardWindowClass(tg), 0, 50, ScreenWidth, h)
                Case 112 : Wmiddle = AddWindow(New SimpleMapReplacementsWindowClass(tg), 0, 50, ScreenWidth, h)
                Case 12 : wdown = AddWindow(New MapWindowClass(tg, 350, 0, -2), 0, 350, ScreenWidth, ScreenHeight - 350)
            End Select
        ElseIf type = 4 Then
            If data = 94 Then RefreshWindow(WEditMenu)
            If data = 20 Or data = 69 Then RefreshWindow(Wmiddle)
            If data = 12 Then RefreshWindow(wdown)
        End If
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim res As New ScreenReturnClass
        If QuitButton(x, y, "Are you sure you want to exit the editor?", res) Then Return res
        Return ClickWindows(x, y, b)
    End Function
End Class
