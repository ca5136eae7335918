''' <summary>
''' The strategic transfer panel (bottom slot, refresh 35, OrderType 18): EditObj.OrderUnit moves
''' to the hex clicked on the map (EditObj.TargetX/Y), carried by the HQ picked here
''' (EditObj.OrderTarget) in the chosen theater, through ProcessingClass.DoStrategicTransfer.
''' </summary>
Public Class StrategicWindowClass
    Inherits PlayPanelClass
    Shared ReadOnly Theaters() As String = {"By land", "By sea", "By air"}
    ''' <summary>
    ''' Theater 0, 1 or 2 indexes Theaters, TheaterIds and Cap's choice of capacity.
    ''' </summary>
    Dim Theater As Integer
    ''' <summary>
    ''' Holds the ids of the three theater buttons made by the latest DoRefresh; Clicked looks up a
    ''' clicked id's position here.
    ''' </summary>
    Dim TheaterIds(2) As Integer
    Dim ListId, GoId, CloseId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, tBack, bx, by)
        DoRefresh()
    End Sub

    ''' <summary>The carrier's capacity left in theater t.</summary>
    Function Cap(ByVal hq As Integer, ByVal t As Integer) As Integer
        Dim u As UnitClass = game.Data.UnitObj(hq)
        ' A t of 0 reads LandCap and 1 reads NavyCap; any other value reads AirCap.
        Return If(t = 0, u.LandCap, If(t = 1, u.NavyCap, u.AirCap))
    End Function

    Public Overrides Sub DoRefresh()
        Dim unr As Integer = OwnUnit(game.EditObj.OrderUnit)
        Dim s As String = "Strategic transfer of " & UnitName(unr)
        ' The hex name is shown only when both TargetX and TargetY are set; -1 means no hex has
        ' been clicked yet.
        If game.EditObj.TargetX > -1 And game.EditObj.TargetY > -1 Then s = s & " to " & game.HandyFunctionsObj.GetHexName(game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.MapSelected, True) Else s = s & ": pick a carrier, then click the hex to go to."
        CloseId = Frame(s)
        Dim hqs As New ListClass
        For u As Integer = 0 To game.Data.UnitCounter
            ' Listed carriers are HQs that OwnUnit accepts and that stand on the map (X > -1).
            ' Their capacity is given for the theater selected at refresh time.
            If OwnUnit(u) > -1 AndAlso game.Data.UnitObj(u).IsHQ And game.Data.UnitObj(u).X > -1 Then hqs.add(game.Data.UnitObj(u).Name, u, Cap(u, Theater).ToString)
        Next
        ListId = List(hqs, 7, 8, 30, 450, game.EditObj.OrderTarget, "Carrier (capacity)", 0, 80)
        For t As Integer = 0 To 2
            TheaterIds(t) = Button(Theaters(t), 480, 30 + t * 38, 140, t = Theater)
        Next
        GoId = Button("Transfer", 640, 30, 150)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        Dim unr As Integer = OwnUnit(game.EditObj.OrderUnit)
        ' The carrier is read again from OrderTarget on every click, so a list pick takes effect
        ' at the next Transfer press.
        Dim hq As Integer = OwnUnit(game.EditObj.OrderTarget)
        If id = CloseId Then
            BackToExtra(r, True)
        ElseIf id = ListId And data > -1 Then
            game.EditObj.OrderTarget = data
        ElseIf Array.IndexOf(TheaterIds, id) > -1 Then
            ' The button's position becomes the theater. For example, the second button gives 1,
            ' so Cap reads NavyCap.
            Theater = Array.IndexOf(TheaterIds, id)
        ElseIf id = GoId Then
            ' Transfer needs an own unit, an own carrier and a clicked hex; if any is missing, a
            ' message is shown instead.
            If unr = -1 Or hq = -1 Or game.EditObj.TargetX < 0 Or game.EditObj.TargetY < 0 Then
                Msg = "Pick a carrier and click the hex to go to."
            ElseIf Cap(hq, Theater) <= 0 Then
                Msg = "The carrier has no capacity left there."
            Else
                game.ProcessingObj.DoStrategicTransfer(hq, unr, Theater, game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.MapSelected)
                ' After the transfer the order ends. The moved unit is selected and the view's
                ' selection moves to the target hex.
                game.EditObj.OrderType = 0
                game.EditObj.UnitSelected = unr
                game.SelectX = game.EditObj.TargetX
                game.SelectY = game.EditObj.TargetY
                ' The target is reset to -1, so a further transfer needs a new hex click.
                game.EditObj.TargetX = -1
                game.EditObj.TargetY = -1
                RefreshPlay(r)
                BackToExtra(r)
            End If
        End If
    End Sub
End Class
