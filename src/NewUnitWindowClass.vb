''' <summary>
''' The new unit panel (bottom slot): an empty unit or HQ raised at the selected own location
''' (ProcessingClass.NewUnit, which charges RuleVar 46 or 47 political points).
''' </summary>
Public Class NewUnitWindowClass
    Inherits PlayPanelClass
    Dim UnitId, HqId, CloseId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, tBack, bx, by)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        Dim g As Graphics = Clear()
        If OwnLocationSelected() Then
            Text(g, "New unit at " & game.HandyFunctionsObj.GetHexName(game.SelectX, game.SelectY, game.EditObj.MapSelected, True), 8, 6, game.BradatroFont4)
        Else
            Text(g, "Select one of your locations on the map.", 8, 6, game.BradatroFont4)
        End If
        Text(g, Msg, 8, 182)
        g.Dispose()
        UnitId = Button("New unit (" & game.Data.RuleVar(46).ToString & " PP)", 8, 40, 250)
        HqId = Button("New HQ (" & game.Data.RuleVar(47).ToString & " PP)", 8, 80, 250)
        CloseId = Button("Close", 905, 165, 110)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim r As New WindowReturnClass
        Dim data As Integer
        Dim id As Integer = PartAt(x, y, b, data)
        If id = 0 Then Return r
        Msg = ""
        If id = CloseId Then
            BackToExtra(r)
        ElseIf id = UnitId Or id = HqId Then
            If Not OwnLocationSelected() Then
                Msg = "Select one of your locations on the map."
            ElseIf game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.RuleVar(If(id = HqId, 47, 46)) Then
                Msg = "Not enough political points."
            Else
                Dim res As OrderResult = game.ProcessingObj.NewUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, id = HqId, game.Data.Turn)
                If res.OK Then
                    game.EditObj.UnitSelected = res.Data
                    Msg = UnitName(res.Data) & " raised."
                End If
                RefreshPlay(r)
            End If
        End If
        DoRefresh()
        r.SetFlag(True)
        Return r
    End Function
End Class
