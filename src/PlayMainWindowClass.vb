''' <summary>
''' The main side panel of the old-style play screen (top right, refresh 18): the selected hex,
''' the units on it and those they carry (a click selects one) and the selected unit with its troops. Its top right
''' corner holds the screen's minimize and quit buttons.
''' </summary>
Public Class PlayMainWindowClass
    Inherits PlayPanelClass
    Dim UnitListId As Integer
    Dim Units As ListClass

    ''' <summary>tView 0 shows the selected hex and unit (the panel's only view).</summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tView As Integer)
        MyBase.New(tGame, 220, tGame.ScreenHeight - 270)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        Dim g As Graphics = Clear()
        CornerButtons(g)
        Units = New ListClass
        If game.SelectX > -1 And game.SelectY > -1 Then
            Dim h As HexClass = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY)
            Text(g, game.HandyFunctionsObj.GetHexName(game.SelectX, game.SelectY, game.EditObj.MapSelected, True), 8, 28, game.BradatroFont4)
            Text(g, game.Data.LandscapeTypeObj(h.LandscapeType).Name, 8, 48)
            If h.Regime > -1 Then Text(g, game.Data.RegimeObj(h.Regime).Name, 8, 64)
            For i As Integer = 0 To h.UnitCounter
                Dim u As UnitClass = game.Data.UnitObj(h.UnitList(i))
                If u.Regime = game.Data.Turn Then
                    Units.add(u.Name, h.UnitList(i))
                    ' Carried units are off the map: listed under their carrier they can be selected to unload.
                    For p As Integer = 0 To u.PassengerCounter
                        Units.add("  " & game.Data.UnitObj(u.PassengerList(p)).Name & " (on board)", u.PassengerList(p))
                    Next
                ElseIf u.Spotted Then
                    Units.add(If(u.Identified, u.Name, "Unknown unit"), h.UnitList(i))
                End If
            Next
        End If
        DrawUnit(g, OwnUnit(game.EditObj.UnitSelected), 250)
        g.Dispose()
        UnitListId = List(Units, 6, 5, 86, 210, game.EditObj.UnitSelected, "Units")
    End Sub

    ''' <summary>The unit's HQ, action points and troops, from y down.</summary>
    Sub DrawUnit(ByVal g As Graphics, ByVal unr As Integer, ByVal y As Integer)
        If unr = -1 Then Exit Sub
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Text(g, u.Name & If(u.IsHQ, " (HQ)", ""), 8, y, game.BradatroFont4)
        Text(g, "HQ: " & UnitName(u.HQ), 8, y + 20)
        Text(g, "AP: " & game.HandyFunctionsObj.GetLowestAp(unr).ToString & "   Supply: " & u.Supply.ToString, 8, y + 36)
        For i As Integer = 0 To u.SFCount
            If y + 60 + i * 16 > OwnBitmap.Height - 16 Then Exit For
            Dim sf As SFClass = game.Data.SFObj(u.SFList(i))
            Text(g, sf.Qty.ToString & " x " & game.Data.SFTypeObj(sf.Type).Name, 8, y + 60 + i * 16)
        Next
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim r As New WindowReturnClass
        Dim data As Integer
        If PartAt(x, y, b, data) = UnitListId And data > -1 Then
            game.EditObj.UnitSelected = data
            r.AddCommand(4, 12)
            r.AddCommand(4, 20)
            r.AddCommand(4, 44)
            r.AddCommand(4, 18)
        End If
        r.SetFlag(True)
        Return r
    End Function
End Class
