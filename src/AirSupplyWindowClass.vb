''' <summary>
''' The air supply panel (bottom slot, OrderType 40): supply points of EditObj.OrderUnit flown to
''' the unit selected on the map, a supply transfer (DoTransfer with SF -2) in the air theater
''' that uses the sender's air capacity.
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

    ''' <summary>The air capacity DoTransfer takes for flying amount supply from unr to the target: the air trace's distance x amount x RuleVar(33).</summary>
    Function FlightCost(ByVal unr As Integer, ByVal amount As Integer) As Integer
        Dim u As UnitClass = game.Data.UnitObj(unr), t As UnitClass = game.Data.UnitObj(Target())
        game.HandyFunctionsObj.MakeMovePrediction2(u.Regime, game.Data.RuleVar(2), 0, game.Data.RuleVar(78), u.X, u.Y, u.Map, True, True, False, True)
        Return CInt(Int(game.EditObj.TempValue(t.Map).Value(t.X, t.Y) * amount * game.Data.RuleVar(33)))
    End Function

    Public Overrides Sub DoRefresh()
        Dim unr As Integer = OwnUnit(game.EditObj.OrderUnit)
        Dim t As Integer = Target()
        CloseId = Frame(If(unr = -1, "", "Air supply from " & UnitName(unr) & " (supply " & game.Data.UnitObj(unr).Supply.ToString & ", air capacity " & game.Data.UnitObj(unr).AirCap.ToString & ")"), If(t = -1, "Click the unit to supply on the map.", "To " & UnitName(t) & " (supply " & game.Data.UnitObj(Math.Max(0, t)).Supply.ToString & ")"))
        For i As Integer = 0 To 2
            Ids(i) = Button("Send " & Amounts(i).ToString, 8 + i * 160, 60, 150)
        Next
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        Dim unr As Integer = OwnUnit(game.EditObj.OrderUnit)
        Dim nr As Integer = Array.IndexOf(Ids, id)
        If id = CloseId Then
            BackToExtra(r, True)
        ElseIf nr > -1 Then
            If unr = -1 Or Target() = -1 Then
                Msg = "Click the unit to supply on the map."
            ElseIf game.Data.UnitObj(unr).Supply < Amounts(nr) Then
                Msg = "Not enough supply."
            ElseIf game.Data.UnitObj(unr).AirCap <= 0 OrElse FlightCost(unr, Amounts(nr)) > game.Data.UnitObj(unr).AirCap Then
                Msg = "No air capacity left."
            Else
                game.ProcessingObj.DoTransfer(unr, Target(), 2, -2, Amounts(nr), , , unr)
                Msg = Amounts(nr).ToString & " supply sent."
                RefreshPlay(r)
            End If
        End If
    End Sub
End Class
