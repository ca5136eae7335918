''' <summary>
''' The troop types screen of the simple editor (screen 18, full screen): the troop (SF) types, one
''' added (DataClass.AddSFType) or removed with the troops of that type (RemoveSFType), and the
''' selected one's values.
''' </summary>
Public Class SimpleTroopTypeWindowClass
    Inherits SimpleEditListWindowClass

    Public Sub New(ByRef tGame As GameClass)
        Me.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight)
    End Sub

    Protected Sub New(ByRef tGame As GameClass, ByVal tw As Integer, ByVal th As Integer)
        MyBase.New(tGame, "Troop types", tw, th, True)
        TextType = 1
        DoRefresh()
    End Sub

    Protected Overrides Function LastItem() As Integer
        Return game.Data.SFTypeCounter
    End Function

    ''' <summary>The type's main values and its attack / defence against each unit group in play.</summary>
    Protected Overrides Function Details(ByVal nr As Integer) As String
        Dim t As SFTypeClass = game.Data.SFTypeObj(nr)
        Dim s As String = t.Name & " (" & game.Data.TempString(400 + t.UnitGroup) & ", " & {"land", "sea", "air"}(Math.Max(0, Math.Min(2, t.Theater))) & ")" & vbCrLf
        s &= "Power " & t.PowerPts & ", weight " & t.Weight & ", carry " & t.CarryCap & ", manpower " & t.manpower & vbCrLf
        s &= "Recon " & t.ReconPts & ", hide " & t.HidePts & ", entrench " & t.EntrenchPower & ", supply " & t.BasicSupplyNeed & ", attacks " & t.Attacks & vbCrLf & vbCrLf
        Dim done As New List(Of Integer)
        For i As Integer = 0 To game.Data.SFTypeCounter
            Dim grp As Integer = game.Data.SFTypeObj(i).UnitGroup
            If Not done.Contains(grp) Then
                done.Add(grp)
                s &= "vs " & game.Data.TempString(400 + grp) & ": attack " & t.AttackPower(grp) & ", defence " & t.AttackPowerDef(grp) & ", hitpoints " & t.HitPoints(grp) & vbCrLf
            End If
        Next
        Return s & vbCrLf & t.Description
    End Function

    Protected Overrides Property ItemName(ByVal nr As Integer) As String
        Get
            Return game.Data.SFTypeObj(nr).Name
        End Get
        Set(ByVal value As String)
            game.Data.SFTypeObj(nr).Name = value
        End Set
    End Property

    Protected Overrides Function AddItem() As Integer
        game.Data.AddSFType()
        game.Data.SFTypeObj(game.Data.SFTypeCounter).Name = "New troop type"
        Return game.Data.SFTypeCounter
    End Function

    Protected Overrides Sub RemoveItem(ByVal nr As Integer)
        game.Data.RemoveSFType(nr)
    End Sub
End Class
