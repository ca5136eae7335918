''' <summary>
''' The new formation panel (bottom slot): the regime's formation templates (historical units
''' with no model master and no units of their own) and
''' ProcessingClass.AddNewUnitBasedOnHistorical to raise the chosen one at the selected own
''' location for its PP.
''' </summary>
Public Class NewUnit2WindowClass
    Inherits PlayPanelClass
    ''' <summary>
    ''' Index into HistoricalUnitObj of the picked template, or -1 when none is picked; list clicks
    ''' set it and a successful raise resets it.
    ''' </summary>
    Dim His As Integer = -1
    Dim ListId, RaiseId, CloseId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, tBack, bx, by)
        DoRefresh()
    End Sub

    ''' <summary>
    ''' A historical unit counts as a template only if it has no model master, is not in the pool,
    ''' belongs to the current regime and no unit uses it yet, so this scans every unit once for
    ''' each candidate.
    ''' </summary>
    Function IsTemplate(ByVal h As Integer) As Boolean
        Dim hu As HistoricalUnitClass = game.Data.HistoricalUnitObj(h)
        If hu.ModelMaster <> -1 Or hu.Pool Or hu.TempRegime <> game.Data.Turn Then Return False
        For u As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(u).Historical = h Then Return False
        Next
        Return True
    End Function

    Public Overrides Sub DoRefresh()
        CloseId = Frame(If(OwnLocationSelected(), "New formation at " & game.HandyFunctionsObj.GetHexName(game.SelectX, game.SelectY, game.EditObj.MapSelected, True), "Select one of your locations on the map."))
        Dim temps As New ListClass
        For h As Integer = 0 To game.Data.HistoricalUnitCounter
            If IsTemplate(h) Then temps.add(game.Data.HistoricalUnitObj(h).Name, h, game.Data.HistoricalUnitObj(h).PP.ToString & " PP")
        Next
        ListId = List(temps, 7, 8, 30, 500, His, "Formations", 0, 100)
        RaiseId = Button("Raise", 530, 30, 150)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        If id = CloseId Then
            BackToExtra(r)
        ElseIf id = ListId And data > -1 Then
            His = data
        ElseIf id = RaiseId Then
            If His = -1 Or Not OwnLocationSelected() Then
                Msg = "Pick a formation and one of your locations."
            ElseIf game.Data.RegimeObj(game.Data.Turn).ResPts < game.Data.HistoricalUnitObj(His).PP Then
                Msg = "Not enough political points."
            Else
                ' The call returns nothing, so the new unit is found by the counter growing: with
                ' UnitCounter at 41, first is 42, and unit 42 is selected once the counter reaches
                ' 42 or more.
                Dim first As Integer = game.Data.UnitCounter + 1
                game.ProcessingObj.AddNewUnitBasedOnHistorical(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.Data.Turn, His, -1, -1, False, False, True)
                ' On a single-line If, both statements after the colon belong to Then, so when no
                ' unit appeared, neither the selection nor the message changes.
                If game.Data.UnitCounter >= first Then game.EditObj.UnitSelected = first : Msg = UnitName(first) & " raised."
                His = -1
                RefreshPlay(r)
            End If
        End If
    End Sub
End Class
