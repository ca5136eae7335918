''' <summary>
''' The transfer panel (bottom slot, refresh 30, OrderType 9): troops of EditObj.OrderUnit go to
''' EditObj.OrderTarget, the receiving unit picked in the list here or by a right click on the
''' map, through ProcessingClass.DoTransfer in the troops' own theater.
''' </summary>
Public Class TransferWindowClass
    Inherits PlayPanelClass
    ''' <summary>
    ''' SF is an index into Data.SFObj for the troops picked in the list, or -1 for none. It is kept
    ''' across refreshes so the list stays on the same row, and it is cleared after Transfer all.
    ''' </summary>
    Dim SF As Integer = -1
    ''' <summary>
    ''' These ids are set afresh on each DoRefresh from what Frame, List and Button return, and
    ''' Clicked compares the clicked id against them.
    ''' </summary>
    Dim SFListId, TargetListId, OneId, AllId, CloseId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, tBack, bx, by)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        ' When unr is -1, both lists are left empty, so the panel shows no troops and no targets.
        Dim unr As Integer = OwnUnit(game.EditObj.OrderUnit)
        CloseId = Frame("Transfer from " & UnitName(unr) & " to " & UnitName(game.EditObj.OrderTarget))
        Dim sfs As New ListClass
        Dim targets As New ListClass
        If unr > -1 Then
            ' SFCount is the last index, so the loop runs inclusively. Each row carries the SF
            ' index as its data and the quantity as its extra text.
            For i As Integer = 0 To game.Data.UnitObj(unr).SFCount
                Dim s As Integer = game.Data.UnitObj(unr).SFList(i)
                sfs.add(game.Data.SFTypeObj(game.Data.SFObj(s).Type).Name, s, game.Data.SFObj(s).Qty.ToString)
            Next
            For u As Integer = 0 To game.Data.UnitCounter
                ' A receiver must be a different unit that OwnUnit accepts, that stands on the map
                ' itself (X above -1, so carried units drop out), and that has PreDef -1.
                If u <> unr And OwnUnit(u) > -1 AndAlso game.Data.UnitObj(u).X > -1 And game.Data.UnitObj(u).PreDef = -1 Then targets.add(game.Data.UnitObj(u).Name, u)
            Next
        End If
        SFListId = List(sfs, 7, 8, 30, 350, SF, "Troops", 0, 60)
        TargetListId = List(targets, 7, 370, 30, 350, game.EditObj.OrderTarget, "To")
        OneId = Button("Transfer 1", 740, 30, 140)
        AllId = Button("Transfer all", 740, 70, 140)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        Dim unr As Integer = OwnUnit(game.EditObj.OrderUnit)
        If id = CloseId Then
            BackToExtra(r, True)
        ElseIf id = SFListId And data > -1 Then
            SF = data
        ElseIf id = TargetListId And data > -1 Then
            game.EditObj.OrderTarget = data
        ElseIf id = OneId Or id = AllId Then
            Dim tar As Integer = OwnUnit(game.EditObj.OrderTarget)
            If unr = -1 Or tar = -1 Or tar = unr Or SF = -1 Then
                Msg = "Pick the troops and the receiving unit."
            Else
                ' Transfer all moves the whole Qty (for example, all 12 of a 12-strong SF), while
                ' Transfer 1 moves 1.
                Dim qty As Integer = If(id = AllId, game.Data.SFObj(SF).Qty, 1)
                game.ProcessingObj.DoTransfer(unr, tar, game.Data.SFTypeObj(game.Data.SFObj(SF).Type).Theater, SF, qty)
                Msg = qty.ToString & " transferred to " & UnitName(tar) & "."
                ' After Transfer all, the pick is dropped, so the next transfer needs a fresh
                ' choice of troops.
                If id = AllId Then SF = -1
                RefreshPlay(r)
            End If
        End If
    End Sub
End Class
