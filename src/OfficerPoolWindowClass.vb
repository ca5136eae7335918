''' <summary>
''' The officer panel (bottom slot, refresh 61, OrderType 45): the regime's officer pool, an
''' officer recruited into it (ProcessingClass.RecruitOfficer) or put in command of the HQ picked
''' on the map, EditObj.OrderUnit (ProcessingClass.SwapOfficer).
''' </summary>
Public Class OfficerPoolWindowClass
    Inherits PlayPanelClass
    ''' <summary>
    ''' Index of the chosen pool officer in HistoricalUnitObj, or -1 when none is chosen; reset
    ''' after an appointment.
    ''' </summary>
    Dim Officer As Integer = -1
    Dim ListId, RecruitId, AppointId, CloseId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, tBack, bx, by)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        ' Both DoRefresh and Clicked derive the HQ again from EditObj.OrderUnit, so a new pick on
        ' the map is seen on the next click; -1 means no own unit is picked.
        Dim hq As Integer = OwnUnit(game.EditObj.OrderUnit)
        CloseId = Frame(If(hq = -1, "Click one of your HQs on the map.", "HQ " & UnitName(hq)))
        Dim pool As New ListClass
        For h As Integer = 0 To game.Data.HistoricalUnitCounter
            Dim hu As HistoricalUnitClass = game.Data.HistoricalUnitObj(h)
            ' Pool entries are historical units flagged as pool and held by the current regime,
            ' and each entry's data is its index h, which Clicked stores in Officer.
            If hu.Pool And hu.TempRegime = game.Data.Turn Then pool.add(hu.CommanderName, h, "Cmb " & hu.CombatMod.ToString, "Mor " & hu.MoraleMod.ToString, "Staff " & hu.StaffSize.ToString)
        Next
        ListId = List(pool, 7, 8, 30, 600, Officer, "Officer pool", 0, 300)
        RecruitId = Button("Recruit (" & game.Data.RuleVar(345).ToString & " PP)", 630, 30, 200)
        AppointId = Button("Put in command", 630, 70, 200)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        Dim hq As Integer = OwnUnit(game.EditObj.OrderUnit)
        If id = CloseId Then
            BackToExtra(r, True)
        ElseIf id = ListId And data > -1 Then
            Officer = data
        ElseIf id = RecruitId Then
            ' The political-point check uses rule variable 345, the cost shown on the Recruit
            ' button.
            If game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.RuleVar(345) Then
                Msg = "Not enough political points."
            Else
                game.ProcessingObj.RecruitOfficer(game.Data.Turn, True)
                r.AddCommand(4, 66)
            End If
        ElseIf id = AppointId Then
            If hq = -1 Or Officer = -1 Then
                Msg = "Pick an officer and an HQ."
            ElseIf game.Data.UnitObj(hq).Historical = -1 Then
                Msg = "This HQ has no command to fill."
            Else
                ' SwapOfficer receives the HQ's historical unit, the chosen pool officer and the
                ' HQ's unit index.
                game.ProcessingObj.SwapOfficer(game.Data.Turn, game.Data.UnitObj(hq).Historical, Officer, hq)
                Msg = "New commander of " & UnitName(hq) & "."
                Officer = -1
                RefreshPlay(r)
            End If
        End If
    End Sub
End Class
