''' <summary>
''' The resource bar along the top of the old-style play screen: round, the regime whose turn it
''' is, its political points and the regime slots the scenario shows (RegimeSlotShow), with the
''' End turn button. It is ScreenWidth - 220 wide, plus tExtraWidth when it spans the whole top
''' (PlayScreenClass passes 220 then). Refresh 66.
''' </summary>
Public Class ResourceWindowClass
    Inherits PlayPanelClass
    Dim ExtraWidth As Integer

    Public Sub New(ByRef tGame As GameClass, ByVal tExtraWidth As Integer)
        MyBase.New(tGame, tGame.ScreenWidth - 220 + tExtraWidth, 35)
        ExtraWidth = tExtraWidth
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        Dim g As Graphics = Clear()
        Dim reg As Integer = game.Data.Turn
        Dim s As String = "Round " & game.Data.Round.ToString
        If reg > -1 And reg <= game.Data.RegimeCounter Then
            s = s & "   " & game.Data.RegimeObj(reg).Name & "   PP: " & game.Data.RegimeObj(reg).ResPts.ToString
            For i As Integer = 0 To 499
                If game.Data.RegimeSlotShow(i) Then s = s & "   " & game.Data.RegimeSlotName(i) & ": " & game.Data.RegimeObj(reg).RegimeSlot(i).ToString
            Next
        End If
        Text(g, s, 8, 9, game.BradatroFont4)
        ' Spanning the whole top, the bar also shows the screen's minimize and quit buttons.
        If ExtraWidth > 0 Then CornerButtons(g)
        g.Dispose()
        Button("End turn", OwnBitmap.Width - ExtraWidth - 130, 3, 120, False, "Ends this turn and passes to the next regime.")
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        ' The bar's one part is End turn: the game loop screen ends the turn (Data.InTurn) and starts the next regime's.
        game.EditObj.OrderType = 0
        r.AddCommand(3, 4)
    End Sub
End Class
