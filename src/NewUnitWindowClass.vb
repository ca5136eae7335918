''' <summary>
''' The new unit panel (bottom slot): an empty unit or HQ raised at the selected own location
''' (ProcessingClass.NewUnit, which charges RuleVar 46 or 47 political points).
''' </summary>
Public Class NewUnitWindowClass
    Inherits PlayPanelClass
    ''' <summary>
    ''' Ids handed out by Frame and Button in DoRefresh and matched against the clicked id in
    ''' Clicked.
    ''' </summary>
    Dim UnitId, HqId, CloseId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, tBack, bx, by)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        CloseId = Frame(If(OwnLocationSelected(), "New unit at " & game.HandyFunctionsObj.GetHexName(game.SelectX, game.SelectY, game.EditObj.MapSelected, True), "Select one of your locations on the map."))
        ' The button labels show the costs from rule variables 46 (unit) and 47 (HQ), the same
        ' values Clicked checks.
        UnitId = Button("New unit (" & game.Data.RuleVar(46).ToString & " PP)", 8, 40, 250)
        HqId = Button("New HQ (" & game.Data.RuleVar(47).ToString & " PP)", 8, 80, 250)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        If id = CloseId Then
            BackToExtra(r)
        ElseIf id = UnitId Or id = HqId Then
            If Not OwnLocationSelected() Then
                Msg = "Select one of your locations on the map."
            ElseIf game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.RuleVar(If(id = HqId, 47, 46)) Then
                Msg = "Not enough political points."
            Else
                ' The HQ flag is id = HqId, and on success res.Data is the index of the new unit,
                ' which becomes the selected unit.
                Dim res As OrderResult = game.ProcessingObj.NewUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, id = HqId, game.Data.Turn)
                If res.OK Then
                    game.EditObj.UnitSelected = res.Data
                    Msg = UnitName(res.Data) & " raised."
                End If
                ' The play screen is refreshed whether or not the order succeeded.
                RefreshPlay(r)
            End If
        End If
    End Sub
End Class
