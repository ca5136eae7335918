''' <summary>
''' The diplomacy panel (bottom slot, refresh 39): the other regimes with their relation (RegimeRel
''' 0 war, 1 peace, 2 alliance) and pending offers. War is declared at once (DeclareWar); peace or
''' an alliance is offered (RegimeOffer 1 or 2) and concluded (MakePeace, MakeAlliance) when the
''' other regime has offered the same. Regimes with DipBlock set take no part. Message opens Form2
''' (type 7) to write the chosen regime a message for its next login.
''' </summary>
Public Class DipWindowClass
    Inherits PlayPanelClass
    Shared ReadOnly Relations() As String = {"War", "Peace", "Alliance"}
    Dim Regime As Integer = -1
    Dim ListId, WarId, PeaceId, AllianceId, MessageId, CloseId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, tBack, bx, by)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        CloseId = Frame("Diplomacy of " & game.Data.RegimeObj(game.Data.Turn).Name)
        Dim regs As New ListClass
        Dim own As RegimeClass = game.Data.RegimeObj(game.Data.Turn)
        For r As Integer = 0 To game.Data.RegimeCounter
            If r <> game.Data.Turn Then
                Dim offer As Integer = game.Data.RegimeObj(r).RegimeOffer(game.Data.Turn)
                regs.add(game.Data.RegimeObj(r).Name, r, Relations(Math.Max(0, Math.Min(2, own.RegimeRel(r)))), If(offer > 0, "offers " & Relations(Math.Min(2, offer)), ""))
            End If
        Next
        ListId = List(regs, 7, 8, 30, 600, Regime, "Regimes", 0, 300)
        WarId = Button("Declare war", 630, 30, 170)
        PeaceId = Button("Offer peace", 630, 68, 170)
        AllianceId = Button("Offer alliance", 630, 106, 170)
        MessageId = Button("Message", 820, 30, 170)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        Dim turn As Integer = game.Data.Turn
        If id = CloseId Then
            BackToExtra(r)
        ElseIf id = ListId And data > -1 Then
            Regime = data
        ElseIf id = MessageId Then
            If Regime = -1 Then
                Msg = "Pick a regime."
            Else
                EditText(7, Regime)
            End If
        ElseIf id = WarId Or id = PeaceId Or id = AllianceId Then
            If Regime = -1 Then
                Msg = "Pick a regime."
            ElseIf game.Data.RegimeObj(turn).DipBlock Or game.Data.RegimeObj(Regime).DipBlock Then
                Msg = "No diplomacy is possible with " & game.Data.RegimeObj(Regime).Name & "."
            ElseIf id = WarId Then
                Msg = game.ProcessingObj.DeclareWar(turn, Regime, False, False, True).ErrorString
            Else
                Dim rel As Integer = If(id = PeaceId, 1, 2)
                If game.Data.RegimeObj(turn).RegimeRel(Regime) = rel Then
                    Msg = "Already " & Relations(rel).ToLower & "."
                ElseIf game.Data.RegimeObj(Regime).RegimeOffer(turn) = rel Then
                    If rel = 1 Then game.ProcessingObj.MakePeace(turn, Regime) Else game.ProcessingObj.MakeAlliance(turn, Regime)
                Else
                    game.Data.RegimeObj(turn).RegimeOffer(Regime) = rel
                    Msg = Relations(rel) & " offered to " & game.Data.RegimeObj(Regime).Name & "."
                End If
            End If
            r.AddCommand(4, 66)
            r.AddCommand(4, 12)
        End If
    End Sub
End Class
