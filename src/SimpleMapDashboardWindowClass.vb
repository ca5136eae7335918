''' <summary>
''' The maps panel of the simple map screen (window 107): the scenario's maps with their size, one
''' added (DataClass.AddMap, its size asked) or removed with what stands on it (RemoveMap).
''' </summary>
Public Class SimpleMapDashboardWindowClass
    Inherits SimpleEditListWindowClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, "Maps", tGame.ScreenWidth, tGame.ScreenHeight - 50, False)
        DoRefresh()
    End Sub

    Protected Overrides Function LastItem() As Integer
        Return game.Data.MapCounter
    End Function

    Protected Overrides Function Details(ByVal nr As Integer) As String
        Dim m As MapClass = game.Data.MapObj(nr)
        Return m.Name & vbCrLf & "Size: " & (m.MapWidth + 1).ToString & " x " & (m.MapHeight + 1).ToString & " hexes" & vbCrLf & "Map designer: " & game.Data.MapDesigner
    End Function

    Protected Overrides Property ItemName(ByVal nr As Integer) As String
        Get
            Return game.Data.MapObj(nr).Name
        End Get
        Set(ByVal value As String)
            game.Data.MapObj(nr).Name = value
        End Set
    End Property

    Protected Overrides Function AddItem() As Integer
        game.Data.AddMap(AskNumber("Width (last column):", 25), AskNumber("Height (last row):", 25))
        Return game.Data.MapCounter
    End Function

    Protected Overrides Sub RemoveItem(ByVal nr As Integer)
        game.Data.RemoveMap(nr)
    End Sub
End Class
