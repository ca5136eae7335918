''' <summary>
''' The simple editor's units panel (window 99, 300 high, the map below it): the units on the hex
''' selected on the map, a new unit or HQ raised there (ProcessingClass.NewUnit) or the selected
''' one removed (DataClass.RemoveUnit), renamed or given to the next regime, and its troops: added
''' of the chosen troop type (HandyFunctions.AddTroops3) or removed (DataClass.RemoveSF).
''' </summary>
Public Class SimpleEditUnitWindowClass
    Inherits PlayPanelClass
    ''' <summary>
    ''' The chosen troop type and troop entry, -1 when none. DoRefresh passes them to the lists so
    ''' the selection is shown again.
    ''' </summary>
    Dim TType As Integer = -1
    Dim SF As Integer = -1
    ''' <summary>
    ''' DoRefresh reassigns these from List and Button on every redraw, and Clicked compares the
    ''' clicked id against them.
    ''' </summary>
    Dim UnitsId, TroopsId, TypesId, NewId, NewHQId, RemoveId, NameId, RegimeId, AddTroopsId, RemoveTroopsId As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, 300)
        ' A click on the map selects here, it does not paint.
        game.EditObj.PencilType = 0
        DoRefresh()
    End Sub

    ''' <summary>The selected unit, -1 when none.</summary>
    Function Unit() As Integer
        ' A UnitSelected above UnitCounter, as after a removal, counts as no unit. -1 is returned
        ' unchanged.
        If game.EditObj.UnitSelected > game.Data.UnitCounter Then Return -1
        Return game.EditObj.UnitSelected
    End Function

    Public Overrides Sub DoRefresh()
        Dim g As Graphics = Clear()
        Dim d As DataClass = game.Data
        Dim u As Integer = Unit()
        Text(g, "Units on hex " & game.SelectX.ToString & "," & game.SelectY.ToString, 10, 6)
        Text(g, Msg, 10, 275)
        g.Dispose()
        Dim units As New ListClass
        ' Units are listed only once a hex is selected on the map. Each entry carries the unit's
        ' index, so a click gives the index directly.
        If game.SelectX > -1 And game.SelectY > -1 Then
            Dim h As HexClass = d.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY)
            For i As Integer = 0 To h.UnitCounter
                Dim un As UnitClass = d.UnitObj(h.UnitList(i))
                units.add(un.Name & " (" & d.RegimeObj(un.Regime).Name & ")", h.UnitList(i))
            Next
        End If
        UnitsId = List(units, 12, 10, 30, 300, u)
        Dim troops As New ListClass
        If u > -1 Then
            For i As Integer = 0 To d.UnitObj(u).SFCount
                Dim s As Integer = d.UnitObj(u).SFList(i)
                troops.add(d.SFObj(s).Qty.ToString & " x " & d.SFTypeObj(d.SFObj(s).Type).Name, s)
            Next
        End If
        ' The troops list is titled with the unit's name, or left empty with no unit.
        TroopsId = List(troops, 12, 320, 30, 300, SF, If(u > -1, d.UnitObj(u).Name, ""))
        Dim types As New ListClass
        For i As Integer = 0 To d.SFTypeCounter
            types.add(d.SFTypeObj(i).Name, i)
        Next
        TypesId = List(types, 12, 630, 30, 250, TType, "Troop types")
        Dim captions() As String = {"New unit", "New HQ", "Remove unit", "Name", "Next regime", "Add troops", "Remove troops"}
        Dim ids(6) As Integer
        For k As Integer = 0 To 6
            ' Seven buttons stacked 34 pixels apart from y 30; the last (k = 6) sits at y 234.
            ids(k) = Button(captions(k), 890, 30 + k * 34, 124)
        Next
        NewId = ids(0) : NewHQId = ids(1) : RemoveId = ids(2) : NameId = ids(3) : RegimeId = ids(4) : AddTroopsId = ids(5) : RemoveTroopsId = ids(6)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        Dim d As DataClass = game.Data
        Dim u As Integer = Unit()
        If id = UnitsId Then
            ' Choosing another unit drops the troop selection, which belonged to the previous
            ' unit.
            If data > -1 Then game.EditObj.UnitSelected = data : SF = -1
        ElseIf id = TroopsId Then
            If data > -1 Then SF = data
        ElseIf id = TypesId Then
            If data > -1 Then TType = data
        ElseIf id = NewId Or id = NewHQId Then
            If game.SelectX < 0 Or game.SelectY < 0 Then
                Msg = "Click a hex on the map first."
            Else
                ' Past round 0 NewUnit takes the regime from its caller: the hex owner's.
                Dim reg As Integer = d.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime
                ' NewUnit is called only when the hex has an owner. The HQ flag is true when the
                ' "New HQ" button was the one clicked.
                Dim res As OrderResult = If(reg > -1, game.ProcessingObj.NewUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, id = NewHQId, reg, True), New OrderResult)
                ' On success the new unit's index in res.Data becomes the selected unit.
                If res.OK Then game.EditObj.UnitSelected = res.Data Else Msg = "The hex needs an owner first."
            End If
        ElseIf u = -1 Then
            Msg = "Select a unit first."
        ElseIf id = RemoveId Then
            d.RemoveUnit(u, game)
            ' The selection is cleared so the removed index is not used again.
            game.EditObj.UnitSelected = -1
        ElseIf id = NameId Then
            Dim s As String = InputBox("Name:", "Unit", d.UnitObj(u).Name)
            If s <> "" Then d.UnitObj(u).Name = s
        ElseIf id = RegimeId Then
            ' Cycles the owner through 0 to RegimeCounter, wrapping from the last regime to 0.
            d.UnitObj(u).Regime = If(d.UnitObj(u).Regime >= d.RegimeCounter, 0, d.UnitObj(u).Regime + 1)
        ElseIf id = AddTroopsId Then
            If TType = -1 Then
                Msg = "Pick a troop type."
            Else
                ' The troops take the people of the unit's regime, and that people's base morale.
                Dim ppl As Integer = d.RegimeObj(d.UnitObj(u).Regime).People
                ' Val gives 0 for text that is not a number or for a cancelled box, and CInt
                ' rounds the result.
                Dim qty As Integer = CInt(Val(InputBox("How many " & d.SFTypeObj(TType).Name & "?", "Unit", "10")))
                game.HandyFunctionsObj.AddTroops3(u, TType, ppl, qty, 0, 100, 0, d.PeopleObj(ppl).BaseMorale(ppl), -1, 0, 0, 0, -1, 0, 100)
            End If
        ElseIf id = RemoveTroopsId Then
            If SF > -1 Then d.RemoveSF(SF)
            SF = -1
        End If
        ' Every click asks the screen for command 4 with 12, which redraws the map window under
        ' this panel.
        r.AddCommand(4, 12)
    End Sub
End Class
