''' <summary>
''' The simple editor's regimes panel (window 100): the regimes, one added (DataClass.AddRegime) or
''' removed (RemoveRegime), and the selected one's name, people, AI control and political points.
''' </summary>
Public Class SimpleEditRegimeWindowClass
    Inherits SimpleEditListWindowClass
    Dim AIId, PeopleId, PPId As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, "Regimes", tGame.ScreenWidth, tGame.ScreenHeight - 50, False)
        DoRefresh()
    End Sub

    Protected Overrides Function LastItem() As Integer
        ' RegimeCounter is the last used index, not a count, so the base list runs from 0 up to
        ' and including it.
        Return game.Data.RegimeCounter
    End Function

    Protected Overrides Function Details(ByVal nr As Integer) As String
        Dim r As RegimeClass = game.Data.RegimeObj(nr)
        Dim people As String = "-"
        ' People is shown only when it indexes an existing people entry; -1 or a number above
        ' PeopleCounter shows "-" instead of indexing past the array.
        If r.People > -1 And r.People <= game.Data.PeopleCounter Then people = game.Data.PeopleObj(r.People).Name
        Return r.Name & vbCrLf & "People: " & people & vbCrLf & "Played by: " & If(r.AI, "AI", "human") & vbCrLf & "Political points: " & r.ResPts.ToString
    End Function

    Protected Overrides Property ItemName(ByVal nr As Integer) As String
        Get
            Return game.Data.RegimeObj(nr).Name
        End Get
        Set(ByVal value As String)
            game.Data.RegimeObj(nr).Name = value
        End Set
    End Property

    Protected Overrides Function AddItem() As Integer
        game.Data.AddRegime()
        ' The index returned is RegimeCounter read after AddRegime has run.
        Return game.Data.RegimeCounter
    End Function

    Protected Overrides Sub RemoveItem(ByVal nr As Integer)
        game.Data.RemoveRegime(nr)
    End Sub

    Protected Overrides Sub AddButtons()
        ' NextButton returns the ids that ButtonClick compares against to tell which action was
        ' clicked.
        AIId = NextButton("AI / human")
        PeopleId = NextButton("Next people")
        PPId = NextButton("Political points")
    End Sub

    Protected Overrides Sub ButtonClick(ByVal id As Integer, ByVal r As WindowReturnClass)
        ' Sel is the row selected in the base list, so every button acts on that regime.
        Dim reg As RegimeClass = game.Data.RegimeObj(Sel)
        If id = AIId Then
            reg.AI = Not reg.AI
        ElseIf id = PeopleId Then
            ' Cycles through 0 to PeopleCounter and wraps. With PeopleCounter 3, a regime at 3
            ' goes to 0, and a regime at -1 also goes to 0.
            reg.People = If(reg.People >= game.Data.PeopleCounter, 0, reg.People + 1)
        ElseIf id = PPId Then
            reg.ResPts = AskNumber("Political points:", reg.ResPts)
        End If
    End Sub
End Class
