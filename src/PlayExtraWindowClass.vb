''' <summary>
''' The default bottom panel of the old-style play screen (refresh 20): the buttons that put
''' another panel in the bottom slot (production, research, diplomacy, officers, new units,
''' upgrades, air supply, troop design, preferences). Orders that work on the map are set here
''' as they are on the map window (OrderType 6 production, 40 air supply, 45 officers); research
''' opens on the SF screen (OrderType 23).
''' </summary>
Public Class PlayExtraWindowClass
    Inherits PlayPanelClass
    Shared ReadOnly Names() As String = {"Production", "Research", "Diplomacy", "Officers", "New unit", "New formation", "Upgrade troops", "Air supply", "Troop design", "Preferences"}
    ''' <summary>The panel (PlayScreenClass add command) each button opens; 37 is research.</summary>
    Shared ReadOnly Panels() As Integer = {25, 37, 39, 61, 28, 59, 63, 51, 65, 45}
    Dim Ids(9) As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, tGame.ScreenWidth, 210, tBack, bx, by)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        Dim g As Graphics = Clear()
        Text(g, Msg, 20, 150, game.BradatroFont4)
        g.Dispose()
        Dim x0 As Integer = (OwnBitmap.Width - 5 * 190) \ 2
        For i As Integer = 0 To 9
            Ids(i) = Button(Names(i), x0 + (i Mod 5) * 190, 30 + (i \ 5) * 50, 180)
        Next
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        Dim nr As Integer = Array.IndexOf(Ids, id)
        Dim unr As Integer = OwnUnit(game.EditObj.UnitSelected)
        Select Case Panels(nr)
            Case 37
                ' Research has a screen of its own: the SF screen shows it for OrderType 23.
                game.EditObj.OrderType = 23
                r.AddCommand(3, 8)
                Exit Sub
            Case 25
                game.EditObj.OrderType = 6
                Dim loc As Integer = SelectedLoc()
                game.EditObj.OrderLoc = -1
                If loc > -1 Then If game.HandyFunctionsObj.CanLocProduce(loc, game.Data.Turn) Then game.EditObj.OrderLoc = loc
            Case 61
                game.EditObj.OrderType = 45
                game.EditObj.OrderUnit = -1
                If unr > -1 Then If game.Data.UnitObj(unr).IsHQ Then game.EditObj.OrderUnit = unr
            Case 51
                If unr = -1 Then
                    Msg = "Select the unit that sends the supply first."
                    Exit Sub
                End If
                game.EditObj.OrderType = 40
                game.EditObj.OrderUnit = unr
        End Select
        r.AddCommand(1, 5)
        r.AddCommand(2, Panels(nr))
        r.AddCommand(4, 44)
    End Sub
End Class
