''' <summary>
''' The troop types window of the SF screen (1024 x 768, shown when no research or design order is
''' given): the troop types with their values, as the simple editor lists them but not editable.
''' Back returns to the play screen.
''' </summary>
Public Class SFWindowClass
    Inherits SimpleTroopTypeWindowClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 1024, 768)
    End Sub

    Protected Overrides Function Items() As ListClass
        Dim l As New ListClass
        For i As Integer = 0 To game.Data.SFTypeCounter
            If Not game.Data.SFTypeObj(i).DontShowInList Then l.add(game.Data.SFTypeObj(i).Name, i)
        Next
        Return l
    End Function

    ''' <summary>CanEdit is cleared here, as the base constructor already refreshes before this constructor's body runs.</summary>
    Public Overrides Sub DoRefresh()
        CanEdit = False
        MyBase.DoRefresh()
    End Sub

    Protected Overrides Sub GoBack(ByVal r As WindowReturnClass)
        BackToPlay(game, r)
    End Sub

    ''' <summary>Ends the order and returns to the play screen the scenario uses (11 new look, else 3).</summary>
    Friend Shared Sub BackToPlay(ByVal tGame As GameClass, ByVal r As WindowReturnClass)
        tGame.EditObj.OrderType = 0
        r.AddCommand(3, If(tGame.Data.RuleVar(839) = 1, 11, 3))
        r.SetFlag(True)
    End Sub
End Class
