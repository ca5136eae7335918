''' <summary>
''' The simple editor's map panel (window 98, 300 high, the map below it): the pencil the map
''' paints with in the editor (EditObj.PencilType, PencilData1, PencilMode; MapWindowClass applies
''' it on a click) and what stands on the selected hex.
''' </summary>
Public Class SimpleEditMapWindowClass
    Inherits PlayPanelClass
    ''' <summary>
    ''' These hold the ids of the pencil-kind list, the choice list and the Fill button. Each
    ''' DoRefresh sets them again, and Clicked tells the controls apart by them.
    ''' </summary>
    Dim KindId, ChoiceId, FillId As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.ScreenWidth, 300)
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        Dim g As Graphics = Clear()
        Dim e As EditClass = game.EditObj
        Dim d As DataClass = game.Data
        ' Details show only when a hex is selected on both axes. A Regime or Location of -1 means
        ' none, so the line shows "none" or leaves the location out.
        If game.SelectX > -1 And game.SelectY > -1 Then
            Dim h As HexClass = d.MapObj(e.MapSelected).HexObj(game.SelectX, game.SelectY)
            Text(g, "Hex " & game.SelectX.ToString & "," & game.SelectY.ToString & ": " & d.LandscapeTypeObj(h.LandscapeType).Name & ", owner " & If(h.Regime > -1, d.RegimeObj(h.Regime).Name, "none") & If(h.Location > -1, ", location " & d.LocObj(h.Location).Name, ""), 10, 6)
        End If
        Text(g, "Roads, rivers and bridges: right-click a hex, then left-click its neighbour.", 530, 80)
        g.Dispose()
        Dim kinds As New ListClass
        ' Each name's index is the PencilType value it sets, from 0 (Select only) to 6 (Bridge).
        Dim names() As String = {"Select only", "Landscape", "Road", "Owner", "Location", "River", "Bridge"}
        For k As Integer = 0 To 6
            kinds.add(names(k), k)
        Next
        KindId = List(kinds, 12, 10, 30, 200, e.PencilType)
        Dim choices As New ListClass
        ' Kinds 0 and 6 match no case, so their choice list stays empty.
        Select Case e.PencilType
            Case 1
                For i As Integer = 0 To d.LandscapeTypeCounter : choices.add(d.LandscapeTypeObj(i).Name, i) : Next
            Case 2
                For i As Integer = 0 To d.RoadTypeCounter : choices.add(d.RoadTypeObj(i).Name, i) : Next
            Case 3
                For i As Integer = 0 To d.RegimeCounter : choices.add(d.RegimeObj(i).Name, i) : Next
                ' This extra entry takes the index one past the last regime. With three regimes
                ' (counter 2), "No owner" has value 3.
                choices.add("No owner", d.RegimeCounter + 1)
            Case 4
                For i As Integer = 0 To d.LocTypeCounter : choices.add(d.LocTypeObj(i).Name, i) : Next
            Case 5
                For i As Integer = 0 To d.RiverTypeCounter : choices.add(d.RiverTypeObj(i).Name, i) : Next
        End Select
        ChoiceId = List(choices, 12, 220, 30, 300, e.PencilData1)
        ' The button shows as marked whenever PencilMode is nonzero.
        FillId = Button("Fill", 530, 30, 120, e.PencilMode <> 0, "Landscape and owner fill the area instead of one hex")
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        ' A click that lands on no list entry gives -1 and is ignored.
        If id = KindId And data > -1 Then
            game.EditObj.PencilType = data
            ' A new kind resets its data to 0, so the first entry of the new choice list is used.
            ' Otherwise an index from the old list could be kept that the new one lacks.
            game.EditObj.PencilData1 = 0
            game.EditObj.PencilData2 = 0
        ElseIf id = ChoiceId And data > -1 Then
            game.EditObj.PencilData1 = data
        ElseIf id = FillId Then
            ' The mode toggles between 0 and 1, and any nonzero mode returns to 0.
            game.EditObj.PencilMode = If(game.EditObj.PencilMode = 0, 1, 0)
        End If
    End Sub
End Class
