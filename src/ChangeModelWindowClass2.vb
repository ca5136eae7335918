''' <summary>
''' The upgrade panel (bottom slot, refresh 63): the selected own unit's troops that can change to
''' their newer model (HandyFunctions.CanUpgrade, SFType.UpgradeToo) and ProcessingClass.DoUpgrade
''' to change all of a kind, paid from the unit's HQ.
''' </summary>
Public Class ChangeModelWindowClass2
    Inherits PlayPanelClass
    ''' <summary>
    ''' Subformation number of the picked list row, -1 while none is picked.
    ''' </summary>
    Dim SF As Integer = -1
    Dim ListId, UpgradeId, CloseId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, tBack, bx, by)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        Dim unr As Integer = OwnUnit(game.EditObj.UnitSelected)
        CloseId = Frame(If(unr = -1, "Select one of your units on the map.", "Upgrade troops of " & UnitName(unr)))
        Dim sfs As New ListClass
        If unr > -1 Then
            ' SFCount is the last index of SFList, so the loop runs over every subformation of the
            ' unit.
            For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
                Dim s As Integer = game.Data.UnitObj(unr).SFList(i)
                Dim t As Integer = game.Data.SFObj(s).Type
                ' Only troops whose type has an UpgradeToo target are listed; the row data is the
                ' subformation number and the cost column is CanUpgradeCost for the whole current
                ' quantity.
                If game.Data.SFTypeObj(t).UpgradeToo > -1 Then sfs.add(game.Data.SFObj(s).Qty.ToString & " x " & game.Data.SFTypeObj(t).Name & " > " & game.Data.SFTypeObj(game.Data.SFTypeObj(t).UpgradeToo).Name, s, game.HandyFunctionsObj.CanUpgradeCost(s, unr, game.Data.SFObj(s).Qty).ToString)
            Next
        End If
        ListId = List(sfs, 7, 8, 30, 600, SF, "Troops (cost)", 0, 100)
        UpgradeId = Button("Upgrade", 630, 30, 150)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        Dim unr As Integer = OwnUnit(game.EditObj.UnitSelected)
        If id = CloseId Then
            BackToExtra(r)
        ElseIf id = ListId And data > -1 Then
            SF = data
        ElseIf id = UpgradeId Then
            ' The selection is checked again here because the unit on the map may have changed
            ' since the row was picked.
            If unr = -1 Or SF = -1 Then
                Msg = "Pick the troops to upgrade."
            ElseIf Not game.HandyFunctionsObj.CanUpgrade(SF, unr, False) Then
                Msg = "These troops cannot be upgraded now."
            Else
                ' The whole quantity is changed at once, with the unit's HQ as the payer.
                game.ProcessingObj.DoUpgrade(unr, SF, game.Data.SFObj(SF).Qty, game.Data.UnitObj(unr).HQ)
                Msg = "Upgraded."
                ' Cleared so a second click needs a new pick from the refreshed list.
                SF = -1
                RefreshPlay(r)
            End If
        End If
    End Sub
End Class
