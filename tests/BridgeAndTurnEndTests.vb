Imports System.Reflection

''' <summary>
''' The end of a PBEM++ turn on this machine, the DC2 AI's engineers at a broken bridge and the
''' answer of the build popup, each through the game's own routines.
''' </summary>
Public Class BridgeAndTurnEndTests
    <Fact>
    Public Sub PbemEndTurnEndsAtTheMainMenuOnceTheUploadPopupCloses()
        Dim url As String = ""
        Dim server As PbemServer.PbemServer = ServerClassTests.StartServer(url)
        Try
            Dim f As Form1 = ScreenTests.Started()
            Dim g As GameClass = DrawMod.TGame
            ' Logged in as the tests begin: the stand-in refuses the login step itself.
            g.EditObj.PbemServerUrl = url
            g.EditObj.PbemUserName = "alice"
            g.EditObj.ServerCookieValue = "login=alice;"
            g.Data = TestGame.NewGame().Data
            DrawMod.TGame = g
            g.Data.PbemGameID = 7
            g.Data.InTurn = True
            f.Screeny = New PlayScreenClass2(g, f)
            ScreenTests.Click(f, g.ScreenWidth - 360, 15) ' End turn
            ScreenTests.Tick(f) ' the upload popup
            Assert.Equal(15, g.EditObj.PopupValue)
            CType(GetType(MessagePopUpScreenClass).GetField("ServerThread", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f.Screeny), Threading.Thread).Join(10000)
            ScreenTests.Click(f, 0, 0) ' closes it
            Assert.IsAssignableFrom(Of FirstScreenClass)(f.Screeny)
            Assert.Equal(-1, f.Screeny.WindowCounter) ' the menu rows, no setup over them
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub DC2AIEngineerBuildsTheBrokenBridgeItWasSentTo()
        Dim g As GameClass = NewGame(12, 10, 6)
        g.Data.UseAI = 2
        g.Data.RegimeObj(0).AI = True
        g.Data.AddLocType()
        g.Data.LocTypeObj(0).isSupplySource = True
        g.Data.AddLoc(1, 5, 0)
        g.Data.LocObj(0).Type = 0
        g.Data.MapObj(0).HexObj(1, 5).Location = 0
        g.Data.MapObj(0).HexObj(1, 5).VP = 10
        g.Data.MapObj(0).HexObj(5, 7).RoadType(1) = 0
        g.Data.MapObj(0).HexObj(5, 7).RiverType(1) = 0
        g.Data.RuleVar(503) = 0 ' engineers may build
        AddTroops(g, 5, 4, 0, 60)
        AddTroops(g, 6, 4, 1, 10)
        g.Data.AddSFType(True)
        g.Data.SFTypeObj(1).AIRoleScore(5) = 100 ' an engineer
        Dim engineer As Integer = AddTroops(g, 2, 8, 0, 5)
        g.Data.SFObj(g.Data.UnitObj(engineer).SFList(0)).Type = 1
        g.Data.SFObj(g.Data.UnitObj(engineer).SFList(0)).EP = 20

        g.DC2AIObj.ExecuteAI()

        Assert.True(g.Data.MapObj(0).HexObj(5, 7).Bridge(1))
    End Sub

    <Fact>
    Public Sub BuildPopupAnswersWithWhatWasBuiltAndItsCost()
        Dim t As GameClass = NewGame()
        Dim a As Integer = AddTroops(t, 2, 2, 0, 10)
        t.Data.SFObj(t.Data.UnitObj(a).SFList(0)).EP = 20
        t.Data.MapObj(0).HexObj(2, 2).RiverType(0) = 0
        t.Data.RuleVar(503) = 0 ' engineers may build
        t.Data.LandscapeTypeObj(0).RoadCostModifier = 1 ' a bridge costs 10 EP
        Dim f As Form1 = ScreenTests.Started()
        Dim g As GameClass = DrawMod.TGame
        g.Data = t.Data
        g.Data.RuleVar(839) = 1
        f.Screeny = New PlayScreenClass2(g, f)
        g.CornerX = 0
        g.CornerY = 0
        ScreenTests.Click(f, 2 * 53 + 26, 2 * 48 + 24) ' the unit's hex
        ScreenTests.Click(f, g.ScreenWidth - 320 - 4 * 84 + 40, 15) ' Unit
        Dim side As WindowClass = f.Screeny.GetWindow(GetType(RightSideBar))
        ClickPart(f, side, CInt(GetType(RightSideBar).GetField("infraButtonId", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(side)))
        Dim ok As New Timer With {.Interval = 50}
        AddHandler ok.Tick, Sub()
                                For Each frm As Form In Application.OpenForms
                                    If TypeOf frm Is Form3 Then frm.DialogResult = DialogResult.OK : Exit For
                                Next
                            End Sub
        ok.Start()
        Dim w As WindowClass = f.Screeny.WindowList(0)
        ClickPart(f, w, CType(GetType(PopupOrderWindowClass).GetField("RowId", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(w), List(Of Integer))(0)) ' toward the river's side
        ok.Stop()
        ScreenTests.Tick(f) ' the side bar takes up the outcome: the result popup
        Dim lines As List(Of String) = CType(GetType(PopupOrderWindowClass).GetField("Lines", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f.Screeny.WindowList(0)), List(Of String))
        Assert.Equal("Bridge constructed! Cost was 10 engineer points.", lines(0))
    End Sub

    ''' <summary>Clicks the middle of window win's sub-part with handle id on the screen shown.</summary>
    Private Shared Sub ClickPart(ByVal f As Form1, ByVal win As WindowClass, ByVal id As Integer)
        Dim w As Integer = Array.IndexOf(f.Screeny.WindowList, win), p As Integer = win.SubpartNr(id)
        ScreenTests.Click(f, f.Screeny.WindowX(w) + win.SubPartX(p) + win.SubPartW(p) \ 2, f.Screeny.WindowY(w) + win.SubPartY(p) + win.SubPartH(p) \ 2)
    End Sub
End Class
