''' <summary>
''' The troop design panel (bottom slot, command 65): the base troop types a regime can design a
''' model of, and the regime's own models. A new model (ProcessingClass.MakeNewSFTypeModel) or an
''' improved one (MakeSFTypeModelImprovement) is made for its TempNewCost or TempImproveCost.
''' </summary>
Public Class SFDesignWindowClass
    Inherits PlayPanelClass
    Dim Base, Model As Integer
    Dim BaseListId, ModelListId, NewId, ImproveId, CloseId As Integer

    ''' <summary>tList1 and tList2 are the base type and the model selected last (-1 none).</summary>
    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer, ByVal tList1 As Integer, ByVal tList2 As Integer)
        MyBase.New(tGame, 1024, 200, tBack, bx, by)
        Base = tList1
        Model = tList2
        DoRefresh()
    End Sub

    ''' <summary>The cost as the model calls charge it: political points or a regime slot.</summary>
    Function CostText(ByVal t As Integer, ByVal cost As Integer) As String
        If game.Data.SFTypeObj(t).ModelCostType = -1 Then Return cost.ToString & " PP"
        Return cost.ToString & " " & game.Data.RegimeSlotName(game.Data.SFTypeObj(t).ModelCostType)
    End Function

    Function CanPay(ByVal t As Integer, ByVal cost As Integer) As Boolean
        Dim reg As RegimeClass = game.Data.RegimeObj(game.Data.Turn)
        If game.Data.SFTypeObj(t).ModelCostType = -1 Then Return reg.ResPts >= cost
        Return reg.RegimeSlot(game.Data.SFTypeObj(t).ModelCostType) >= cost
    End Function

    Public Overrides Sub DoRefresh()
        CloseId = Frame("Troop design")
        Dim bases As New ListClass
        Dim models As New ListClass
        For t As Integer = 0 To game.Data.SFTypeCounter
            Dim st As SFTypeClass = game.Data.SFTypeObj(t)
            If st.ModelIsBase And st.ModelNameList > -1 Then bases.add(st.Name, t, CostText(t, st.TempNewCost))
            If Not st.ModelIsBase And st.ModelRegime = game.Data.Turn Then models.add(st.Name, t, CostText(t, st.TempImproveCost))
        Next
        BaseListId = List(bases, 7, 8, 30, 330, Base, "Base types", 0, 100)
        ModelListId = List(models, 7, 350, 30, 330, Model, "Our models", 0, 100)
        NewId = Button("New model", 700, 30, 160)
        ImproveId = Button("Improve model", 700, 70, 160)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        If id = CloseId Then
            BackToExtra(r)
        ElseIf id = BaseListId And data > -1 Then
            Base = data
        ElseIf id = ModelListId And data > -1 Then
            Model = data
        ElseIf id = NewId Then
            If Base = -1 Then
                Msg = "Pick a base type."
            ElseIf Not CanPay(Base, game.Data.SFTypeObj(Base).TempNewCost) Then
                Msg = "Not enough points."
            Else
                Dim before As Integer = game.Data.SFTypeCounter
                game.ProcessingObj.MakeNewSFTypeModel(Base)
                Msg = If(game.Data.SFTypeCounter > before, "New model " & game.Data.SFTypeObj(game.Data.SFTypeCounter).Name & ".", "This type has no model names.")
                r.AddCommand(4, 66)
            End If
        ElseIf id = ImproveId Then
            If Model = -1 Then
                Msg = "Pick one of our models."
            ElseIf Not CanPay(Model, game.Data.SFTypeObj(Model).TempImproveCost) Then
                Msg = "Not enough points."
            Else
                game.ProcessingObj.MakeSFTypeModelImprovement(Model)
                Msg = "Model improved."
                r.AddCommand(4, 66)
            End If
        End If
    End Sub
End Class
