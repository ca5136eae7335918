''' <summary>
''' The research window (1024 x 768, on the SF screen when OrderType is 23, or in the play
''' screen's centre by command 37/38): the fields the regime can research now (prerequisites
''' known) with their cost for its people, and ProcessingClass.BuyResearch to buy the chosen one.
''' Leaving goes back to a freshly built play screen.
''' </summary>
Public Class OldResearchWindowClass
    Inherits PlayPanelClass
    Dim Research As Integer = -1
    Dim ListId, KnownId, BuyId, CloseId As Integer

    ''' <summary>tRoom is given when the window opens in a campaign room (Data.CampaignRoom); it shows the same.</summary>
    Public Sub New(ByRef tGame As GameClass, Optional ByVal tRoom As Integer = -1)
        MyBase.New(tGame, 1024, 768)
        DoRefresh()
    End Sub

    Function Known(ByVal res As Integer) As Boolean
        Return res > -1 AndAlso game.Data.RegimeObj(game.Data.Turn).ResField(res)
    End Function

    Function Cost(ByVal res As Integer) As Integer
        Return Int(game.Data.ResearchObj(res).PointCost(game.Data.PeopleObj(game.Data.RegimeObj(game.Data.Turn).People).PeopleGroup) * game.Data.ResCostMod)
    End Function

    Public Overrides Sub DoRefresh()
        Dim g As Graphics = Clear()
        Dim reg As RegimeClass = game.Data.RegimeObj(game.Data.Turn)
        Text(g, "Research of " & reg.Name & "   PP: " & reg.ResPts.ToString, 20, 12, game.BradatroFont2)
        If Research > -1 Then g.DrawString(game.Data.ResearchObj(Research).Text & "", game.BradatroFont5, Brushes.WhiteSmoke, New RectangleF(20, 560, 980, 150))
        Text(g, Msg, 20, 730, game.BradatroFont4)
        g.Dispose()
        Dim avail As New ListClass
        Dim done As New ListClass
        For i As Integer = 0 To game.Data.ResearchCounter
            Dim rs As ResearchClass = game.Data.ResearchObj(i)
            If Known(i) Then
                done.add(rs.Name, i)
            ElseIf (rs.PreReq = -1 Or Known(rs.PreReq)) And (rs.PreReq2 = -1 Or Known(rs.PreReq2)) Then
                avail.add(rs.Name, i, Cost(i).ToString & If(rs.CostType = -1, " PP", " " & game.Data.RegimeSlotName(Math.Max(0, rs.CostType))))
            End If
        Next
        ListId = List(avail, 28, 20, 50, 480, Research, "Can be researched (cost)", 0, 140)
        KnownId = List(done, 28, 520, 50, 480, -1, "Known")
        BuyId = Button("Research", 20, 720 - 40, 200)
        CloseId = Button("Close", 894, 720, 110)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        If id = CloseId Then
            game.EditObj.OrderType = 0
            r.AddCommand(3, 3)
        ElseIf (id = ListId Or id = KnownId) And data > -1 Then
            Research = data
        ElseIf id = BuyId Then
            If Research = -1 OrElse Known(Research) Then
                Msg = "Pick a field to research."
            Else
                Dim res As OrderResult = game.ProcessingObj.BuyResearch(game.Data.RegimeObj(game.Data.Turn).People, game.Data.Turn, Research)
                Msg = If(res.OK, game.Data.ResearchObj(Research).Name & " researched.", res.ErrorString)
                If res.OK Then Research = -1
            End If
        End If
    End Sub
End Class
