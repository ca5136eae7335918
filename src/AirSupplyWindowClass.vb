''' <summary>
''' The air supply panel (bottom slot, OrderType 40): supply points of EditObj.OrderUnit flown to
''' the unit selected on the map, a supply transfer (DoTransfer with SF -2) in the air theater.
''' </summary>
Public Class AirSupplyWindowClass
    Inherits PlayPanelClass
    Shared ReadOnly Amounts() As Integer = {10, 50, 100}
    Dim Ids(2) As Integer
    Dim CloseId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, tBack, bx, by)
        DoRefresh()
    End Sub

    ''' <summary>The unit selected on the map, when it is another own unit than the sender.</summary>
    Function Target() As Integer
        Dim t As Integer = OwnUnit(game.EditObj.UnitSelected)
        If t = game.EditObj.OrderUnit Then Return -1
        Return t
    End Function

    Public Overrides Sub DoRefresh()
        Dim g As Graphics = Clear()
        Dim unr As Integer = OwnUnit(game.EditObj.OrderUnit)
        If unr > -1 Then Text(g, "Air supply from " & UnitName(unr) & " (supply " & game.Data.UnitObj(unr).Supply.ToString & ", air capacity " & game.Data.UnitObj(unr).AirCap.ToString & ")", 8, 6, game.BradatroFont4)
        Dim t As Integer = Target()
        Text(g, If(t = -1, "Click the unit to supply on the map.", "To " & UnitName(t) & " (supply " & game.Data.UnitObj(Math.Max(0, t)).Supply.ToString & ")"), 8, 30)
        Text(g, Msg, 8, 182)
        g.Dispose()
        For i As Integer = 0 To 2
            Ids(i) = Button("Send " & Amounts(i).ToString, 8 + i * 160, 60, 150)
        Next
        CloseId = Button("Close", 905, 165, 110)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim r As New WindowReturnClass
        Dim data As Integer
        Dim id As Integer = PartAt(x, y, b, data)
        If id = 0 Then Return r
        Dim unr As Integer = OwnUnit(game.EditObj.OrderUnit)
        Dim nr As Integer = Array.IndexOf(Ids, id)
        Msg = ""
        If id = CloseId Then
            game.EditObj.OrderType = 0
            BackToExtra(r)
            r.AddCommand(4, 44)
        ElseIf nr > -1 Then
            If unr = -1 Or Target() = -1 Then
                Msg = "Click the unit to supply on the map."
            ElseIf game.Data.UnitObj(unr).Supply < Amounts(nr) Then
                Msg = "Not enough supply."
            Else
                game.ProcessingObj.DoTransfer(unr, Target(), 2, -2, Amounts(nr))
                Msg = Amounts(nr).ToString & " supply sent."
                RefreshPlay(r)
            End If
        End If
        DoRefresh()
        r.SetFlag(True)
        Return r
    End Function
End Class
