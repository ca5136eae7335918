''' <summary>
''' The historical units screen of the simple editor (screen 19, full screen): the historical units
''' (officers in the pool are SimpleOfficerWindowClass's), one added (DataClass.AddHistoricalUnit)
''' or removed (RemoveHistoricalUnit), and the selected one's name and regime.
''' </summary>
Public Class SimpleHisWindowClass
    Inherits SimpleEditListWindowClass
    ''' <summary>True lists the officer pool (Pool set, named by CommanderName) instead.</summary>
    Protected Officers As Boolean
    Dim RegimeId As Integer

    Public Sub New(ByRef tGame As GameClass)
        ' The public constructor lists historical units. The protected one is passed True to list
        ' the officer pool instead.
        Me.New(tGame, False)
    End Sub

    Protected Sub New(ByRef tGame As GameClass, ByVal tOfficers As Boolean)
        MyBase.New(tGame, If(tOfficers, "Officers", "Historical units"), tGame.ScreenWidth, tGame.ScreenHeight, True)
        Officers = tOfficers
        ' The list is built before Officers is set, so the field is assigned ahead of DoRefresh.
        TextType = 6
        DoRefresh()
    End Sub

    Protected Overrides Function LastItem() As Integer
        Return game.Data.HistoricalUnitCounter
    End Function

    Protected Overrides Function Items() As ListClass
        Dim l As New ListClass
        For i As Integer = 0 To LastItem()
            ' Only entries whose Pool equals Officers are listed. Each one carries its real index,
            ' so gaps from the other kind still select the right object.
            If game.Data.HistoricalUnitObj(i).Pool = Officers Then l.add(i.ToString & ") " & ItemName(i), i)
        Next
        Return l
    End Function

    Protected Overrides Function Details(ByVal nr As Integer) As String
        Dim h As HistoricalUnitClass = game.Data.HistoricalUnitObj(nr)
        Dim s As String = h.Name & vbCrLf & "Commander: " & h.CommanderName & vbCrLf & "Regime: "
        ' A regime name is shown only when TempRegime is a valid index; otherwise "-".
        s &= If(h.TempRegime > -1 And h.TempRegime <= game.Data.RegimeCounter, game.Data.RegimeObj(h.TempRegime).Name, "-")
        s &= vbCrLf & "Combat " & h.CombatMod.ToString & ", morale " & h.MoraleMod.ToString & ", staff " & h.StaffSize.ToString
        Return s & vbCrLf & vbCrLf & h.Descript
    End Function

    Protected Overrides Property ItemName(ByVal nr As Integer) As String
        Get
            Return If(Officers, game.Data.HistoricalUnitObj(nr).CommanderName, game.Data.HistoricalUnitObj(nr).Name)
        End Get
        Set(ByVal value As String)
            If Officers Then game.Data.HistoricalUnitObj(nr).CommanderName = value Else game.Data.HistoricalUnitObj(nr).Name = value
        End Set
    End Property

    Protected Overrides Function AddItem() As Integer
        game.Data.AddHistoricalUnit()
        Dim nr As Integer = LastItem()
        ' The new entry is read at the last index and given this list's Pool value, so it shows up
        ' in the list that added it.
        game.Data.HistoricalUnitObj(nr).Pool = Officers
        ItemName(nr) = If(Officers, "New officer", "New historical unit")
        Return nr
    End Function

    Protected Overrides Sub RemoveItem(ByVal nr As Integer)
        game.Data.RemoveHistoricalUnit(nr)
    End Sub

    Protected Overrides Sub AddButtons()
        RegimeId = NextButton("Next regime")
    End Sub

    Protected Overrides Sub ButtonClick(ByVal id As Integer, ByVal r As WindowReturnClass)
        Dim h As HistoricalUnitClass = game.Data.HistoricalUnitObj(Sel)
        ' Cycles through -1, 0 … RegimeCounter and back to -1. With RegimeCounter 2, the regime
        ' goes 2, then -1, then 0.
        If id = RegimeId Then h.TempRegime = If(h.TempRegime >= game.Data.RegimeCounter, -1, h.TempRegime + 1)
    End Sub
End Class
