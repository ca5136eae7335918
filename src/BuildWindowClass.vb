''' <summary>
''' The build panel (bottom slot): the location types the selected own unit can build on its hex
''' (buildable, on this landscape, researched, paid in political and engineering points), and
''' ProcessingClass.Build to build the chosen one.
''' </summary>
Public Class BuildWindowClass
    Inherits PlayPanelClass
    Dim LocType As Integer = -1
    Dim ListId, BuildId, CloseId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, tBack, bx, by)
        DoRefresh()
    End Sub

    ''' <summary>True when unit unr may build location type t where it stands.</summary>
    Function CanBuild(ByVal unr As Integer, ByVal t As Integer) As Boolean
        Dim u As UnitClass = game.Data.UnitObj(unr)
        Dim lt As LocationTypeClass = game.Data.LocTypeObj(t)
        Dim h As HexClass = game.Data.MapObj(u.Map).HexObj(u.X, u.Y)
        If Not lt.Buildable Or h.Location > -1 Or h.Regime <> game.Data.Turn Then Return False
        If Not lt.BuildgroundType(h.LandscapeType) Then Return False
        For Each res As Integer In lt.Research
            If res > -1 AndAlso Not game.Data.RegimeObj(game.Data.Turn).ResField(res) Then Return False
        Next
        ' Only a unit with engineers builds (Build shares the cost out over their points).
        Dim ep As Integer = game.HandyFunctionsObj.GetUnitEP(unr)
        Return lt.PPCost <= game.Data.RegimeObj(game.Data.Turn).ResPts And lt.EPCost <= ep And ep > 0
    End Function

    Public Overrides Sub DoRefresh()
        Dim unr As Integer = OwnUnit(game.EditObj.UnitSelected)
        Dim types As New ListClass
        If unr = -1 OrElse game.Data.UnitObj(unr).X < 0 Then
            CloseId = Frame("Select one of your units on the map.")
        Else
            CloseId = Frame("Build with " & UnitName(unr) & " (EP " & game.HandyFunctionsObj.GetUnitEP(unr).ToString & ")")
            For t As Integer = 0 To game.Data.LocTypeCounter
                If CanBuild(unr, t) Then types.add(game.Data.LocTypeObj(t).Name, t, game.Data.LocTypeObj(t).PPCost.ToString & " PP", game.Data.LocTypeObj(t).EPCost.ToString & " EP")
            Next
        End If
        ListId = List(types, 7, 8, 30, 500, LocType, "Location types", 0, 160)
        BuildId = Button("Build", 530, 30, 150)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        Dim unr As Integer = OwnUnit(game.EditObj.UnitSelected)
        If id = CloseId Then
            BackToExtra(r)
        ElseIf id = ListId And data > -1 Then
            LocType = data
        ElseIf id = BuildId Then
            If unr = -1 Or LocType = -1 Then
                Msg = "Pick a unit and a location type."
            ElseIf CanBuild(unr, LocType) Then
                Dim u As UnitClass = game.Data.UnitObj(unr)
                Dim res As OrderResult = game.ProcessingObj.Build(unr, u.X, u.Y, u.Map, LocType)
                Msg = If(res.OK, game.Data.LocTypeObj(LocType).Name & " built.", res.ErrorString)
                RefreshPlay(r)
            End If
        End If
    End Sub
End Class
