''' <summary>
''' The older AI (Data.UseAI = 0) as far as the rest of the game reaches into it: its transport
''' plans (TPlanObj, slots 1..TPlanCount), the land area of each hex (HexSA) and the production
''' choices the event scripts ask for.
''' </summary>
Public Class AIClass
    Public game As GameClass
    Public TPlanCount As Integer = 0
    Public TPlanObj(0) As TPlan
    ''' <summary>SA(x, y): the number (1 and up) of the connected land area of a hex of map 0; 0 for sea.</summary>
    Private SA(,) As Integer

    Public Sub New(ByVal tgame As GameClass)
        game = tgame
    End Sub

    ''' <summary>The land area number of hex x,y of map 0 (0 for sea or off the map).</summary>
    Public Function HexSA(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim m As MapClass = game.Data.MapObj(0)
        If IsNothing(SA) OrElse SA.GetUpperBound(0) <> m.MapWidth OrElse SA.GetUpperBound(1) <> m.MapHeight Then MakeAreas()
        If x < 0 Or y < 0 Or x > SA.GetUpperBound(0) Or y > SA.GetUpperBound(1) Then Return 0
        Return SA(x, y)
    End Function

    ''' <summary>Numbers the connected land areas of map 0 by a flood fill over the hex neighbours.</summary>
    Private Sub MakeAreas()
        Dim m As MapClass = game.Data.MapObj(0)
        ReDim SA(m.MapWidth, m.MapHeight)
        Dim nr As Integer = 0
        Dim todo As New Stack(Of Coordinate)
        For x As Integer = 0 To m.MapWidth
            For y As Integer = 0 To m.MapHeight
                If SA(x, y) = 0 And Not IsSea(x, y) Then
                    nr += 1
                    SA(x, y) = nr
                    Dim c As Coordinate
                    c.x = x : c.y = y
                    todo.Push(c)
                    Do While todo.Count > 0
                        c = todo.Pop()
                        For d As Integer = 1 To 6
                            Dim n As Coordinate = game.HandyFunctionsObj.HexNeighbour(c.x, c.y, 0, d)
                            If n.onmap AndAlso SA(n.x, n.y) = 0 AndAlso Not IsSea(n.x, n.y) Then
                                SA(n.x, n.y) = nr
                                todo.Push(n)
                            End If
                        Next
                    Loop
                End If
            Next
        Next
    End Sub

    Private Function IsSea(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea
    End Function

    Private Function CanProduce(ByVal loc As Integer, ByVal itemtype As Integer) As Boolean
        Return game.HandyFunctionsObj.CanProduceItem(loc, game.Data.Turn, itemtype, -1, False, True).result
    End Function

    ''' <summary>The first item type producing political points that location loc may produce, else -1.</summary>
    Public Function ProdGetPPItem(ByVal loc As Integer) As Integer
        For i As Integer = 0 To game.Data.ItemTypeCounter
            If game.Data.ItemTypeObj(i).IsResPt AndAlso CanProduce(loc, i) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The item type location loc should produce to reinforce unit unr in AI role aigroup: among
    ''' the producible subformation types, the one with the highest AIRoleScore(aigroup), with a
    ''' bonus of half again for types the unit already has. Each score varies by up to
    ''' randomPercent percent. With onlyScored set, types scoring 0 in the role are skipped.
    ''' Returns -1 when nothing fits.
    ''' </summary>
    Public Function FindBestSuitedItemType(ByVal unr As Integer, ByVal aigroup As Integer, ByVal prodPts As Integer, ByVal loc As Integer, ByVal onlyScored As Boolean, ByVal randomPercent As Integer) As Integer
        Dim best As Integer = -1
        Dim bestScore As Single = 0
        For i As Integer = 0 To game.Data.ItemTypeCounter
            Dim sft As Integer = game.Data.ItemTypeObj(i).IsSFType
            If sft > -1 AndAlso CanProduce(loc, i) Then
                Dim score As Single = game.Data.SFTypeObj(sft).AIRoleScore(aigroup)
                If onlyScored And score <= 0 Then Continue For
                For s As Integer = 0 To game.Data.UnitObj(unr).SFCount
                    If game.Data.SFObj(game.Data.UnitObj(unr).SFList(s)).Type = sft Then score = score * 1.5F : Exit For
                Next
                score = score * (1 + (Rnd() * randomPercent) / 100.0F) + 1
                If score > bestScore Then bestScore = score : best = i
            End If
        Next
        Return best
    End Function

    ''' <summary>Stops every production slot of the current regime's locations that it can no longer produce.</summary>
    Public Sub ExecResourceComplient()
        For loc As Integer = 0 To game.Data.LocCounter
            With game.Data.LocObj(loc)
                If game.Data.MapObj(.Map).HexObj(.X, .Y).Regime = game.Data.Turn Then
                    For slot As Integer = 0 To 3
                        If .Production(slot) > -1 AndAlso Not CanProduce(loc, .Production(slot)) Then
                            .Production(slot) = -1
                            .ProdPercent(slot) = 0
                        End If
                    Next
                End If
            End With
        Next
    End Sub

    ''' <summary>Drops the plans and the area map at the end of the AI's turn.</summary>
    Public Sub CloseAI()
        TPlanCount = 0
        ReDim TPlanObj(0)
        SA = Nothing
    End Sub
End Class

''' <summary>A transport plan of the older AI: the HQ it serves, the hex it starts from and its sea target (above 0 when it crosses the sea).</summary>
Public Class TPlan
    Public HQ As Integer = -1
    Public FromArea As Coordinate
    Public SeaTarget As Integer

    Public Sub New()
        FromArea.x = -1
        FromArea.y = -1
    End Sub
End Class
