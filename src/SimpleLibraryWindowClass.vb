''' <summary>
''' The simple editor's library panel (window 96): the libraries in the scenario with their version
''' and information, one added (DataClass.AddLibrary) or removed with all it brought in
''' (RemoveLibrary).
''' </summary>
Public Class SimpleLibraryWindowClass
    Inherits SimpleEditListWindowClass
    Dim VersionId, InfoId As Integer

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, "Libraries", tGame.ScreenWidth, tGame.ScreenHeight - 50, False)
        DoRefresh()
    End Sub

    Protected Overrides Function LastItem() As Integer
        Return game.Data.LibraryCounter
    End Function

    Protected Overrides Function Details(ByVal nr As Integer) As String
        Dim lib1 As LibraryClass = game.Data.LibraryObj(nr)
        ' Name and version on one line, with the information after a blank line.
        Return lib1.name & " (version " & lib1.version.ToString & ")" & vbCrLf & vbCrLf & lib1.information
    End Function

    Protected Overrides Property ItemName(ByVal nr As Integer) As String
        Get
            Return game.Data.LibraryObj(nr).name
        End Get
        Set(ByVal value As String)
            game.Data.LibraryObj(nr).name = value
        End Set
    End Property

    Protected Overrides Function AddItem() As Integer
        game.Data.AddLibrary()
        ' The library just added sits at LibraryCounter and gets a name so its list entry has a
        ' label.
        game.Data.LibraryObj(game.Data.LibraryCounter).name = "New library"
        Return game.Data.LibraryCounter
    End Function

    Protected Overrides Sub RemoveItem(ByVal nr As Integer)
        game.Data.RemoveLibrary(nr)
    End Sub

    Protected Overrides Sub AddButtons()
        VersionId = NextButton("Version")
        InfoId = NextButton("Information")
    End Sub

    Protected Overrides Sub ButtonClick(ByVal id As Integer, ByVal r As WindowReturnClass)
        Dim lib1 As LibraryClass = game.Data.LibraryObj(Sel)
        If id = VersionId Then
            ' The number box opens with the current version filled in.
            lib1.version = AskNumber("Version:", lib1.version)
        ElseIf id = InfoId Then
            ' Information is edited through EditText with the selected library's index.
            EditText(13, Sel)
        End If
    End Sub
End Class
