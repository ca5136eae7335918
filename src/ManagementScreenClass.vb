''' <summary>
''' The UDS management pages: the rows of the string list RuleVar(441) names are tabs along the top
''' (column 0 the title, column 1 the event that writes the page into EditObj.UDSbottomText). The
''' chosen page fills the rest of the screen; an option clicked on it runs its event and the page
''' is made again. Esc returns to play.
''' </summary>
Public Class ManagementScreenClass
    Inherits CombatScreenClass
    Dim TabTitle As New List(Of String)
    ''' <summary>The page event of each tab; -1 is the map tab.</summary>
    Dim TabEvent As New List(Of Integer)
    Dim TabNr As Integer
    Dim WPage As Integer = -1

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        Me.New(tgame, 0, CInt(tgame.Data.RuleVar(441)), False)
    End Sub

    ''' <summary>Tabs: the page of mainEvent (when above 0), the rows of string list listId, the map when mapTab.</summary>
    Protected Sub New(ByRef tgame As GameClass, ByVal mainEvent As Integer, ByVal listId As Integer, ByVal mapTab As Boolean)
        MyBase.New(tgame, Nothing, 0, 0)
        If mainEvent > 0 Then TabTitle.Add("MAIN") : TabEvent.Add(mainEvent)
        If listId > 0 Then
            Dim sl As StringListClass = Game.Data.StringListObj(Game.HandyFunctionsObj.GetStringListByID(listId))
            For r As Integer = 0 To sl.Length
                TabTitle.Add(sl.Data(r, 0))
                TabEvent.Add(CInt(Val(sl.Data(r, 1))))
            Next
        End If
        If mapTab Then TabTitle.Add("MAP") : TabEvent.Add(-1)
        ShowPage()
    End Sub

    Sub ShowPage()
        If WPage > -1 Then RemoveWindow(WPage)
        WPage = -1
        Dim g As Graphics = Graphics.FromImage(OwnBackground)
        For i As Integer = 0 To TabTitle.Count - 1
            DrawMod.DrawBlock(g, i * 200, 0, 198, 38, 0, 0, 0, If(i = TabNr, 255, 128))
            DrawMod.DrawTextColouredBradatroCenter(g, UCase(TabTitle(i)), Game.BradatroFont4, i * 200 + 100, 10, Color.White, False)
        Next
        g.Dispose()
        If TabNr >= TabEvent.Count Then Exit Sub
        Dim w As Integer = ScreenWidth, h As Integer = ScreenHeight - 40
        If TabEvent(TabNr) = -1 Then
            WPage = AddWindow(New MapWindowClass2(Game, 40, 0, -2), 0, 40, w, h)
        Else
            EditObj.UDSbottomText = ""
            Game.EventRelatedObj.DoCheckSpecificEvent(TabEvent(TabNr), 0, 0, 0, 0, 0, 0, 0, 0, False)
            WPage = AddWindow(MessagePopUpScreenClass.NewUdsWindow(Game, EditObj.UDSbottomText, w, h), 0, 40, w, h)
        End If
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim res As New ScreenReturnClass
        res.flag = True
        If y < 40 Then
            If x \ 200 < TabTitle.Count Then TabNr = x \ 200 : ShowPage()
        ElseIf WPage > -1 AndAlso TabEvent(TabNr) > -1 Then
            Dim ev As Integer = WindowList(GetNr(WPage)).SubPartList(0).Click(x, y - 40, b)
            If ev > 0 Then
                Game.EventRelatedObj.DoCheckSpecificEvent(ev, 0, 0, 0, 0, 0, 0, 0, 0, False)
                ShowPage()
            End If
        Else
            Return MyBase.HandleMouseClick(x, y, b)
        End If
        Return res
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Dim res As New ScreenReturnClass
        If nr <> 27 Then Return MyBase.HandleKeyPress(nr)
        res.ClosePopUp = True
        Return BackToPlay(res)
    End Function
End Class
