''' <summary>
''' Screens that show messages: the report of a turn with no message, the options of a scripted
''' page, the superimposed text of event command 349 and a diplomatic message read at login.
''' </summary>
Public Class MessageScreensTests
    ''' <summary>The shipped scenario loaded in a started form, in the look given (RuleVar 839), round 1.</summary>
    Private Shared Function SmallFront(ByVal look As Integer) As Form1
        Dim f As Form1 = ScreenTests.Started()
        Dim g As GameClass = DrawMod.TGame
        g.Data.LoadGame = "scenarios/Small Front.dc4"
        g.HandyFunctionsObj.LoadGameNow()
        g.Data.RuleVar(839) = look
        g.Data.Round = 1
        Return f
    End Function

    ''' <summary>A new event whose one line runs exec code with the arguments given (numbers, else texts); returns its number.</summary>
    Private Shared Function AddExecEvent(ByVal g As GameClass, ByVal code As Integer, ByVal ParamArray args() As String) As Integer
        g.Data.AddEvent()
        Dim ev As EventClass = g.Data.EventObj(g.Data.EventCounter)
        ev.CommandCounter = 0
        ReDim ev.CommandList(0)
        ev.CommandList(0) = New CommandClass(0)
        ev.CommandList(0).type = 3
        ev.CommandList(0).Data(0, 1) = code.ToString
        For i As Integer = 0 To args.GetUpperBound(0)
            ev.CommandList(0).Data(0, 4 + 3 * i) = If(IsNumeric(args(i)), "4", "8")
            ev.CommandList(0).Data(0, 5 + 3 * i) = args(i)
        Next
        Return g.Data.EventCounter
    End Function

    <Fact>
    Public Sub ReportOnATurnWithNoMessageStaysOnThePlayScreen()
        Dim f As Form1 = SmallFront(1)
        Dim g As GameClass = DrawMod.TGame
        g.Data.RegimeObj(g.Data.Turn).MessCounter = -1
        f.Screeny = New PlayScreenClass2(g, f)
        ScreenTests.Click(f, g.ScreenWidth - 320 - 7 * 84 + 40, 15) ' Report
        Assert.IsType(Of PlayScreenClass2)(f.Screeny)
    End Sub

    <Fact>
    Public Sub ManagePageShowsItsOptionWhichRunsItsEventWhenClicked()
        Dim f As Form1 = SmallFront(1)
        Dim g As GameClass = DrawMod.TGame
        Dim answer As Integer = AddExecEvent(g, 266, "Aid sent", "1") ' ExecSetUDSpopupText
        Dim page As Integer = AddExecEvent(g, 305, "[element][type]option[/type][pos]100,100,300,80,0[/pos][color]255,0,0,255[/color][optiontitle]SEND AID[/optiontitle][optiontext]Our allies need it.[/optiontext][optionpp]5[/optionpp][optionevent]" & answer & "[/optionevent][/element]") ' ExecSetUDSbottomText
        g.Data.AddStringList()
        g.Data.StringListObj(g.Data.StringListCounter).AddCol(0, "Title")
        g.Data.StringListObj(g.Data.StringListCounter).AddCol(1, "Event")
        g.Data.StringListObj(g.Data.StringListCounter).AddRowWithData("Aid", page.ToString)
        g.Data.RuleVar(441) = g.Data.StringListObj(g.Data.StringListCounter).ID
        f.Screeny = New PlayScreenClass2(g, f)
        ScreenTests.Click(f, g.ScreenWidth - 320 - 9 * 84 + 40, 15) ' Manage
        Assert.IsType(Of ManagementScreenClass)(f.Screeny)
        ' The option's red text in its box, 100,100 on the page below the 40-high tabs.
        Dim bmp As Bitmap = f.Screeny.Paint()
        Dim red As Integer = 0
        For x As Integer = 100 To 399
            For y As Integer = 140 To 219
                Dim c As Color = bmp.GetPixel(x, y)
                If c.R > 200 And c.G < 60 And c.B < 60 Then red += 1
            Next
        Next
        Assert.True(red > 20)
        ScreenTests.Click(f, 110, 150)
        Assert.Equal("Aid sent", g.EditObj.UDSpopupText)
    End Sub

    <Fact>
    Public Sub EventCommand349PutsItsTwoTextsOverTheScreen()
        Dim f As Form1 = ScreenTests.Started()
        Dim g As GameClass = DrawMod.TGame
        Dim ev As Integer = AddExecEvent(g, 349, "ARMISTICE", "The guns fall silent.") ' ExecSuperImposeMessage
        Dim before As Bitmap = f.Screeny.Paint().Clone()
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Dim changed As Integer = 0
        For x As Integer = g.ScreenWidth \ 2 - 100 To g.ScreenWidth \ 2 + 100
            For y As Integer = g.ScreenHeight \ 2 - 30 To g.ScreenHeight \ 2 + 20
                If f.Screeny.OwnBitmap.GetPixel(x, y) <> before.GetPixel(x, y) Then changed += 1
            Next
        Next
        Assert.True(changed > 20)
    End Sub

    <Fact>
    Public Sub DiplomaticMessageIsReadInFullAtTheRecipientsLogin()
        Dim f As Form1 = SmallFront(0)
        Dim g As GameClass = DrawMod.TGame
        g.Data.Turn = 0
        g.Data.RegimeObj(1).MessCounter = -1
        Dim w As New DipWindowClass(g, Nothing, 0, 0)
        w.HandleMouseClick(20, 54, 1) ' the first other regime
        w.HandleMouseClick(840, 40, 1) ' Message
        Dim f2 As Form2 = Application.OpenForms.OfType(Of Form2)().Last()
        f2.Controls.Find("TextBox1", True)(0).Text = "Hold the bridge"
        ' The dialog answers with a message box: closed here as the player would.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each o As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                   If Not TypeOf o Is Form1 And Not TypeOf o Is Form2 Then o.Close()
                               Next
                           End Sub
        t.Start()
        CType(f2.Controls.Find("Button1", True)(0), Button).PerformClick()
        t.Dispose()
        g.Data.Turn = 1
        Dim loop1 As New GameLoopMainWindowClass(g)
        loop1.EnterTurn()
        loop1.HandleMouseClick(450, 727, 1) ' Login
        loop1.HandleMouseClick(505, 727, 1) ' Start turn: the message
        Dim lines As New List(Of String)
        For Each p As SubPartClass In loop1.SubPartList
            If TypeOf p Is TextAreaClass2 Then lines.AddRange(CType(p, TextAreaClass2).ListObj(0).ListName.Take(CType(p, TextAreaClass2).ListObj(0).ListCount + 1))
        Next
        Assert.Contains("'Hold the bridge'", lines)
    End Sub
End Class
