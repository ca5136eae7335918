''' <summary>
''' The production panel (bottom slot, refresh 25) for location EditObj.OrderLoc, which a click on
''' the map picks while OrderType is 6. Each of the location's four slots takes an item the
''' location can produce (HandyFunctions.CanProduceItem) and a share of its production points;
''' the turn's LocationProduction turns them out. The flap button shows every location's
''' production in the map slot (ProdFlapWindowClass) by rebuilding the screen with ProdFlap set.
''' </summary>
Public Class ProdWindowClass
    Inherits PlayPanelClass
    ''' <summary>Selected slot (0-3), selected item and the item list's first row.</summary>
    Dim Slot, Item, ItemTop As Integer
    Dim SlotIds(3) As Integer
    Dim ItemListId, MinusId, PlusId, ClearId, FlapId, CloseId As Integer

    ''' <summary>tList1-3 are Slot, Item and ItemTop as the panel last had them; -1 starts fresh.</summary>
    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer, ByVal tList1 As Integer, ByVal tList2 As Integer, ByVal tList3 As Integer)
        MyBase.New(tGame, 1024, 200, tBack, bx, by)
        Slot = Math.Max(0, tList1)
        Item = tList2
        ItemTop = Math.Max(0, tList3)
        DoRefresh()
    End Sub

    Function Loc() As Integer
        Dim l As Integer = game.EditObj.OrderLoc
        If l < 0 Or l > game.Data.LocCounter Then Return -1
        If Not game.HandyFunctionsObj.CanLocProduce(l, game.Data.Turn) Then Return -1
        Return l
    End Function

    Public Overrides Sub DoRefresh()
        If ItemListId > 0 Then ItemTop = TopOf(ItemListId)
        ItemListId = 0
        Dim l As Integer = Loc()
        If l = -1 Then
            CloseId = Frame("Click one of your producing locations on the map.")
            Exit Sub
        End If
        Dim lo As LocationClass = game.Data.LocObj(l)
        CloseId = Frame(lo.Name & " (" & game.Data.LocTypeObj(lo.Type).Name & "): " & game.Data.LocTypeObj(lo.Type).MaxProd.ToString & " production points")
        Dim items As New ListClass
        For i As Integer = 0 To game.Data.ItemTypeCounter
            If game.HandyFunctionsObj.CanProduceItem(l, game.Data.Turn, i).result Then items.add(game.Data.ItemTypeObj(i).Name, i, game.Data.ItemTypeObj(i).ProdWeight.ToString)
        Next
        For i As Integer = 0 To 3
            Dim it As Integer = game.Data.LocObj(l).Production(i)
            Dim s As String = (i + 1).ToString & ". " & If(it > -1, game.Data.ItemTypeObj(it).Name & "  " & game.Data.LocObj(l).ProdPercent(i).ToString & "%  (" & game.HandyFunctionsObj.GetEstimatedProduction(i, l, True, False, False).ToString & ")", "(empty)")
            SlotIds(i) = Button(s, 8, 30 + i * 38, 330, i = Slot)
        Next
        MinusId = Button("-10%", 345, 30, 80)
        PlusId = Button("+10%", 345, 68, 80)
        ClearId = Button("Clear slot", 345, 106, 80)
        FlapId = Button("All locations", 345, 144, 80, game.EditObj.ProdFlap)
        ItemListId = List(items, 9, 435, 4, 460, Item, "Items (weight)", ItemTop, 80)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        If id = CloseId Then
            If game.EditObj.ProdFlap Then
                game.EditObj.OrderType = 0
                game.EditObj.ProdFlap = False
                r.AddCommand(3, 3)
            Else
                BackToExtra(r, True)
            End If
            Exit Sub
        End If
        Dim l As Integer = Loc()
        If l = -1 Then Exit Sub
        Dim lo As LocationClass = game.Data.LocObj(l)
        If id = FlapId Then
            ' The screen is rebuilt with the flap (CameFrom 25), this panel keeping its lists.
            game.EditObj.ProdFlap = Not game.EditObj.ProdFlap
            game.EditObj.TempProdList1 = Slot
            game.EditObj.TempProdList2 = Item
            game.EditObj.TempProdList3 = TopOf(ItemListId)
            game.EditObj.OrderX = lo.X
            game.EditObj.OrderY = lo.Y
            game.EditObj.CameFrom = 25
            r.AddCommand(3, 3)
            Exit Sub
        ElseIf Array.IndexOf(SlotIds, id) > -1 Then
            Slot = Array.IndexOf(SlotIds, id)
        ElseIf id = ItemListId And data > -1 Then
            Item = data
            If lo.Production(Slot) <> Item Then
                lo.Production(Slot) = Item
                lo.ProdPointRemainder(Slot) = 0
                ' A slot that had no share gets what the other slots leave.
                If lo.ProdPercent(Slot) = 0 Then lo.ProdPercent(Slot) = 100 - PercentUsed(lo)
            End If
        ElseIf id = PlusId Then
            lo.ProdPercent(Slot) += Math.Min(10, 100 - PercentUsed(lo))
        ElseIf id = MinusId Then
            lo.ProdPercent(Slot) = Math.Max(0, lo.ProdPercent(Slot) - 10)
        ElseIf id = ClearId Then
            lo.Production(Slot) = -1
            lo.ProdPercent(Slot) = 0
            lo.ProdPointRemainder(Slot) = 0
        End If
        r.AddCommand(4, 52)
    End Sub

    ''' <summary>The share of the location's points its four slots take together.</summary>
    Shared Function PercentUsed(ByVal lo As LocationClass) As Integer
        Return lo.ProdPercent(0) + lo.ProdPercent(1) + lo.ProdPercent(2) + lo.ProdPercent(3)
    End Function
End Class
