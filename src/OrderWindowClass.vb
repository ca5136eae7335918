''' <summary>
''' The order bar of the old-style play screen (refresh 44): the order being given and buttons
''' for the selected unit's orders. Move and attack are finished on the map (MapWindowClass);
''' transfer, strategic transfer and build open their panel in the bottom slot. Cancel ends any
''' order. Unit shows the unit orders: HQ, load, attach (click the HQ or carrier on the map),
''' unload and paradrop (click the hex) wait for OK; detach, repair and disband act at once.
''' </summary>
Public Class OrderWindowClass
    Inherits PlayPanelClass
    Dim MoveId, AttackId, TransferId, StrategicId, BuildId, CancelId, UnitId, OkId As Integer
    ''' <summary>The unit orders: OrderType 3 HQ, 4 load, 5 unload, 20 paradrop, 21 attach (as the map window knows them); below 0 they act at once.</summary>
    Shared ReadOnly UnitOrderNames() As String = {"HQ", "Load", "Unload", "Paradrop", "Attach", "Detach", "Repair", "Disband"}
    ''' <summary>
    ''' Index i lines up with UnitOrderNames(i) and UnitIds(i). Clicked splits orders by sign: a
    ''' positive value becomes the waiting OrderType, while -1 detach, -2 repair and -3 disband act
    ''' at once.
    ''' </summary>
    Shared ReadOnly UnitOrders() As Integer = {3, 4, 5, 20, 21, -1, -2, -3}
    ''' <summary>
    ''' Eight slots filled only when the unit page is drawn. Clicked maps a clicked id back to its
    ''' order index with Array.IndexOf.
    ''' </summary>
    Dim UnitIds(7) As Integer
    ''' <summary>
    ''' Toggled by the Unit button, which becomes Back on the unit page. Choosing a waiting order
    ''' clears it.
    ''' </summary>
    Dim UnitPage As Boolean

    Public Sub New(ByRef tGame As GameClass)
        ' The bar spans the screen width and is 40 pixels high.
        MyBase.New(tGame, tGame.ScreenWidth, 40)
        DoRefresh()
    End Sub

    Function OrderName() As String
        ' An OrderType without a case falls through to the generic text, so OrderType 30 shows
        ' "Order 30".
        Select Case game.EditObj.OrderType
            Case 0 : Return "Select a hex or unit."
            Case 1 : Return "Move " & UnitName(game.EditObj.OrderUnit) & ": click the hex to move to."
            Case 2 : Return "Attack."
            Case 6 : Return "Production: click a location."
            Case 9 : Return "Transfer from " & UnitName(game.EditObj.OrderUnit) & ": right-click the receiving unit."
            Case 18, 49 : Return "Strategic transfer of " & UnitName(game.EditObj.OrderUnit) & "."
            Case 40 : Return "Air supply: click the unit to supply."
            Case 45 : Return "Officers: click an HQ."
            Case 3 : Return "New HQ for " & UnitName(game.EditObj.OrderUnit) & ": click the HQ, then OK."
            Case 4 : Return "Load " & UnitName(game.EditObj.OrderUnit) & ": click the carrier in its hex, then OK."
            Case 5 : Return "Unload " & UnitName(game.EditObj.OrderUnit) & ": click a hex next to the carrier, then OK."
            Case 20 : Return "Paradrop " & UnitName(game.EditObj.OrderUnit) & ": click the hex, then OK."
            Case 21 : Return "Attach " & UnitName(game.EditObj.OrderUnit) & ": click the transport, then OK."
        End Select
        Return "Order " & game.EditObj.OrderType.ToString
    End Function

    Public Overrides Sub DoRefresh()
        ' The Graphics is disposed before any Button call, so the buttons are added after the text
        ' is drawn.
        Dim g As Graphics = Clear()
        ' An answer to a click stays until the next click on the bar; then the order shows again.
        Text(g, If(Msg = "", OrderName(), Msg), 8, 12, game.BradatroFont4)
        g.Dispose()
        ' While a unit order waits for OK, only OK and Cancel show. This test comes before the
        ' UnitPage test, so it wins even if the page flag is still set.
        If Array.IndexOf(UnitOrders, game.EditObj.OrderType) > -1 Then
            OkId = Button("OK", OwnBitmap.Width - 220, 6, 105)
            CancelId = Button("Cancel", OwnBitmap.Width - 110, 6, 105)
            Exit Sub
        End If
        If UnitPage Then
            For i As Integer = 0 To 7
                ' Button i sits at width - (9 - i) * 100, so HQ is 900 px from the right edge and
                ' Disband 200. Back fills the last 100 px and reuses UnitId, so the same id
                ' toggles the page.
                UnitIds(i) = Button(UnitOrderNames(i), OwnBitmap.Width - (9 - i) * 100, 6, 95)
            Next
            UnitId = Button("Back", OwnBitmap.Width - 100, 6, 95)
            Exit Sub
        End If
        ' Seven 105-wide buttons on a 110 pitch start 770 px from the right edge. Cancel at x +
        ' 660 ends 5 px short of the edge.
        Dim x As Integer = OwnBitmap.Width - 7 * 110
        MoveId = Button("Move", x, 6, 105)
        AttackId = Button("Attack", x + 110, 6, 105, False, "Attack the selected hex.")
        TransferId = Button("Transfer", x + 220, 6, 105)
        StrategicId = Button("Strategic", x + 330, 6, 105)
        BuildId = Button("Build", x + 440, 6, 105)
        UnitId = Button("Unit", x + 550, 6, 105, False, "HQ, load, unload, paradrop, attach, detach, repair, disband.")
        CancelId = Button("Cancel", x + 660, 6, 105)
    End Sub

    ''' <summary>Carries out the unit order waiting for OK on the unit or hex selected on the map; returns the answer to show.</summary>
    Function CarryOut() As String
        Dim u As Integer = game.EditObj.OrderUnit
        ' t is the unit clicked on the map. Every check below treats -1 as no usable unit.
        Dim t As Integer = OwnUnit(game.EditObj.UnitSelected)
        Dim ux As Integer = game.Data.UnitObj(u).X, uy As Integer = game.Data.UnitObj(u).Y
        ' res stays Nothing for attach, because AttachUnit's result is not kept. An attach that
        ' passes the checks therefore always reports Done.
        Dim res As OrderResult = Nothing
        Select Case game.EditObj.OrderType
            Case 3
                If t = -1 OrElse t = u OrElse Not game.Data.UnitObj(t).IsHQ Then Return "Click one of your HQs."
                res = game.ProcessingObj.SetUnitHq(u, t)
            Case 4, 21
                If t = -1 OrElse t = u OrElse game.Data.UnitObj(t).X <> ux OrElse game.Data.UnitObj(t).Y <> uy Then Return "Click another of your units in the same hex."
                Dim wgt As Integer = game.HandyFunctionsObj.GetUnitWeight(u, False, False)
                ' Loading is refused only when the weight exceeds both carry capacities. Weight 40
                ' with capacities 30 and 50 passes.
                If game.EditObj.OrderType = 4 AndAlso wgt > game.HandyFunctionsObj.GetUnitCarryCap(t, 1, True) AndAlso wgt > game.HandyFunctionsObj.GetUnitCarryCap(t, 2, True) Then Return UnitName(t) & " has no room for " & UnitName(u) & "."
                If game.EditObj.OrderType = 4 Then res = game.ProcessingObj.LoadUnit(u, t) Else game.ProcessingObj.AttachUnit(u, t)
            Case 5
                Dim c As Integer = game.Data.UnitObj(u).OnBoard
                If c = -1 Or game.SelectX < 0 Then Return "Click a hex next to the carrier."
                ' The chosen hex must be the carrier's own hex or a neighbour, at a distance of 0
                ' or 1.
                If game.HandyFunctionsObj.Distance(game.Data.UnitObj(c).X, game.Data.UnitObj(c).Y, game.Data.UnitObj(c).Map, game.SelectX, game.SelectY, game.EditObj.MapSelected, 2) > 1 Then Return "Click a hex next to the carrier."
                res = game.ProcessingObj.unLoadUnit(u, c, game.SelectX, game.SelectY, game.EditObj.MapSelected)
            Case 20
                Dim c As Integer = -1
                ' Each unit is tested, and a later match overwrites c, so the highest-numbered
                ' suitable air unit becomes the carrier.
                For i As Integer = 0 To game.Data.UnitCounter
                    If i <> u And OwnUnit(i) > -1 AndAlso game.Data.UnitObj(i).X = ux And game.Data.UnitObj(i).Y = uy AndAlso game.HandyFunctionsObj.HasUnitAirSF(i) AndAlso game.HandyFunctionsObj.GetUnitWeight(u, False, False) <= game.HandyFunctionsObj.GetUnitCarryCap(i, 2, True) Then c = i
                Next
                If c = -1 Or game.SelectX < 0 Then Return "Paradrop needs an air unit with room for it in the same hex and a hex to drop on."
                game.EditObj.OrderMap = game.EditObj.MapSelected
                res = game.ProcessingObj.paradropUnit(u, c, game.SelectX, game.SelectY, game.EditObj.MapSelected)
        End Select
        ' On any early Return above, or on a processing error with text, OrderType stays set, so
        ' the player can pick another target and press OK again. A failure with an empty
        ' ErrorString still reports Done.
        If Not IsNothing(res) AndAlso Not res.OK AndAlso res.ErrorString <> "" Then Return res.ErrorString
        ' Clearing the order makes the next DoRefresh show the main button row again.
        game.EditObj.OrderType = 0
        Return "Done."
    End Function

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        ' An unr of -1 only blocks the branches after the Build test. OK, Unit, Cancel, Attack and
        ' Build are checked first and work without an own unit.
        Dim unr As Integer = OwnUnit(game.EditObj.UnitSelected)
        Dim nr As Integer = Array.IndexOf(UnitIds, id)
        If id = OkId Then
            ' OK and Unit leave through Exit Sub, so they skip the two commands at the end of the
            ' method.
            Msg = CarryOut()
            RefreshPlay(r)
            Exit Sub
        ElseIf id = UnitId Then
            UnitPage = Not UnitPage
            Exit Sub
        ElseIf id = CancelId Then
            game.EditObj.OrderType = 0
            game.EditObj.OrderUnit = -1
            game.EditObj.OrderTarget = -1
            game.EditObj.TempCoordList = New CoordList
            ' Unlike OK and Unit, Cancel falls through to the closing commands.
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
            ' This is the same pair PlayExtraWindowClass uses to fill the bottom slot: command
            ' 1,5, then 2 with the panel number, here 48.
            r.AddCommand(1, 5)
            r.AddCommand(2, 48)
        ElseIf unr = -1 Then
            Msg = "Select one of your own units first."
        ElseIf id = MoveId Then
            game.EditObj.OrderType = 1
            game.EditObj.OrderUnit = unr
            ' The prediction starts from the unit's current hex and map.
            game.EditObj.TempCoordList = game.HandyFunctionsObj.MakeMovePrediction(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True)
        ElseIf id = TransferId Or id = StrategicId Then
            ' Transfer pairs OrderType 9 with panel 30, and Strategic pairs 18 with panel 35. The
            ' target is reset so no receiver is chosen yet.
            game.EditObj.OrderType = If(id = TransferId, 9, 18)
            game.EditObj.OrderUnit = unr
            game.EditObj.OrderTarget = -1
            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1
            r.AddCommand(1, 5)
            r.AddCommand(2, If(id = TransferId, 30, 35))
        ElseIf nr > -1 AndAlso UnitOrders(nr) > 0 Then
            game.EditObj.OrderType = UnitOrders(nr)
            game.EditObj.OrderUnit = unr
            UnitPage = False
        ElseIf nr > -1 Then
            Dim loc As Integer = -1
            ' loc stays -1 for a unit with X of -1, so the repair test below fails for it.
            If game.Data.UnitObj(unr).X > -1 Then loc = game.Data.MapObj(game.Data.UnitObj(unr).Map).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).Location
            ' Detach needs an attachment. Repair needs the location below its type's structural
            ' points, so 40 of 100 repairs and 100 of 100 does not. Disband always acts and clears
            ' the selection.
            If UnitOrders(nr) = -1 And game.Data.UnitObj(unr).attachedTo > -1 Then
                game.ProcessingObj.DetachUnit(unr, game.Data.UnitObj(unr).attachedTo)
                Msg = "Detached."
            ElseIf UnitOrders(nr) = -2 And loc > -1 AndAlso game.Data.LocObj(loc).StructuralPts < game.Data.LocTypeObj(game.Data.LocObj(loc).Type).StructuralPts Then
                game.ProcessingObj.RepairLocation(unr, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map)
                Msg = "Repaired."
            ElseIf UnitOrders(nr) = -3 Then
                game.ProcessingObj.DoDisbandUnit(unr)
                game.EditObj.UnitSelected = -1
                Msg = "Disbanded."
            Else
                Msg = If(UnitOrders(nr) = -1, "The unit is not attached.", "Nothing here to repair.")
            End If
            RefreshPlay(r)
        End If
        ' Every path that did not exit early ends with these two commands.
        r.AddCommand(4, 12)
        r.AddCommand(4, 29)
    End Sub

    ''' <summary>Run when the attack popup closes: with attackers picked the battle starts in a second.</summary>
    Sub PopUpRefresh()
        ' An empty pick list (counter -1) or a changed OrderType drops the attack by resetting
        ' OrderType to 0.
        If game.EditObj.OrderType = 2 And game.EditObj.TempUnitList.counter > -1 Then
            game.EditObj.BattleTimerActive = True
            game.EditObj.battleTimerInterceptFire = False
            game.EditObj.BattleAnimNr = 0
            ' The battle is due one second from now.
            game.EditObj.BattleTimer = DateTime.Now.AddMilliseconds(1000)
        Else
            game.EditObj.OrderType = 0
        End If
    End Sub
End Class
