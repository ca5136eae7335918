''' <summary>
''' The main menu, drawn on the screen's own background: one row per scenario in scenarios/, then
''' LOAD GAME, PBEM++ (registration popup), CREDITS (popup) and QUIT. A chosen scenario is loaded
''' and its setup (IntroWindowClass2) covers the menu; the setup starts the game or comes back here.
''' With ShowInitialMenu off and a scenario loaded, the setup opens at once.
''' </summary>
Public Class FirstScreenClass
    Inherits ScreenClass
    ''' <summary>The menu rows: scenario file names, then the fixed entries.</summary>
    Dim Items As New List(Of String)
    Dim WSetup As Integer = -1
    ''' <summary>The game loop screen a loaded game goes to: 4 here, 13 from the new-style menu.</summary>
    Protected LoopScreen As Integer = 4

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND1BRADATRO, tformref)
        If Not Game.EditObj.ShowInitialMenu And Game.Data.RegimeCounter > -1 Then
            WSetup = AddCentered(New IntroWindowClass2(tgame), 1024, 768)
            Exit Sub
        End If
        If IO.Directory.Exists(Game.AppPath & "scenarios") Then
            For Each f As String In IO.Directory.GetFiles(Game.AppPath & "scenarios", "*.dc4")
                Items.Add(IO.Path.GetFileName(f))
            Next
        End If
        Items.AddRange({"LOAD GAME", "PBEM++", "CREDITS", "QUIT"})
    End Sub

    ''' <summary>The menu rows are drawn over the screen while no setup window covers it.</summary>
    Public Overrides Function Paint(Optional ByVal onlyToolTip As Boolean = False) As Bitmap
        Dim bmp As Bitmap = MyBase.Paint(onlyToolTip)
        If WSetup > -1 Then Return bmp
        Dim g As Graphics = Graphics.FromImage(bmp)
        DrawMod.DrawTextColouredBradatroCenter(g, "MAIN MENU", Game.BradatroFont1, ScreenWidth \ 2, RowY(-1), Color.White, False)
        For i As Integer = 0 To Items.Count - 1
            DrawMod.DrawBlock(g, ScreenWidth \ 2 - 200, RowY(i), 400, 32, 0, 0, 0, 128)
            DrawMod.DrawTextColouredBradatroCenter(g, UCase(IO.Path.GetFileNameWithoutExtension(Items(i))), Game.BradatroFont4, ScreenWidth \ 2, RowY(i) + 6, Color.White, False)
        Next
        g.Dispose()
        Return bmp
    End Function

    Function RowY(ByVal i As Integer) As Integer
        Return Math.Max(40, (ScreenHeight - 40 * Items.Count) \ 2) + 40 * i
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        If WSetup > -1 Then Return MyBase.HandleMouseClick(x, y, b)
        Dim res As New ScreenReturnClass
        Dim i As Integer = (y - RowY(0)) \ 40
        If Math.Abs(x - ScreenWidth \ 2) > 200 Or y < RowY(0) Or i >= Items.Count Then Return res
        res.flag = True
        Select Case Items(i)
            Case "QUIT"
                FormRef.Close()
            Case "CREDITS", "PBEM++"
                Game.EditObj.PopupValue = If(Items(i) = "CREDITS", 41, 40)
                res.OpenPopUp = True
                res.NewScreen = 14
            Case "LOAD GAME"
                Using d As New OpenFileDialog
                    d.Filter = "Saved game (*.dc4)|*.dc4"
                    d.InitialDirectory = Game.AppPath_SAVEGAMES
                    If d.ShowDialog() <> DialogResult.OK Then Return res
                    Game.Data.LoadGame = If(d.FileName.StartsWith(Game.AppPath), d.FileName.Substring(Game.AppPath.Length), d.FileName)
                End Using
                Game.HandyFunctionsObj.LoadGameNow()
                res.NewScreen = LoopScreen
            Case Else
                Game.Data.LoadGame = "scenarios/" & Items(i)
                Game.HandyFunctionsObj.LoadGameNow()
                WSetup = AddCentered(New IntroWindowClass2(Game), 1024, 768)
        End Select
        Return res
    End Function
End Class
