''' <summary>
''' Screens that show messages: the report of a turn with no message, the options of a scripted
''' page and the superimposed text of event command 349.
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
    Friend Shared Function AddExecEvent(ByVal g As GameClass, ByVal code As Integer, ByVal ParamArray args() As String) As Integer
        g.Data.AddEvent()
        Dim ev As EventClass = g.Data.EventObj(g.Data.EventCounter)
        ev.CommandCounter = 0
        ReDim ev.CommandList(0)
        EventsAndScreensTests.ExecLine(ev, 0, code, args)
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

    ''' <summary>A page holding one red 300x80 option at 100,y costing 5PP, whose event sets the popup text "Aid sent".</summary>
    Private Shared Function AidPage(ByVal g As GameClass, ByVal y As Integer) As String
        Dim answer As Integer = AddExecEvent(g, 266, "Aid sent", "1") ' ExecSetUDSpopupText
        Return "[element][type]option[/type][pos]100," & y & ",300,80,0[/pos][color]255,0,0,255[/color][optiontitle]SEND AID[/optiontitle][optiontext]Our allies need it.[/optiontext][optionpp]5[/optionpp][optionevent]" & answer & "[/optionevent][/element]"
    End Function

    <Fact>
    Public Sub ManagePageShowsItsOptionWhichRunsItsEventWhenClickedAndPaid()
        Dim f As Form1 = SmallFront(1)
        Dim g As GameClass = DrawMod.TGame
        Dim page As Integer = AddExecEvent(g, 305, AidPage(g, 100)) ' ExecSetUDSbottomText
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
        ' 4PP cannot pay the 5PP option: the click does nothing. 7PP pay it, leaving 2.
        g.EditObj.UDSpopupText = ""
        g.Data.RegimeObj(g.Data.Turn).ResPts = 4
        ScreenTests.Click(f, 110, 150)
        Assert.Equal("", g.EditObj.UDSpopupText)
        Assert.Equal(4, g.Data.RegimeObj(g.Data.Turn).ResPts)
        g.Data.RegimeObj(g.Data.Turn).ResPts = 7
        ScreenTests.Click(f, 110, 150)
        Assert.Equal("Aid sent", g.EditObj.UDSpopupText)
        Assert.Equal(2, g.Data.RegimeObj(g.Data.Turn).ResPts)
    End Sub

    <Fact>
    Public Sub Popup21IsTallEnoughForAnOptionLowOnItsPage()
        Dim f As Form1 = SmallFront(1)
        Dim g As GameClass = DrawMod.TGame
        g.Data.RegimeObj(g.Data.Turn).ResPts = 5
        f.Screeny = New PlayScreenClass2(g, f)
        g.EditObj.UDSpushedPopupText = AidPage(g, 150)
        ScreenTests.Tick(f)
        Dim s As ScreenClass = f.Screeny
        Assert.IsAssignableFrom(Of MessagePopUpScreenClass)(s)
        ScreenTests.Click(f, s.WindowX(0) + 110, s.WindowY(0) + 220) ' near the option's bottom edge
        Assert.Equal("Aid sent", g.EditObj.UDSpopupText)
    End Sub

    <Fact>
    Public Sub EventCommand349PutsItsTwoTextsOverTheScreen()
        Dim f As Form1 = ScreenTests.Started()
        Dim g As GameClass = DrawMod.TGame
        Dim ev As Integer = AddExecEvent(g, 349, "ARMISTICE", "The guns fall silent.") ' ExecSuperImposeMessage
        Dim before As Bitmap = f.Screeny.Paint().Clone()
        g.EventRelatedObj.DoCheckSpecificEvent(ev)
        Assert.True(DifferingPixels(f.Screeny.OwnBitmap, before, New Rectangle(g.ScreenWidth \ 2 - 100, g.ScreenHeight \ 2 - 30, 201, 51)) > 20)
    End Sub

    ''' <summary>How many pixels of r differ between the two bitmaps.</summary>
    Friend Shared Function DifferingPixels(ByVal a As Bitmap, ByVal b As Bitmap, ByVal r As Rectangle) As Integer
        Dim differ As Integer = 0
        For x As Integer = r.Left To r.Right - 1
            For y As Integer = r.Top To r.Bottom - 1
                If a.GetPixel(x, y) <> b.GetPixel(x, y) Then differ += 1
            Next
        Next
        Return differ
    End Function
End Class
