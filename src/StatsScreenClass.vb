''' <summary>
''' The statistics of the round: per regime (sleeping ones left out) its victory points, units on
''' the map and troops in them. Any click or key returns to play.
''' </summary>
Public Class StatsScreenClass
    Inherits CombatScreenClass

    Public Sub New(ByRef tgame As GameClass)
        MyBase.New(tgame, Nothing, 0, 0)
        ' All figures are drawn once into OwnBackground here, when the screen is built.
        Dim g As Graphics = Graphics.FromImage(OwnBackground)
        Dim y As Integer = 140
        DrawMod.DrawTextColouredBradatro(g, "STATISTICS, ROUND " & Game.Data.Round, Game.BradatroFont1, 100, 60, Color.White, False)
        Dim heads() As String = {"REGIME", "VP", "UNITS", "TROOPS"}
        For i As Integer = 0 To 3
            ' The regime column sits at x 100 and the others at 300+i*100, so VP, UNITS and TROOPS
            ' land at 400, 500 and 600, the same x values the rows use below.
            DrawMod.DrawTextColouredBradatro(g, heads(i), Game.BradatroFont4, If(i = 0, 100, 300 + i * 100), 110, Color.White, False)
        Next
        For r As Integer = 0 To Game.Data.RegimeCounter
            If Game.Data.RegimeObj(r).Sleep Then Continue For
            Dim units As Integer = 0, troops As Integer = 0
            For u As Integer = 0 To Game.Data.UnitCounter
                ' Only units with PreDef -1 count. Troops add up Qty over SFList entries
                ' 0..SFCount of each such unit.
                If Game.Data.UnitObj(u).Regime = r And Game.Data.UnitObj(u).PreDef = -1 Then
                    units += 1
                    For c As Integer = 0 To Game.Data.UnitObj(u).SFCount
                        troops += Game.Data.SFObj(Game.Data.UnitObj(u).SFList(c)).Qty
                    Next
                End If
            Next
            DrawMod.DrawTextColouredBradatro(g, Game.Data.RegimeObj(r).Name, Game.BradatroFont4, 100, y, Color.White, False)
            DrawMod.DrawTextColouredBradatro(g, Str(Game.HandyFunctionsObj.GetRegimeVP(r)), Game.BradatroFont4, 400, y, Color.White, False)
            DrawMod.DrawTextColouredBradatro(g, Str(units), Game.BradatroFont4, 500, y, Color.White, False)
            DrawMod.DrawTextColouredBradatro(g, Str(troops), Game.BradatroFont4, 600, y, Color.White, False)
            ' Rows start at y 140, below the headings at 110, and are spaced 24 pixels apart.
            y += 24
        Next
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim res As New ScreenReturnClass
        ' ClosePopUp is set before BackToPlay so the returned result also closes this screen.
        res.ClosePopUp = True
        Return BackToPlay(res)
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        ' A key is handled as a left click at 0,0, so both leave the screen the same way.
        Return HandleMouseClick(0, 0, 1)
    End Function
End Class
