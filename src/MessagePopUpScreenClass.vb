''' <summary>
''' A popup over the stored screen, which stays visible (dimmed) underneath. EditObj.PopupValue
''' chooses the window: 0 report (BigMessageWindowClass), 1 hex selection (MapSelectWindowClass),
''' 7 combat (CombatResultWindowClass2), 10 question (FlexMessageWindowClass), 22 attack
''' (CombatSelectWindowClass), 27 battlegroup (BattlegroupWindowClass), 40 PBEM++ registration
''' (RegisterPopup), 41 credits, 42 message (ATFlexMessageWindowClass), 43 ranged-attack firers
''' (ArtSelectWindowClass); 2 card, 3 unit for a card, 4 officer, 5 bridge/road result, 6 troop type,
''' 8 combat detail, 14 back to research, 26 transport, 30 attackers on the map, 31 HQ change, 32
''' blow bridge, 33 build road or bridge and 35 auto-move (PopupOrderWindowClass); 15 runs EditObj.ServerCommand on a worker thread and shows its progress,
''' 21 shows EditObj.UDSpopupText. A value with no window closes again on the first tick.
''' </summary>
Public Class MessagePopUpScreenClass
    Inherits ScreenClass
    Dim ServerThread As Threading.Thread
    Dim UdsOption As Boolean

    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND1BRADATRO, tformref)
        Dim g As Graphics = Graphics.FromImage(OwnBackground)
        If Not IsNothing(tformref.StoredScreeny) Then DrawMod.DrawSimple(g, tformref.StoredScreeny.Paint(), 0, 0)
        DrawMod.DrawBlock(g, 0, 0, ScreenWidth, ScreenHeight, 0, 0, 0, 96)
        g.Dispose()
        Dim w, h As Integer
        Select Case EditObj.PopupValue
            Case 0 : AddCentered(New BigMessageWindowClass(tgame), 960, 750)
            Case 1 : AddCentered(New MapSelectWindowClass(tgame), 1024, 768)
            Case 7 : AddCentered(New CombatResultWindowClass2(tgame, 700), 1010, 700)
            Case 10 : AddCentered(New FlexMessageWindowClass(tgame), 600, 200)
            Case 22 : AddCentered(New CombatSelectWindowClass(tgame), 1280, 768)
            Case 27 : AddCentered(New BattlegroupWindowClass(tgame), 1000, 760)
            Case 40 : AddCentered(New RegisterPopup(tgame), 600, 480)
            Case 41 : AddCentered(New ATCreditsInfoWindowClass(tgame), 880, 680)
            Case 42 : AddCentered(New ATFlexMessageWindowClass(tgame), 800, 200)
            Case 43 : AddCentered(New ArtSelectWindowClass(tgame), 680, 380)
            Case 2 To 6, 8, 14, 26, 30 To 33, 35 : AddCentered(New PopupOrderWindowClass(tgame, EditObj.PopupValue), PopupOrderWindowClass.W, PopupOrderWindowClass.H)
            Case 15
                EditObj.ServerOrderCancel = False
                EditObj.ServerExactErrorCode = 0
                Dim server As New ServerClass(tgame)
                ServerThread = New Threading.Thread(AddressOf server.Go)
                ServerThread.Start()
            Case 21
                AddCentered(NewUdsWindow(tgame, EditObj.UDSpopupText, w, h), w, h)
                UdsOption = HasOption(EditObj.UDSpopupText)
        End Select
    End Sub

    ''' <summary>
    ''' A window showing UDS page text (its UDSPartClass is sub-part 0), w x h or, with w 0, sized
    ''' to the text.
    ''' </summary>
    Public Shared Function NewUdsWindow(ByVal game As GameClass, ByVal text As String, ByRef w As Integer, ByRef h As Integer) As WindowClass
        If w < 1 Then
            Dim measure As New UDSPartClass(game, 0, 0, text, Nothing, 0, 0, True, True, False, False, False, False)
            w = Math.Min(game.ScreenWidth, Math.Max(200, measure.DoJustCheckWidth()))
            h = Math.Min(game.ScreenHeight, Math.Max(100, measure.DoJustCheckHeight(False)))
        End If
        Dim win As New WindowClass(game, w, h, 8, game.BACKGROUND2BRADATRO)
        win.AddSubPart(New UDSPartClass(game, w, h, text, win.OwnBitmap, 0, 0, True, False, False, False, False, False), 0, 0, w, h, 0)
        Return win
    End Function

    ''' <summary>True when the UDS text holds an option the player can click.</summary>
    Public Shared Function HasOption(ByVal text As String) As Boolean
        Dim dat As New DynamicData(text)
        For i As Integer = 0 To dat.elementCounter
            If dat.element(i).type = DynamicType.OptionField Then Return True
        Next
        Return False
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Dim res As New ScreenReturnClass
        If EditObj.PopupValue = 15 Then
            ' A click cancels a running exchange, or closes the finished one.
            If ServerThread.IsAlive Then EditObj.ServerOrderCancel = True Else res.ClosePopUp = True
            Return res
        End If
        If EditObj.PopupValue = 21 Then
            ' An option runs its event; new popup text from it opens in place of this one.
            Dim ev As Integer = 0
            If WindowAt(x, y) = 0 Then ev = WindowList(0).SubPartList(0).Click(x - WindowX(0), y - WindowY(0), b)
            If ev > 0 Then
                EditObj.UDSpopupText = ""
                Game.EventRelatedObj.DoCheckSpecificEvent(ev, 0, 0, 0, 0, 0, 0, 0, 0, False)
                If EditObj.UDSpopupText.Length > 1 Then res.OpenPopUp = True : res.NewScreen = 14 : Return res
            End If
            res.ClosePopUp = ev > 0 Or Not UdsOption
            res.flag = True
            Return res
        End If
        Return MyBase.HandleMouseClick(x, y, b)
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        If (EditObj.PopupValue = 15 Or EditObj.PopupValue = 21) And (nr = 27 Or nr = 13 Or nr = 32) Then Return HandleMouseClick(-1, -1, 1)
        Return MyBase.HandleKeyPress(nr)
    End Function

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim res As ScreenReturnClass = MyBase.HandleTimer()
        If WindowCounter = -1 And EditObj.PopupValue <> 15 Then res.ClosePopUp = True
        If EditObj.PopupValue = 15 Then res.flag = True
        Return res
    End Function

    ''' <summary>Popup 15 shows the server's progress text in a box over the screen.</summary>
    Public Overrides Function Paint(Optional ByVal onlyToolTip As Boolean = False) As Bitmap
        Dim bmp As Bitmap = MyBase.Paint(onlyToolTip)
        If EditObj.PopupValue <> 15 Then Return bmp
        Dim g As Graphics = Graphics.FromImage(bmp)
        Dim x As Integer = (ScreenWidth - 600) \ 2, y As Integer = (ScreenHeight - 300) \ 2
        DrawMod.DrawBlock(g, x, y, 600, 300, 0, 0, 0, 255)
        Dim s As String = EditObj.ServerTextBuffer & vbCrLf & If(ServerThread.IsAlive, "Click to cancel.", ServerClass.ResultText(EditObj) & vbCrLf & vbCrLf & "Click to continue.")
        g.DrawString(s, Game.BradatroFont4, Brushes.White, New RectangleF(x + 20, y + 20, 560, 260))
        g.Dispose()
        Return bmp
    End Function
End Class
