''' <summary>
''' The order bar of the old-style play screen (refresh 44): the order being given and buttons
''' for the selected unit's orders. Move and attack are finished on the map (MapWindowClass);
''' transfer, strategic transfer and build open their panel in the bottom slot. Cancel ends any
''' order.
''' </summary>
Public Class OrderWindowClass
    Inherits PlayPanelClass
    Dim MoveId, AttackId, TransferId, StrategicId, BuildId, CancelId As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, 40)
        DoRefresh()
    End Sub

    Function OrderName() As String
        Select Case game.EditObj.OrderType
            Case 0 : Return "Select a hex or unit."
            Case 1 : Return "Move " & UnitName(game.EditObj.OrderUnit) & ": click the hex to move to."
            Case 2 : Return "Attack."
            Case 6 : Return "Production: click a location."
            Case 9 : Return "Transfer from " & UnitName(game.EditObj.OrderUnit) & ": right-click the receiving unit."
            Case 18, 49 : Return "Strategic transfer of " & UnitName(game.EditObj.OrderUnit) & "."
            Case 40 : Return "Air supply: click the unit to supply."
            Case 45 : Return "Officers: click an HQ."
        End Select
        Return "Order " & game.EditObj.OrderType.ToString
    End Function

    Public Overrides Sub DoRefresh()
        Dim g As Graphics = Clear()
        ' An answer to a click shows once; the next refresh shows the order again.
        Text(g, If(Msg = "", OrderName(), Msg), 8, 12, game.BradatroFont4)
        Msg = ""
        g.Dispose()
        Dim x As Integer = OwnBitmap.Width - 6 * 110
        MoveId = Button("Move", x, 6, 105)
        AttackId = Button("Attack", x + 110, 6, 105, False, "Attack the selected hex.")
        TransferId = Button("Transfer", x + 220, 6, 105)
        StrategicId = Button("Strategic", x + 330, 6, 105)
        BuildId = Button("Build", x + 440, 6, 105)
        CancelId = Button("Cancel", x + 550, 6, 105)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        Dim unr As Integer = OwnUnit(game.EditObj.UnitSelected)
        If id = CancelId Then
            game.EditObj.OrderType = 0
            game.EditObj.OrderUnit = -1
            game.EditObj.OrderTarget = -1
            game.EditObj.TempCoordList = New CoordList
            BackToExtra(r)
        ElseIf id = AttackId Then
            ' As on the right side bar: the attack popup picks the attackers; PopUpRefresh starts
            ' the battle on the map's timer when any were picked.
            game.EditObj.TempUnitList = New UnitList
            game.EditObj.OrderType = 2
            game.EditObj.OrderX = game.SelectX : game.EditObj.OrderY = game.SelectY : game.EditObj.OrderMap = game.EditObj.MapSelected
            game.EditObj.TargetX = game.SelectX : game.EditObj.TargetY = game.SelectY : game.EditObj.TargetMap = game.EditObj.MapSelected
            game.EditObj.PopupValue = 22
            game.EditObj.MyDelegate = AddressOf PopUpRefresh
            r.AddCommand(5, 10)
        ElseIf id = BuildId Then
            r.AddCommand(1, 5)
            r.AddCommand(2, 48)
        ElseIf unr = -1 Then
            Msg = "Select one of your own units first."
        ElseIf id = MoveId Then
            game.EditObj.OrderType = 1
            game.EditObj.OrderUnit = unr
            game.EditObj.TempCoordList = game.HandyFunctionsObj.MakeMovePrediction(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True)
        ElseIf id = TransferId Or id = StrategicId Then
            game.EditObj.OrderType = If(id = TransferId, 9, 18)
            game.EditObj.OrderUnit = unr
            game.EditObj.OrderTarget = -1
            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1
            r.AddCommand(1, 5)
            r.AddCommand(2, If(id = TransferId, 30, 35))
        End If
        r.AddCommand(4, 12)
        r.AddCommand(4, 29)
    End Sub

    ''' <summary>Run when the attack popup closes: with attackers picked the battle starts in a second.</summary>
    Sub PopUpRefresh()
        If game.EditObj.OrderType = 2 And game.EditObj.TempUnitList.counter > -1 Then
            game.EditObj.BattleTimerActive = True
            game.EditObj.battleTimerInterceptFire = False
            game.EditObj.BattleAnimNr = 0
            game.EditObj.BattleTimer = DateTime.Now.AddMilliseconds(1000)
        Else
            game.EditObj.OrderType = 0
        End If
    End Sub
End Class
