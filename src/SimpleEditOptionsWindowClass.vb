''' <summary>
''' The simple editor's bar (window 94, 50 high): a button per panel, the one shown marked
''' (EditObj.SimpleEditWindow). A panel button swaps the panel (commands 1/4 and 1/5, then 2 with
''' its window number, and 2/12 for the map under the map and unit editors). Save writes the
''' scenario; Grid switches the hex grid, a preference saved with EditObj.Save. The map screen's and
''' the SS screen's bars are the same with their own buttons.
''' </summary>
Public Class SimpleEditOptionsWindowClass
    Inherits PlayPanelClass
    ''' <summary>Each button's caption and target: a window number, minus a screen number, SaveIt or GridIt.</summary>
    Dim Captions() As String
    Dim Targets() As Integer
    Protected Const SaveIt As Integer = 1
    Protected Const GridIt As Integer = 2
    Dim Ids() As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        Me.New(tGame, tBack, bx, by, {"Dashboard", "Regimes", "Units", "Map", "Library", "Tables", "Save", "Grid"}, {95, 100, 99, 98, 96, 101, SaveIt, GridIt})
    End Sub

    Protected Sub New(ByRef tGame As GameClass, ByRef tBack As Bitmap, ByVal bx As Integer, ByVal by As Integer, ByVal tCaptions() As String, ByVal tTargets() As Integer)
        MyBase.New(tGame, tGame.ScreenWidth, 50, tBack, bx, by)
        Captions = tCaptions
        Targets = tTargets
        DoRefresh()
    End Sub

    Public Overrides Sub DoRefresh()
        Clear().Dispose()
        ReDim Ids(Targets.GetUpperBound(0))
        For k As Integer = 0 To Targets.GetUpperBound(0)
            Dim marked As Boolean = Targets(k) = game.EditObj.SimpleEditWindow Or (Targets(k) = GridIt And game.EditObj.HexRasterOn)
            Ids(k) = Button(Captions(k), 10 + k * 104, 11, 100, marked)
        Next
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        Dim t As Integer = Targets(Array.IndexOf(Ids, id))
        If t < 0 Then
            r.AddCommand(3, -t)
        ElseIf t = SaveIt Then
            Dim s As String = game.HandyFunctionsObj.SaveSomething(DataClass.CONSTFILEEXTENSIONSSAVE, "Give save name...", game.AppPath & "scenarios", True)
            If s <> "" Then
                game.Data.serialize(s)
                game.HandyFunctionsObj.ZipFile(s)
            End If
        ElseIf t = GridIt Then
            game.EditObj.HexRasterOn = Not game.EditObj.HexRasterOn
            game.EditObj.Save(game.AppPath & "editobj.txt")
            r.AddCommand(4, 12)
        Else
            r.AddCommand(1, 4)
            r.AddCommand(1, 5)
            r.AddCommand(2, t)
            If t = 98 Or t = 99 Then r.AddCommand(2, 12)
            game.EditObj.SimpleEditWindow = t
        End If
    End Sub
End Class
