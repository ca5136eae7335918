''' <summary>
''' The default bottom panel of the old-style play screen (refresh 20): the buttons that put
''' another panel in the bottom slot (production, research, diplomacy, officers, new units,
''' upgrades, air supply, troop design, preferences). Orders that work on the map are set here
''' as they are on the map window (OrderType 6 production, 40 air supply, 45 officers). Research
''' (or the R key, command 38) fills the screen's centre in place of the map and side panels; the
''' research screen (15), model designer (screen 8, OrderType 47) and troop types (screen 8) are
''' screens of their own; Big map swaps the map for the big minimap (53) and back.
''' </summary>
Public Class PlayExtraWindowClass
    Inherits PlayPanelClass
    Shared ReadOnly Names() As String = {"Production", "Research", "Diplomacy", "Officers", "New unit", "New formation", "Upgrade troops", "Air supply", "Troop design", "Preferences", "Research screen", "Model designer", "Troop types", "Big map"}
    ''' <summary>The panel (PlayScreenClass add command) each button opens; 37 is research; 15, 47 and 8 open a screen, 53 is the big map.</summary>
    Shared ReadOnly Panels() As Integer = {25, 37, 39, 61, 28, 59, 63, 51, 65, 45, 15, 47, 8, 53}
    Dim Ids(13) As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, tGame.ScreenWidth, 210, tBack, bx, by)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        Dim g As Graphics = Clear()
        Text(g, Msg, 20, 150, game.BradatroFont4)
        g.Dispose()
        Dim x0 As Integer = (OwnBitmap.Width - 5 * 190) \ 2
        For i As Integer = 0 To 13
            Ids(i) = Button(Names(i), x0 + (i Mod 5) * 190, 20 + (i \ 5) * 40, 180)
        Next
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        Dim nr As Integer = Array.IndexOf(Ids, id)
        Dim unr As Integer = OwnUnit(game.EditObj.UnitSelected)
        Select Case Panels(nr)
            Case 37
                ResearchInCentre(r)
            Case 15, 47, 8
                game.EditObj.OrderType = If(Panels(nr) = 47, 47, 0)
                r.AddCommand(3, If(Panels(nr) = 15, 15, 8))
                Exit Sub
            Case 53
                r.AddCommand(1, 3)
                If IsNothing(game.FormRef) OrElse IsNothing(game.FormRef.Screeny.GetWindow(GetType(BigMiniMapWindowClass))) Then
                    r.AddCommand(1, 2)
                    r.AddCommand(2, 53)
                Else
                    r.AddCommand(2, 12)
                    r.AddCommand(2, 18)
                End If
                Exit Sub
            Case 25
                game.EditObj.OrderType = 6
                Dim loc As Integer = SelectedLoc()
                game.EditObj.OrderLoc = -1
                If loc > -1 Then If game.HandyFunctionsObj.CanLocProduce(loc, game.Data.Turn) Then game.EditObj.OrderLoc = loc
            Case 61
                game.EditObj.OrderType = 45
                game.EditObj.OrderUnit = -1
                If unr > -1 Then If game.Data.UnitObj(unr).IsHQ Then game.EditObj.OrderUnit = unr
            Case 51
                If unr = -1 Then
                    Msg = "Select the unit that sends the supply first."
                    Exit Sub
                End If
                game.EditObj.OrderType = 40
                game.EditObj.OrderUnit = unr
        End Select
        r.AddCommand(1, 5)
        r.AddCommand(2, Panels(nr))
        r.AddCommand(4, 44)
    End Sub

    ''' <summary>The research panel takes the screen's centre, so the map and side panels go; its Close rebuilds the screen.</summary>
    Sub ResearchInCentre(ByVal r As WindowReturnClass)
        r.AddCommand(1, 3)
        r.AddCommand(1, 2)
    End Sub

    ''' <summary>R opens the research panel (command 38).</summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim r As New WindowReturnClass
        If nr <> Keys.R Then Return r
        ResearchInCentre(r)
        r.AddCommand(1, 5)
        r.AddCommand(2, 38)
        r.SetFlag(True)
        Return r
    End Function
End Class
