''' <summary>
''' Base of the old-style play screen's panels (PlayScreenClass): a window that rebuilds all its
''' content in DoRefresh (background, lines of text, buttons, lists) and tells its parts apart by
''' their ids. Msg holds the answer to the player's last action.
''' </summary>
Public MustInherit Class PlayPanelClass
    Inherits WindowClass
    Protected Msg As String = ""

    ''' <summary>tw x th over the part of tBack at bx, by (the screen's background), else dark.</summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tw As Integer, ByVal th As Integer, Optional ByVal tBack As Bitmap = Nothing, Optional ByVal bx As Integer = -1, Optional ByVal by As Integer = -1)
        MyBase.New(tGame, tw, th, -1, -1, False, 0, True, "", True, tBack, bx, by)
    End Sub

    ''' <summary>Drops all parts and regions, lays a fresh dimmed background and returns a Graphics on it.</summary>
    Protected Function Clear() As Graphics
        Do While SubPartCounter > -1
            RemoveSubPart(SubPartID(0))
        Loop
        ClearMouse()
        NewBackGroundAndClearAll(OwnBitmap.Width, OwnBitmap.Height)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawBlock(g, 0, 0, OwnBitmap.Width, OwnBitmap.Height, 20, 20, 16, 170)
        DrawMod.DrawRectangle(g, 0, 0, OwnBitmap.Width - 1, OwnBitmap.Height - 1, 200, 190, 160, 96)
        Return g
    End Function

    ''' <summary>A bottom slot panel: title at the top, Msg at the foot, line2 below the title; returns the Close button's id.</summary>
    Protected Function Frame(ByVal title As String, Optional ByVal line2 As String = "") As Integer
        Dim g As Graphics = Clear()
        Text(g, title, 8, 6, game.BradatroFont4)
        Text(g, line2, 8, 30)
        Text(g, Msg, 8, 182)
        g.Dispose()
        Return Button("Close", 905, 165, 110)
    End Function

    ''' <summary>Opens the long-text dialog (Form2) of type on thing nr; its OK keeps the text and refreshes the screen.</summary>
    Protected Sub EditText(ByVal type As Integer, ByVal nr As Integer)
        Dim f As New Form2(game.FormRef)
        f.Initialize(game.Data, type, nr)
    End Sub

    Protected Function Button(ByVal txt As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, Optional ByVal marked As Boolean = False, Optional ByVal tip As String = "") As Integer
        Return AddSubPart(New TextButtonPartClass(txt, w, tip, OwnBitmap, x, y, False, marked, 28), x, y, w, 28, 1)
    End Function

    ''' <summary>
    ''' A list of rows + 1 visible items; sel is the data of the selected item, top the first row
    ''' shown (0 centres the selection). valueWidth above 0 shows the items' values in that many
    ''' pixels at the right.
    ''' </summary>
    Protected Function List(ByVal l As ListClass, ByVal rows As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal sel As Integer, Optional ByVal header As String = "", Optional ByVal top As Integer = 0, Optional ByVal valueWidth As Integer = 0) As Integer
        Dim row As Integer = -1
        For i As Integer = 0 To l.ListCount
            If l.ListData(i) = sel Then row = i
        Next
        Return AddSubPart(New ListSubPartClass(l, rows, w, row, game, False, header, False, True, top, valueWidth > 0, valueWidth, True, OwnBitmap, x, y), x, y, w, (rows + 3) * 16)
    End Function

    ''' <summary>The first row a list part shows now, to keep it when the panel is rebuilt.</summary>
    Protected Function TopOf(ByVal id As Integer) As Integer
        Dim nr As Integer = SubpartNr(id)
        If nr = -1 Then Return 0
        Return CType(SubPartList(nr), ListSubPartClass).TopItem
    End Function

    Protected Sub Text(ByVal g As Graphics, ByVal s As String, ByVal x As Integer, ByVal y As Integer, Optional ByVal f As Font = Nothing)
        If IsNothing(f) Then f = game.BradatroFont5
        DrawMod.DrawTextColouredBradatro(g, s, f, x, y, game.VicColor2, True)
    End Sub

    ''' <summary>The marks of the screen's minimize and quit buttons, in a panel reaching the top right corner.</summary>
    Protected Sub CornerButtons(ByVal g As Graphics)
        Text(g, "_", OwnBitmap.Width - 44, 2, game.BradatroFont4)
        Text(g, "x", OwnBitmap.Width - 20, 2, game.BradatroFont4)
    End Sub

    ''' <summary>Id of the part under x, y (0 = none); data gets what its Click returned.</summary>
    Protected Function PartAt(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer, ByRef data As Integer) As Integer
        Dim nr As Integer = SubPartAt(x, y)
        data = -1
        If nr = -1 Then Return 0
        data = SubPartList(nr).Click(x - SubPartX(nr), y - SubPartY(nr), b)
        Return SubPartID(nr)
    End Function

    ''' <summary>
    ''' Clicked for the part under x, y, with the answer to the last click cleared; then the panel
    ''' is rebuilt.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim r As New WindowReturnClass
        Dim data As Integer
        Dim id As Integer = PartAt(x, y, b, data)
        If id = 0 Then Return r
        Msg = ""
        Clicked(id, data, r)
        DoRefresh()
        r.SetFlag(True)
        Return r
    End Function

    ''' <summary>The panel's answer to a click on part id (data what its Click returned), put in r.</summary>
    Protected Overridable Sub Clicked(ByVal id As Integer, ByVal data As Integer, ByVal r As WindowReturnClass)
    End Sub

    ''' <summary>
    ''' The bottom slot goes back to the default extra panel (PlayScreenClass 1/5, 2/20); endOrder
    ''' also ends the order given on the map and redraws the order bar.
    ''' </summary>
    Protected Sub BackToExtra(ByVal r As WindowReturnClass, Optional ByVal endOrder As Boolean = False)
        r.AddCommand(1, 5)
        r.AddCommand(2, 20)
        If Not endOrder Then Exit Sub
        game.EditObj.OrderType = 0
        r.AddCommand(4, 44)
    End Sub

    ''' <summary>The panels showing the selection, the map and the order bar redraw.</summary>
    Protected Shared Sub RefreshPlay(ByVal r As WindowReturnClass)
        r.AddCommand(4, 18)
        r.AddCommand(4, 12)
        r.AddCommand(4, 44)
        r.AddCommand(4, 66)
    End Sub

    ''' <summary>The location on the selected hex, -1 when none.</summary>
    Protected Function SelectedLoc() As Integer
        If game.SelectX < 0 Or game.SelectY < 0 Then Return -1
        Return game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
    End Function

    ''' <summary>True when the selected hex holds a location of the regime whose turn it is.</summary>
    Protected Function OwnLocationSelected() As Boolean
        If SelectedLoc() = -1 Then Return False
        Return game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn
    End Function

    ''' <summary>The selected unit when it belongs to the regime whose turn it is, else -1.</summary>
    Protected Function OwnUnit(ByVal unr As Integer) As Integer
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then Return -1
        Return unr
    End Function

    ''' <summary>The name of unit unr, "-" for none.</summary>
    Protected Function UnitName(ByVal unr As Integer) As String
        If unr < 0 Or unr > game.Data.UnitCounter Then Return "-"
        Return game.Data.UnitObj(unr).Name
    End Function
End Class
