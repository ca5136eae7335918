''' <summary>
''' Base of the simple editor's list panels: the things edited (ListData = their index), the
''' selected one's details, Add / Remove / Name buttons and the panel's own buttons under them.
''' Full-screen panels (their own screen) get a Back button to the simple editor (screen 17).
''' </summary>
Public MustInherit Class SimpleEditListWindowClass
    Inherits PlayPanelClass
    Protected Sel As Integer = -1
    Protected ListId, AddId, RemoveId, NameId, BackId As Integer
    Protected Title As String
    ''' <summary>False shows the list and details only (no Add, Remove, Name).</summary>
    Protected CanEdit As Boolean = True
    ''' <summary>The Form2 type that edits the selected one's long text (0: none); its button is Description.</summary>
    Protected TextType As Integer
    Dim TextId As Integer
    Dim HasBack As Boolean
    Dim BtnY As Integer

    ''' <summary>A tw x th panel; tHasBack when it fills a screen of its own.</summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tTitle As String, ByVal tw As Integer, ByVal th As Integer, ByVal tHasBack As Boolean)
        MyBase.New(tGame, tw, th)
        Title = tTitle
        HasBack = tHasBack
    End Sub

    ''' <summary>Index of the last thing edited (-1 when there are none).</summary>
    Protected MustOverride Function LastItem() As Integer

    ''' <summary>The list shown: each thing edited by its index and name.</summary>
    Protected Overridable Function Items() As ListClass
        Dim l As New ListClass
        For i As Integer = 0 To LastItem()
            l.add(i.ToString & ") " & ItemName(i), i)
        Next
        Return l
    End Function

    Protected MustOverride Function Details(ByVal nr As Integer) As String
    Protected MustOverride Property ItemName(ByVal nr As Integer) As String
    ''' <summary>Adds one through the engine's routine and returns its index.</summary>
    Protected MustOverride Function AddItem() As Integer
    Protected MustOverride Sub RemoveItem(ByVal nr As Integer)

    ''' <summary>The panel's own buttons (each made with NextButton).</summary>
    Protected Overridable Sub AddButtons()
    End Sub

    ''' <summary>A click on one of the panel's own buttons while Sel is set.</summary>
    Protected Overridable Sub ButtonClick(ByVal id As Integer, ByVal r As WindowReturnClass)
    End Sub

    Protected Overridable Sub GoBack(ByVal r As WindowReturnClass)
        r.AddCommand(3, 17)
    End Sub

    Protected Function NextButton(ByVal txt As String) As Integer
        BtnY += 36
        Return Button(txt, 430, BtnY, 180)
    End Function

    ''' <summary>Asks for a number; def when cancelled.</summary>
    Protected Function AskNumber(ByVal question As String, ByVal def As Integer) As Integer
        Dim s As String = InputBox(question, Title, def.ToString)
        If s = "" Then Return def
        Return CInt(Val(s))
    End Function

    Public Overrides Sub DoRefresh()
        Dim g As Graphics = Clear()
        Dim h As Integer = OwnBitmap.Height
        Dim l As ListClass = Items()
        Text(g, Title, 10, 8, game.BradatroFont2)
        If Sel > -1 Then g.DrawString(Details(Sel), game.BradatroFont5, Brushes.WhiteSmoke, New RectangleF(640, 40, OwnBitmap.Width - 650, h - 90))
        Text(g, Msg, 10, h - 30)
        g.Dispose()
        ListId = List(l, Math.Min(35, (h - 90) \ 16 - 3), 10, 40, 400, Sel)
        BtnY = 4
        If CanEdit Then
            AddId = NextButton("Add")
            RemoveId = NextButton("Remove")
            NameId = NextButton("Name")
        End If
        If TextType > 0 Then TextId = NextButton("Description")
        AddButtons()
        If HasBack Then BackId = Button("Back", OwnBitmap.Width - 130, h - 40, 120)
    End Sub

    Protected Overrides Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
        If id = ListId Then
            If data > -1 Then Sel = data
        ElseIf id = BackId Then
            GoBack(r)
        ElseIf id = AddId Then
            Sel = AddItem()
        ElseIf Sel = -1 Then
            Msg = "Select one in the list first."
        ElseIf id = RemoveId Then
            RemoveItem(Sel)
            Sel = -1
        ElseIf id = NameId Then
            Dim s As String = InputBox("Name:", Title, ItemName(Sel))
            If s <> "" Then ItemName(Sel) = s
        ElseIf id = TextId And TextType > 0 Then
            EditText(TextType, Sel)
        Else
            ButtonClick(id, r)
        End If
    End Sub
End Class
