''' <summary>
''' The production flap: in the map slot, the whole width, every producing location of the regime
''' whose turn it is with what its four slots make. A click picks the location for the production
''' panel below (EditObj.OrderLoc, refresh 25). Refresh 52.
''' </summary>
Public Class ProdFlapWindowClass
    Inherits PlayPanelClass
    Dim ListId As Integer
    Dim ListTop As Integer

    ''' <summary>
    ''' ScreenWidth x ScreenHeight - tMinHeight over the part of tBack at bx, by. tList1 is the first
    ''' row shown (-1 the top); the flap has one list, so tList2 and tList3 go unused.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tMinHeight As Integer, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer, ByVal tList1 As Integer, ByVal tList2 As Integer, ByVal tList3 As Integer)
        MyBase.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight - tMinHeight, tBack, bx, by)
        ListTop = Math.Max(0, tList1)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        If ListId > 0 Then ListTop = TopOf(ListId)
        Dim g As Graphics = Clear()
        g.Dispose()
        Dim locs As New ListClass
        For l As Integer = 0 To game.Data.LocCounter
            If game.HandyFunctionsObj.CanLocProduce(l, game.Data.Turn) Then
                Dim s As String = ""
                For i As Integer = 0 To 3
                    Dim it As Integer = game.Data.LocObj(l).Production(i)
                    If it > -1 Then s = s & "   " & game.Data.ItemTypeObj(it).Name & " " & game.Data.LocObj(l).ProdPercent(i).ToString & "%"
                Next
                locs.add(game.Data.LocObj(l).Name & " (" & game.Data.LocTypeObj(game.Data.LocObj(l).Type).Name & "):" & s, l)
            End If
        Next
        ListId = List(locs, Math.Max(1, (OwnBitmap.Height - 20) \ 16 - 3), 10, 10, OwnBitmap.Width - 20, game.EditObj.OrderLoc, "Production", ListTop)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        If id = ListId And data > -1 Then
            game.EditObj.OrderLoc = data
            game.SelectX = game.Data.LocObj(data).X
            game.SelectY = game.Data.LocObj(data).Y
            r.AddCommand(4, 25)
        End If
    End Sub
End Class
