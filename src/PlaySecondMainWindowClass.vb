''' <summary>
''' The second side panel (left, Layout 1): the selected own unit's troops one by one, with
''' readiness, experience and action points.
''' </summary>
Public Class PlaySecondMainWindowClass
    Inherits PlayPanelClass

    ''' <summary>tView 0 shows the selected unit's troops (the panel's only view).</summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tView As Integer)
        MyBase.New(tGame, 220, tGame.ScreenHeight - 305)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        Dim g As Graphics = Clear()
        Dim unr As Integer = OwnUnit(game.EditObj.UnitSelected)
        If unr > -1 Then
            Dim u As UnitClass = game.Data.UnitObj(unr)
            Text(g, u.Name, 8, 6, game.BradatroFont4)
            For i As Integer = 0 To u.SFCount
                Dim sf As SFClass = game.Data.SFObj(u.SFList(i))
                Dim y As Integer = 30 + i * 40
                If y > OwnBitmap.Height - 40 Then Exit For
                Text(g, sf.Qty.ToString & " x " & game.Data.SFTypeObj(sf.Type).Name, 8, y)
                Text(g, "Rdn " & sf.Rdn.ToString & "  Xp " & sf.Xp.ToString & "  AP " & sf.Ap.ToString, 16, y + 16)
            Next
        End If
        g.Dispose()
    End Sub
End Class
