''' <summary>
''' The replacement types panel (window 112 of the simple map screen): the replacement (Reinf)
''' types troop types draw on, one added (DataClass.AddReinf) or removed (RemoveReinf), with the
''' troop types using each and its ratio.
''' </summary>
Public Class SimpleMapReplacementsWindowClass
    Inherits SimpleEditListWindowClass
    ''' <summary>
    ''' Button id handed out by NextButton in AddButtons; ButtonClick compares each incoming id
    ''' against it to recognise a press of Ratio.
    ''' </summary>
    Dim RatioId As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, "Replacement types", tGame.ScreenWidth, tGame.ScreenHeight - 50, False)
        DoRefresh()
    End Sub

    Protected Overrides Function LastItem() As Integer
        Return game.Data.ReinfCounter
    End Function

    Protected Overrides Function Details(ByVal nr As Integer) As String
        Dim s As String = game.Data.ReinfName(nr) & " (id " & game.Data.ReinfId(nr).ToString & ", ratio " & game.Data.ReinfRatio(nr).ToString & ")" & vbCrLf & vbCrLf & "Troop types:"
        ' A troop type is listed once even when it names this replacement type in more than one of
        ' its three slots, because the three slots are tested together in one If.
        For t As Integer = 0 To game.Data.SFTypeCounter
            With game.Data.SFTypeObj(t)
                If .ReinforcementType = nr Or .ReinforcementType2 = nr Or .ReinforcementType3 = nr Then s &= vbCrLf & .Name
            End With
        Next
        Return s
    End Function

    Protected Overrides Property ItemName(ByVal nr As Integer) As String
        Get
            Return game.Data.ReinfName(nr)
        End Get
        Set(ByVal value As String)
            game.Data.ReinfName(nr) = value
        End Set
    End Property

    Protected Overrides Function AddItem() As Integer
        game.Data.AddReinf("New replacement type")
        ' The index handed back is ReinfCounter read after AddReinf, that is, the last slot.
        Return game.Data.ReinfCounter
    End Function

    Protected Overrides Sub RemoveItem(ByVal nr As Integer)
        game.Data.RemoveReinf(nr)
    End Sub

    Protected Overrides Sub AddButtons()
        RatioId = NextButton("Ratio")
    End Sub

    Protected Overrides Sub ButtonClick(ByVal id As Integer, ByVal r As WindowReturnClass)
        ' The current ratio is passed to AskNumber as the default, so accepting the prompt
        ' unchanged keeps it; Sel is the entry selected in the list.
        If id = RatioId Then game.Data.ReinfRatio(Sel) = AskNumber("Ratio:", game.Data.ReinfRatio(Sel))
    End Sub
End Class
