''' <summary>
''' Builds and runs the main in-game screen. The constructor lays out the child windows: resource
''' bar, main panel, optional second panel, centre window, info strip, order strip and a swappable
''' bottom panel, choosing some of them from Game.EditObj.CameFrom, Layout, ProdFlap and OrderType.
''' Mouse, timer and key handlers pass each event to child windows and then act on the command list
''' each window returns. Some commands switch or pop up a screen and return at once; others refresh,
''' remove or add windows in the slots held by the W* handle fields. The two top-right hot spots for
''' minimize and quit are checked before any window sees a click.
''' </summary>
Public Class PlayScreenClass
    Inherits ScreenClass
    ''' <summary>
    ''' Handle returned by AddWindow for the main panel placed at x = ScreenWidth - 220; reassigned
    ''' whenever an add command with code 18 rebuilds that panel.
    ''' </summary>
    Dim WLeft As Int32
    ''' <summary>
    ''' Handle for the second panel at the left edge; it is only assigned when EditObj.Layout is 1.
    ''' </summary>
    Dim Wleft2 As Int32
    ''' <summary>
    ''' Handle for the large centre window under the resource bar; depending on the last add command
    ''' for this slot it holds MapWindowClass, BigMiniMapWindowClass or ProdFlapWindowClass.
    ''' </summary>
    Dim WRight As Int32
    ''' <summary>
    ''' Handle for the bottom panel, whose class is swapped by add commands (ProdWindowClass,
    ''' BuildWindowClass, PrefsWindowClass, PlayExtraWindowClass and others).
    ''' </summary>
    Dim WDown As Int32
    ''' <summary>
    ''' Handle for the 40-pixel order strip at ScreenHeight - 250.
    ''' </summary>
    Dim WOrder As Int32
    ''' <summary>
    ''' Handle for the 20-pixel info strip at ScreenHeight - 270; every event handler that processes
    ''' command data 29 refreshes this window.
    ''' </summary>
    Dim WUp As Int32
    ''' <summary>
    ''' Handle for the 35-pixel resource bar along the top edge.
    ''' </summary>
    Dim WRes As Int32
    ''' <summary>
    ''' Horizontal offset that centres a 1024-wide panel; on a 1280-wide screen it is (1280 - 1024)
    ''' / 2 = 128, and on an 800-wide screen it goes negative (-112).
    ''' </summary>
    Dim OffSetX As Int32
    ''' <summary>
    ''' Vertical offset that centres a 768-high panel; it is only used to place
    ''' OldResearchWindowClass, and on a 1024-high screen it is 128.
    ''' </summary>
    Dim OffSetY As Int32
    ''' <summary>
    ''' Windows are added in this order, which fixes their index and so which one a click reaches
    ''' first. Vertically the stack is resource bar 0..35, centre 35..H-270, info H-270..H-250,
    ''' order H-250..H-210, and bottom panel from H-210 or H-200 to H. For H = 1024 the centre
    ''' window runs from 35 to 754.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass, ByVal tformref As Form1)
        MyBase.New(tgame, tgame.BACKGROUND1BRADATRO, tformref)
        AllowRightMouse = True
        Game.AIThreadRunning = False
        ' The / operator yields a Double, and assigning it to Int32 rounds to the nearest integer
        ' with ties going to even, so a one-pixel surplus such as 1025 - 1024 gives 0.5, which
        ' becomes 0.
        OffSetX = (Game.ScreenWidth - 1024) / 2
        OffSetY = (Game.ScreenHeight - 768) / 2
        ' CameFrom value 25 fills the bottom slot with ProdWindowClass, fed from TempProdList1..3
        ' held in EditObj, instead of the default bottom panel.
        If Game.EditObj.CameFrom = 25 Then
            ' If the selected hex has Location -1, the selection is moved to the hex stored in
            ' OrderX/OrderY before any window below is constructed, so the new windows see the
            ' corrected selection.
            If Game.Data.MapObj(Game.EditObj.MapSelected).HexObj(Game.SelectX, Game.SelectY).Location = -1 Then
                Game.SelectX = Game.EditObj.OrderX
                Game.SelectY = Game.EditObj.OrderY
            End If
            ' This production panel is 1000 wide at OffSetX, while the add commands later build
            ' bottom panels 1024 wide.
            WDown = AddWindow(New ProdWindowClass(tgame, OwnBackground, OffSetX, Game.ScreenHeight - 200, tgame.EditObj.TempProdList1, tgame.EditObj.TempProdList2, tgame.EditObj.TempProdList3), OffSetX, Game.ScreenHeight - 200, 1000, 200)
            ' With ProdFlap set, a full-width ProdFlapWindowClass takes the centre slot, and
            ' neither the main panel nor the second panel is created in this branch.
            If Game.EditObj.ProdFlap Then
                WRight = AddWindow(New ProdFlapWindowClass(tgame, 305, OwnBackground, 0, 0, -1, -1, -1), 0, 35, Game.ScreenWidth, Game.ScreenHeight - 305)
            Else
                ' The main panel runs down the right side, 220 wide, and ends at ScreenHeight -
                ' 270, where the info strip starts.
                WLeft = AddWindow(New PlayMainWindowClass(tgame, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)
                ' Layout 1 adds a second 220-wide panel on the left, so the map starts at x = 220
                ' and loses 440 pixels of width instead of 220; on a 1280-wide screen the map is
                ' 840 wide instead of 1060.
                If Game.EditObj.Layout = 1 Then
                    Wleft2 = AddWindow(New PlaySecondMainWindowClass(tgame, 0), 0, 35, 220, Game.ScreenHeight - 305)
                End If
                If Game.EditObj.Layout = 1 Then
                    WRight = AddWindow(New MapWindowClass(tgame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)
                Else
                    WRight = AddWindow(New MapWindowClass(tgame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)
                End If
            End If
            ' The info strip spans the full width directly below the centre windows, which end at
            ' ScreenHeight - 270.
            WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 270, Game.ScreenWidth, 20)
            ' The resource bar covers the full width when OrderType is 24 or ProdFlap is set.
            ' Otherwise it stops 220 pixels short, ending where the right-hand main panel begins;
            ' that panel also starts at y = 0. VB Or evaluates both operands here.
            If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap Then
                WRes = AddWindow(New ResourceWindowClass(tgame, 220), 0, 0, Game.ScreenWidth, 35)
            Else
                WRes = AddWindow(New ResourceWindowClass(tgame, 0), 0, 0, Game.ScreenWidth - 220, 35)
            End If
            WOrder = AddWindow(New OrderWindowClass(tgame), 0, Game.ScreenHeight - 250, Game.ScreenWidth, 40)
            ' CameFrom is cleared here and again after the If block, so the next construction of
            ' this screen takes the default branch unless CameFrom is set anew.
            Game.EditObj.CameFrom = -1
        ElseIf Game.EditObj.CameFrom = 65 Then
            WDown = AddWindow(New SFDesignWindowClass(tgame, OwnBackground, OffSetX, Game.ScreenHeight - 200, tgame.EditObj.TempProdList1, tgame.EditObj.TempProdList2), OffSetX, Game.ScreenHeight - 200, 1000, 200)
            WLeft = AddWindow(New PlayMainWindowClass(tgame, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)
            If Game.EditObj.Layout = 1 Then
                Wleft2 = AddWindow(New PlaySecondMainWindowClass(tgame, 0), 0, 35, 220, Game.ScreenHeight - 305)
            End If
            If Game.EditObj.Layout = 1 Then
                WRight = AddWindow(New MapWindowClass(tgame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)
            Else
                WRight = AddWindow(New MapWindowClass(tgame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)
            End If
            WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 270, Game.ScreenWidth, 20)
            If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap Then
                WRes = AddWindow(New ResourceWindowClass(tgame, 220), 0, 0, Game.ScreenWidth, 35)
            Else
                WRes = AddWindow(New ResourceWindowClass(tgame, 0), 0, 0, Game.ScreenWidth - 220, 35)
            End If
            WOrder = AddWindow(New OrderWindowClass(tgame), 0, Game.ScreenHeight - 250, Game.ScreenWidth, 40)
            Game.EditObj.CameFrom = -1
        Else

            ' In the default path, CameFrom 45 opens the preferences panel. Any other value gives
            ' PlayExtraWindowClass, which is 210 high and full width instead of a centred
            ' 1024-wide panel.
            If Game.EditObj.CameFrom = 45 Then
                ' The X argument is computed the same way as OffSetX, so the preferences panel
                ' lands in the same centred column as the other bottom panels.
                WDown = AddWindow(New PrefsWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), (Game.ScreenWidth - 1024) / 2, Game.ScreenHeight - 200, 1024, 200)
            Else
                WDown = AddWindow(New PlayExtraWindowClass(tgame, OwnBackground, 0, Game.ScreenHeight - 210), 0, Game.ScreenHeight - 210, Game.ScreenWidth, 210)
            End If
            WLeft = AddWindow(New PlayMainWindowClass(tgame, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)
            If Game.EditObj.Layout = 1 Then
                Wleft2 = AddWindow(New PlaySecondMainWindowClass(tgame, 0), 0, 35, 220, Game.ScreenHeight - 305)
            End If
            If Game.EditObj.Layout = 1 Then
                WRight = AddWindow(New MapWindowClass(tgame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)
            Else
                WRight = AddWindow(New MapWindowClass(tgame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)
            End If
            WUp = AddWindow(New InfoWindowClass(tgame), 0, Game.ScreenHeight - 270, Game.ScreenWidth, 20)
            If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap Then
                WRes = AddWindow(New ResourceWindowClass(tgame, 220), 0, 0, Game.ScreenWidth, 35)
            Else
                WRes = AddWindow(New ResourceWindowClass(tgame, 0), 0, 0, Game.ScreenWidth - 220, 35)
            End If
            WOrder = AddWindow(New OrderWindowClass(tgame), 0, Game.ScreenHeight - 250, Game.ScreenWidth, 40)

        End If

        ' This line leaves CameFrom at -1 after every branch, including the default one, which
        ' does not clear it itself.
        Game.EditObj.CameFrom = -1

    End Sub
    ''' <summary>
    ''' Routes a click to the top-right hot spots first, then to a child window. Only the first
    ''' window in index order whose interior strictly contains the point receives the click, with
    ''' coordinates made relative to its top-left corner. Its returned commands are then applied in
    ''' list order, and the method returns without trying later windows.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Int32, ByVal y As Int32, ByVal b As Int32) As ScreenReturnClass
        Dim tempreturn As New ScreenReturnClass
        ' This is the minimize hot spot: x strictly between ScreenWidth - 52 and ScreenWidth - 28,
        ' in the top 25 rows. On a 1280-wide screen that is x = 1229..1251. The click still falls
        ' through to the window dispatch below.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            Game.FormRef.WindowState = FormWindowState.Minimized
        End If

        ' This is the quit hot spot just to the right: x = 1253..1275 on a 1280-wide screen. Only
        ' a Yes answer to the message box replaces the game state; a No answer lets the click
        ' continue to the windows.
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If MsgBox("Are you sure you want to exit your current game?", MsgBoxStyle.YesNo, "Decisive Campaigns : Ardennes") = MsgBoxResult.Yes Then
                ' A fresh DataClass and an EditClass reloaded from editobj.txt under AppPath
                ' replace the current game. UseAI is then read from the new DataClass, so the AI
                ' reset depends on that object's initial value rather than on the game being left.
                Game.Data = New DataClass(25, 25, False)
                Game.EditObj = New EditClass(Game.AppPath & "editobj.txt")
                If Game.Data.UseAI = 1 Then Game.NewAIObj.LastRegime = -1
                Game.EditObj.ShowInitialMenu = True
                ' Setting NewScreen to 1, with ShowInitialMenu set, hands control to another
                ' screen; no child window sees this click.
                tempreturn.NewScreen = 1
                Return tempreturn
            End If
        End If

        ' WindowCounter is the index of the last window, so -1 means there are no windows and an
        ' empty ScreenReturnClass is returned.
        If WindowCounter > -1 Then
            Dim counter As Int32
            Dim counter2 As Int32

            For counter = 0 To WindowCounter
                ' Strict comparisons exclude border pixels, unlike HandleMouseMove, which uses
                ' inclusive bounds. A click exactly on a window's left or top edge does not reach
                ' that window through this test.
                If x > WindowX(counter) And x < WindowX(counter) + WindowW(counter) And _
                y > WindowY(counter) And y < WindowY(counter) + WindowH(counter) Then
                    Dim wret As WindowReturnClass = WindowList(counter).HandleMouseClick(x - WindowX(counter), y - WindowY(counter), b)
                    ' The window's returned flag replaces its stored repaint flag.
                    WindowFlag(counter) = wret.Flag
                    ' Counter is the index of the last command, so 0 means there is one command
                    ' and -1 means there are none.
                    If wret.Counter > -1 Then
                        For counter2 = 0 To wret.Counter
                            ' Command type 3 asks for a screen change. Returning at once skips any
                            ' commands after it in the list, including removals and additions.
                            If wret.CommandType(counter2) = 3 Then
                                tempreturn.NewScreen = wret.CommandData(counter2)
                                Return tempreturn
                            End If
                            ' Type 5 sets OpenPopUp and passes CommandData as the screen to open.
                            If wret.CommandType(counter2) = 5 Then
                                tempreturn.OpenPopUp = True
                                tempreturn.NewScreen = wret.CommandData(counter2)
                                Return tempreturn
                            End If
                            ' Type 6 sets ClosePopUp with NewScreen 0 and also returns at once.
                            If wret.CommandType(counter2) = 6 Then
                                tempreturn.ClosePopUp = True
                                tempreturn.NewScreen = 0
                                Return tempreturn
                            End If
                            ' Type 4 refreshes a slot without replacing it. CommandData selects
                            ' the slot, and several codes share one: 20, 25, 30, 35, 39, 40, 61
                            ' and 63 all refresh the bottom panel. Each match calls DoRefresh on
                            ' the window resolved through GetNr and raises its repaint flag. Codes
                            ' that match nothing are ignored.
                            If wret.CommandType(counter2) = 4 Then
                                ' Code 18 refreshes both side panels together.
                                If wret.CommandData(counter2) = 18 Then
                                    WindowList(GetNr(WLeft)).DoRefresh()
                                    WindowFlag(GetNr(WLeft)) = True
                                    WindowList(GetNr(Wleft2)).DoRefresh()
                                    WindowFlag(GetNr(Wleft2)) = True
                                End If
                                ' Code 40 refreshes the bottom panel, whichever class currently
                                ' fills it.
                                If wret.CommandData(counter2) = 40 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                End If
                                If wret.CommandData(counter2) = 20 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                End If
                                ' Codes 12, 52 and 53 all refresh the centre slot, whichever of
                                ' its three classes is currently there.
                                If wret.CommandData(counter2) = 12 Then
                                    WindowList(GetNr(WRight)).DoRefresh()
                                    WindowFlag(GetNr(WRight)) = True
                                End If
                                If wret.CommandData(counter2) = 53 Then
                                    WindowList(GetNr(WRight)).DoRefresh()
                                    WindowFlag(GetNr(WRight)) = True
                                End If
                                If wret.CommandData(counter2) = 52 Then
                                    WindowList(GetNr(WRight)).DoRefresh()
                                    WindowFlag(GetNr(WRight)) = True
                                End If
                                ' Code 44 is the only one that refreshes the order strip, and code
                                ' 66 is the only one that refreshes the resource bar.
                                If wret.CommandData(counter2) = 44 Then
                                    WindowList(GetNr(WOrder)).DoRefresh()
                                    WindowFlag(GetNr(WOrder)) = True
                                End If
                                If wret.CommandData(counter2) = 39 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                End If
                                If wret.CommandData(counter2) = 29 Then
                                    WindowList(GetNr(WUp)).DoRefresh()
                                    WindowFlag(GetNr(WUp)) = True
                                End If
                                If wret.CommandData(counter2) = 66 Then
                                    WindowList(GetNr(WRes)).DoRefresh()
                                    WindowFlag(GetNr(WRes)) = True
                                End If
                                If wret.CommandData(counter2) = 25 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                End If
                                If wret.CommandData(counter2) = 30 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                End If

                                If wret.CommandData(counter2) = 35 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                End If
                                If wret.CommandData(counter2) = 61 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                End If
                                If wret.CommandData(counter2) = 63 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                End If

                            End If
                            ' Type 1 removes the window in a slot. RemoveWindow takes the handle
                            ' field, and a type 2 add reassigns that field, so when one list
                            ' carries both for the same slot the removal must come first.
                            ' Reversed, the new window would be removed and the old one kept.
                            If wret.CommandType(counter2) = 1 Then
                                If wret.CommandData(counter2) = 3 Then
                                    RemoveWindow(WRight)
                                End If
                                ' Codes 8 and 66 both remove the resource bar.
                                If wret.CommandData(counter2) = 8 Or wret.CommandData(counter2) = 66 Then
                                    RemoveWindow(WRes)
                                End If
                                ' Code 2 removes both side panels together.
                                If wret.CommandData(counter2) = 2 Then
                                    RemoveWindow(WLeft)
                                    RemoveWindow(Wleft2)
                                End If
                                ' Code 5 removes the bottom panel, whichever class it holds.
                                If wret.CommandData(counter2) = 5 Then
                                    RemoveWindow(WDown)
                                End If
                            End If
                            ' Type 2 adds a window and stores its handle in the slot field.
                            ' Bottom-slot classes go at OffSetX, 1024 wide and 200 high. The
                            ' exceptions are PlayExtraWindowClass, at full width and 210 high, and
                            ' OldResearchWindowClass, at OffSetX, OffSetY and 1024 by 768.
                            If wret.CommandType(counter2) = 2 Then
                                ' Code 18 rebuilds the main panel and, under Layout 1, the second
                                ' panel, with the same geometry the constructor uses.
                                If wret.CommandData(counter2) = 18 Then
                                    WLeft = AddWindow(New PlayMainWindowClass(Game, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)
                                    If Game.EditObj.Layout = 1 Then
                                        Wleft2 = AddWindow(New PlaySecondMainWindowClass(TGame, 0), 0, 35, 220, Game.ScreenHeight - 305)
                                    End If
                                End If
                                ' Code 12 puts a MapWindowClass back in the centre slot, sized by
                                ' the current Layout value.
                                If wret.CommandData(counter2) = 12 Then
                                    If Game.EditObj.Layout = 1 Then
                                        WRight = AddWindow(New MapWindowClass(TGame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)
                                    Else
                                        WRight = AddWindow(New MapWindowClass(TGame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)
                                    End If
                                End If
                                ' Code 53 fills the centre slot with the big minimap across the
                                ' full screen width, without leaving room for the side panels.
                                If wret.CommandData(counter2) = 53 Then
                                    WRight = AddWindow(New BigMiniMapWindowClass(Game, 305, 0), 0, 35, Game.ScreenWidth, Game.ScreenHeight - 305)
                                End If
                                ' Code 52 fills the centre slot with ProdFlapWindowClass, the same
                                ' full-width window the constructor uses when ProdFlap is set.
                                If wret.CommandData(counter2) = 52 Then
                                    WRight = AddWindow(New ProdFlapWindowClass(TGame, 305, OwnBackground, 0, 0, -1, -1, -1), 0, 35, Game.ScreenWidth, Game.ScreenHeight - 305)
                                End If
                                ' Code 66 rebuilds the resource bar and re-reads OrderType and
                                ' ProdFlap, so its width follows the current state rather than the
                                ' state at construction.
                                If wret.CommandData(counter2) = 66 Then
                                    If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap Then
                                        WRes = AddWindow(New ResourceWindowClass(TGame, 220), 0, 0, Game.ScreenWidth, 35)
                                    Else
                                        WRes = AddWindow(New ResourceWindowClass(TGame, 0), 0, 0, Game.ScreenWidth - 220, 35)
                                    End If
                                End If
                                ' Code 25 creates ProdWindowClass with -1 for all three lists,
                                ' where the constructor passes the temporary lists from EditObj.
                                If wret.CommandData(counter2) = 25 Then
                                    WDown = AddWindow(New ProdWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If
                                If wret.CommandData(counter2) = 48 Then
                                    WDown = AddWindow(New BuildWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If
                                If wret.CommandData(counter2) = 28 Then
                                    WDown = AddWindow(New NewUnitWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If
                                If wret.CommandData(counter2) = 59 Then
                                    WDown = AddWindow(New NewUnit2WindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If
                                If wret.CommandData(counter2) = 30 Then
                                    WDown = AddWindow(New TransferWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If
                                If wret.CommandData(counter2) = 61 Then
                                    WDown = AddWindow(New OfficerPoolWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If
                                If wret.CommandData(counter2) = 63 Then
                                    WDown = AddWindow(New ChangeModelWindowClass2(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If
                                If wret.CommandData(counter2) = 51 Then
                                    WDown = AddWindow(New AirSupplyWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If

                                If wret.CommandData(counter2) = 35 Then
                                    WDown = AddWindow(New StrategicWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If
                                ' Code 20 brings back PlayExtraWindowClass at x = 0 with full
                                ' width and 210 height, the same rectangle as the constructor's
                                ' default branch.
                                If wret.CommandData(counter2) = 20 Then
                                    WDown = AddWindow(New PlayExtraWindowClass(Game, OwnBackground, 0, Game.ScreenHeight - 210), 0, Game.ScreenHeight - 210, Game.ScreenWidth, 210)


                                End If
                                ' Code 45 opens PrefsWindowClass in the standard centred bottom
                                ' rectangle.
                                If wret.CommandData(counter2) = 45 Then


                                    WDown = AddWindow(New PrefsWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If
                                ' Code 37 opens OldResearchWindowClass in the centred 1024 by 768
                                ' area. On a 1280 by 1024 screen that leaves a 128-pixel margin on
                                ' every side.
                                If wret.CommandData(counter2) = 37 Then
                                    WDown = AddWindow(New OldResearchWindowClass(Game), OffSetX, OffSetY, 1024, 768)
                                End If
                                ' Code 65 creates SFDesignWindowClass with -1 for both lists,
                                ' where the constructor passes TempProdList1 and TempProdList2.
                                If wret.CommandData(counter2) = 65 Then 'SF
                                    WDown = AddWindow(New SFDesignWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If
                                If wret.CommandData(counter2) = 39 Then
                                    WDown = AddWindow(New DipWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                End If

                            End If
                        Next counter2
                    End If
                    ' The clicked window's flag becomes the screen's redraw flag, and later
                    ' windows in the list are not tried.
                    tempreturn.flag = wret.Flag
                    Return tempreturn
                End If
            Next counter
            ' No window contains the point, so nothing is reported as changed.
            tempreturn.flag = False
            Return tempreturn

        Else
            ' With no windows, the default ScreenReturnClass is returned unchanged.
            Return tempreturn
        End If

    End Function
    ''' <summary>
    ''' Tracks hover on the two hot spots and forwards the move to the first window whose bounds,
    ''' edges included, contain the pointer. The returned flag is True when a hot spot gains or
    ''' loses hover, the window asks for a repaint, an overlay is cleared or the info strip is
    ''' refreshed.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Int32, ByVal y As Int32) As ScreenReturnClass
        Dim tempreturn As New ScreenReturnClass
        ' doMinimize and doQuit change only on entering or leaving a hot spot, so repeated moves
        ' over the same spot do not set the flag each time.
        If x > Game.ScreenWidth - 52 And x < Game.ScreenWidth - 28 And y < 25 Then
            If doMinimize = False Then
                doMinimize = True
                tempreturn.flag = True
            End If
        Else
            If doMinimize Then
                doMinimize = False
                tempreturn.flag = True
            End If
        End If
        If x > Game.ScreenWidth - 28 And x < Game.ScreenWidth - 4 And y < 25 Then
            If doQuit = False Then
                doQuit = True
                tempreturn.flag = True
            End If
        Else
            If doQuit Then
                doQuit = False
                tempreturn.flag = True
            End If
        End If
        If WindowCounter > -1 Then
            Dim counter As Int32
            Dim counter2 As Int32

            For counter = 0 To WindowCounter
                ' Bounds are inclusive here, so a point on a window's border reaches it on a move
                ' but not on a click.
                If x >= WindowX(counter) And x <= WindowX(counter) + WindowW(counter) And _
                y >= WindowY(counter) And y <= WindowY(counter) + WindowH(counter) Then
                    ' Coordinates are made relative to the window's top-left corner before the
                    ' window sees them.
                    Dim tempwret As WindowReturnClass = WindowList(counter).HandleMouseMove(x - WindowX(counter), y - WindowY(counter))
                    WindowFlag(counter) = tempwret.Flag
                    ' LastOverlayWindow holds the WindowID, not the list index, of the window that
                    ' last reported an overlay; a value above 0 means one is recorded. When the
                    ' pointer is over a different window, the old overlay is cleared first. The
                    ' current window becomes the recorded owner only if it also reports Overlay.
                    If tempwret.Overlay Or LastOverlayWindow > 0 Then
                        If LastOverlayWindow > 0 And LastOverlayWindow <> WindowID(counter) Then
                            ClearOverlaySpecificWindow(LastOverlayWindow)
                        End If
                        If tempwret.Overlay Then
                            LastOverlayWindow = WindowID(counter)
                        End If


                    End If
                    ' During a move, only command type 4 with data 29 is acted on. It refreshes
                    ' the info strip and returns at once; all other commands from a move are
                    ' ignored.
                    If tempwret.Counter > -1 Then
                        For counter2 = 0 To tempwret.Counter
                            If tempwret.CommandType(counter2) = 4 And tempwret.CommandData(counter2) = 29 Then
                                WindowList(GetNr(WUp)).DoRefresh()
                                WindowFlag(GetNr(WUp)) = True
                                tempreturn.flag = True
                                Return tempreturn

                            End If
                        Next counter2
                    End If
                    ' A True flag from a hot-spot change is kept; otherwise the window's own flag
                    ' is used.
                    If Not tempreturn.flag Then tempreturn.flag = tempwret.Flag
                    Return tempreturn
                End If
            Next counter
            ' When the pointer is over no window, any recorded overlay is cleared and the flag is
            ' set so the screen redraws.
            If LastOverlayWindow > 0 Then ClearOverlaySpecificWindow(LastOverlayWindow) : tempreturn.flag = True

            Return tempreturn

        Else
            ' With no windows, only the hot-spot hover changes above can set the flag.
            Return tempreturn
        End If

    End Function
    ''' <summary>
    ''' Polls the timer of every window, from the last index down to the first, rather than stopping
    ''' at one window. Commands are examined only when that window's timer returned Flag True. A
    ''' subset is handled: screen switches and pop-ups, refreshes of the bottom, main and centre
    ''' slots, removals of the centre, side and bottom slots, and adding StrategicWindowClass.
    ''' </summary>
    Public Overrides Function HandleTimer() As ScreenReturnClass
        Dim tempreturn As New ScreenReturnClass
        Dim counter As Int32
        Dim counter2 As Int32
        If WindowCounter > -1 Then
            For counter = WindowCounter To 0 Step -1
                Dim wret As WindowReturnClass = WindowList(counter).handleTimer
                ' The stored flag is only raised, so a repaint requested earlier by another event
                ' is not cancelled by a quiet tick.
                If Not WindowFlag(counter) And wret.Flag Then WindowFlag(counter) = wret.Flag
                If wret.Flag Then
                    If wret.Counter > -1 Then
                        For counter2 = 0 To wret.Counter
                            ' A screen change returns at once, so windows with lower indexes are
                            ' not polled on this tick.
                            If wret.CommandType(counter2) = 3 Then
                                tempreturn.NewScreen = wret.CommandData(counter2)
                                Return tempreturn
                            End If
                            If wret.CommandType(counter2) = 5 Then
                                tempreturn.OpenPopUp = True
                                tempreturn.NewScreen = wret.CommandData(counter2)
                                Return tempreturn
                            End If
                            If wret.CommandType(counter2) = 6 Then
                                tempreturn.ClosePopUp = True
                                tempreturn.NewScreen = 0
                                Return tempreturn
                            End If
                            If wret.CommandType(counter2) = 4 Then
                                ' Unlike the click handler, each refresh here also sets the
                                ' screen's flag directly.
                                If wret.CommandData(counter2) = 20 Then
                                    WindowList(GetNr(WDown)).DoRefresh()
                                    WindowFlag(GetNr(WDown)) = True
                                    tempreturn.flag = True
                                End If
                                ' Code 18 refreshes only the main panel here; the second panel is
                                ' not refreshed from the timer.
                                If wret.CommandData(counter2) = 18 Then
                                    WindowList(GetNr(WLeft)).DoRefresh()
                                    WindowFlag(GetNr(WLeft)) = True
                                    tempreturn.flag = True
                                End If
                                If wret.CommandData(counter2) = 12 Then
                                    WindowList(GetNr(WRight)).DoRefresh()
                                    WindowFlag(GetNr(WRight)) = True
                                    tempreturn.flag = True
                                End If
                            End If
                            ' Removal codes match the click handler, except that the resource-bar
                            ' codes 8 and 66 are not handled on a tick.
                            If wret.CommandType(counter2) = 1 Then
                                If wret.CommandData(counter2) = 3 Then
                                    RemoveWindow(WRight)
                                    tempreturn.flag = True
                                End If
                                If wret.CommandData(counter2) = 2 Then
                                    RemoveWindow(WLeft)
                                    tempreturn.flag = True
                                    RemoveWindow(Wleft2)
                                    tempreturn.flag = True
                                End If
                                If wret.CommandData(counter2) = 5 Then
                                    RemoveWindow(WDown)
                                    tempreturn.flag = True
                                End If
                            End If
                            If wret.CommandType(counter2) = 2 Then

                                ' Code 35 is the only add command the timer handles. It places
                                ' StrategicWindowClass in the standard centred bottom rectangle.
                                If wret.CommandData(counter2) = 35 Then
                                    WDown = AddWindow(New StrategicWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                                    tempreturn.flag = True
                                    wret.Flag = True
                                End If
                            End If
                        Next counter2
                    End If
                    ' Any window whose timer fired makes the whole screen report a change.
                    If wret.Flag Then tempreturn.flag = wret.Flag
                End If
            Next counter

            ' The flag stays False only if no window's timer returned True.
            Return tempreturn
        Else
            Return tempreturn
        End If

    End Function

    ''' <summary>
    ''' Offers the key to every window, from the last index to the first, and applies each window's
    ''' commands with nearly the same codes as the click handler. A screen switch, pop-up or pop-up
    ''' close command from any window returns at once and skips the remaining windows.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Int32) As ScreenReturnClass
        Dim tempreturn As New ScreenReturnClass
        Dim wret As New WindowReturnClass

        If WindowCounter > -1 Then
            Dim counter As Int32
            Dim counter2 As Int32

            For counter = WindowCounter To 0 Step -1
                ' The same key code goes to each window, with False as the second argument.
                wret = WindowList(counter).HandleKeyPress(nr, False)
                ' A key press can only raise a window's stored repaint flag, never clear it.
                If Not WindowFlag(counter) Then WindowFlag(counter) = wret.Flag
                If wret.Counter > -1 Then
                    For counter2 = 0 To wret.Counter
                        If wret.CommandType(counter2) = 3 Then
                            tempreturn.NewScreen = wret.CommandData(counter2)
                            Return tempreturn
                        End If
                        If wret.CommandType(counter2) = 5 Then
                            tempreturn.OpenPopUp = True
                            tempreturn.NewScreen = wret.CommandData(counter2)
                            Return tempreturn
                        End If
                        If wret.CommandType(counter2) = 6 Then
                            tempreturn.ClosePopUp = True
                            tempreturn.NewScreen = 0
                            Return tempreturn
                        End If
                        If wret.CommandType(counter2) = 4 Then
                            ' Code 18 refreshes both side panels, as the click handler does.
                            If wret.CommandData(counter2) = 18 Then
                                WindowList(GetNr(WLeft)).DoRefresh()
                                WindowList(GetNr(Wleft2)).DoRefresh()
                                WindowFlag(GetNr(Wleft2)) = True
                                WindowFlag(GetNr(WLeft)) = True

                            End If
                            If wret.CommandData(counter2) = 40 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If wret.CommandData(counter2) = 20 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If wret.CommandData(counter2) = 12 Then
                                WindowList(GetNr(WRight)).DoRefresh()
                                WindowFlag(GetNr(WRight)) = True
                            End If
                            ' Codes 12, 52 and 53 refresh the centre slot, as in the click
                            ' handler.
                            If wret.CommandData(counter2) = 53 Then
                                WindowList(GetNr(WRight)).DoRefresh()
                                WindowFlag(GetNr(WRight)) = True
                            End If
                            If wret.CommandData(counter2) = 52 Then
                                WindowList(GetNr(WRight)).DoRefresh()
                                WindowFlag(GetNr(WRight)) = True
                            End If
                            If wret.CommandData(counter2) = 44 Then
                                WindowList(GetNr(WOrder)).DoRefresh()
                                WindowFlag(GetNr(WOrder)) = True
                            End If
                            If wret.CommandData(counter2) = 39 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If wret.CommandData(counter2) = 29 Then
                                WindowList(GetNr(WUp)).DoRefresh()
                                WindowFlag(GetNr(WUp)) = True
                            End If
                            If wret.CommandData(counter2) = 66 Then
                                WindowList(GetNr(WRes)).DoRefresh()
                                WindowFlag(GetNr(WRes)) = True
                            End If
                            If wret.CommandData(counter2) = 25 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If wret.CommandData(counter2) = 30 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If

                            If wret.CommandData(counter2) = 35 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If wret.CommandData(counter2) = 61 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If
                            If wret.CommandData(counter2) = 63 Then
                                WindowList(GetNr(WDown)).DoRefresh()
                                WindowFlag(GetNr(WDown)) = True
                            End If

                        End If
                        ' Removal codes: 3 removes the centre slot, 8 and 66 the resource bar, 2
                        ' both side panels and 5 the bottom panel.
                        If wret.CommandType(counter2) = 1 Then
                            If wret.CommandData(counter2) = 3 Then
                                RemoveWindow(WRight)
                            End If
                            If wret.CommandData(counter2) = 8 Then
                                RemoveWindow(WRes)
                            End If
                            If wret.CommandData(counter2) = 8 Or wret.CommandData(counter2) = 66 Then
                                RemoveWindow(WRes)
                            End If
                            If wret.CommandData(counter2) = 2 Then
                                RemoveWindow(WLeft)
                                RemoveWindow(Wleft2)

                            End If
                            If wret.CommandData(counter2) = 5 Then
                                RemoveWindow(WDown)
                            End If
                        End If
                        ' Adds use the same classes and geometry as the click handler. Here code
                        ' 38, not 37, opens OldResearchWindowClass.
                        If wret.CommandType(counter2) = 2 Then
                            If wret.CommandData(counter2) = 18 Then
                                WLeft = AddWindow(New PlayMainWindowClass(Game, 0), Game.ScreenWidth - 220, 0, 220, Game.ScreenHeight - 270)
                                If Game.EditObj.Layout = 1 Then
                                    Wleft2 = AddWindow(New PlaySecondMainWindowClass(TGame, 0), 0, 35, 220, Game.ScreenHeight - 305)
                                End If


                            End If
                            If wret.CommandData(counter2) = 12 Then
                                If Game.EditObj.Layout = 1 Then
                                    WRight = AddWindow(New MapWindowClass(TGame, 305, 440, -2), 220, 35, Game.ScreenWidth - 440, Game.ScreenHeight - 305)
                                Else
                                    WRight = AddWindow(New MapWindowClass(TGame, 305, 220, -2), 0, 35, Game.ScreenWidth - 220, Game.ScreenHeight - 305)
                                End If
                            End If
                            If wret.CommandData(counter2) = 53 Then
                                WRight = AddWindow(New BigMiniMapWindowClass(Game, 305, 0), 0, 35, Game.ScreenWidth, Game.ScreenHeight - 305)
                            End If
                            If wret.CommandData(counter2) = 52 Then
                                WRight = AddWindow(New ProdFlapWindowClass(TGame, 305, OwnBackground, 0, 0, -1, -1, -1), 0, 35, Game.ScreenWidth, Game.ScreenHeight - 305)
                            End If
                            ' The width of a rebuilt resource bar is chosen from OrderType and
                            ' ProdFlap at the time of the key press.
                            If wret.CommandData(counter2) = 66 Then
                                If Game.EditObj.OrderType = 24 Or Game.EditObj.ProdFlap Then
                                    WRes = AddWindow(New ResourceWindowClass(TGame, 220), 0, 0, Game.ScreenWidth, 35)
                                Else
                                    WRes = AddWindow(New ResourceWindowClass(TGame, 0), 0, 0, Game.ScreenWidth - 220, 35)
                                End If
                            End If
                            If wret.CommandData(counter2) = 25 Then
                                WDown = AddWindow(New ProdWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If wret.CommandData(counter2) = 48 Then
                                WDown = AddWindow(New BuildWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If wret.CommandData(counter2) = 28 Then
                                WDown = AddWindow(New NewUnitWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If wret.CommandData(counter2) = 59 Then
                                WDown = AddWindow(New NewUnit2WindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If wret.CommandData(counter2) = 30 Then
                                WDown = AddWindow(New TransferWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If wret.CommandData(counter2) = 61 Then
                                WDown = AddWindow(New OfficerPoolWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If wret.CommandData(counter2) = 63 Then
                                WDown = AddWindow(New ChangeModelWindowClass2(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If wret.CommandData(counter2) = 51 Then
                                WDown = AddWindow(New AirSupplyWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If

                            If wret.CommandData(counter2) = 35 Then
                                WDown = AddWindow(New StrategicWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If wret.CommandData(counter2) = 20 Then
                                WDown = AddWindow(New PlayExtraWindowClass(Game, OwnBackground, 0, Game.ScreenHeight - 210), 0, Game.ScreenHeight - 210, Game.ScreenWidth, 210)

                            End If
                            If wret.CommandData(counter2) = 45 Then

                                WDown = AddWindow(New PrefsWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            ' Code 38 opens the centred 1024 by 768 OldResearchWindowClass.
                            If wret.CommandData(counter2) = 38 Then
                                WDown = AddWindow(New OldResearchWindowClass(Game), OffSetX, OffSetY, 1024, 768)
                            End If
                            If wret.CommandData(counter2) = 65 Then 'SF
                                WDown = AddWindow(New SFDesignWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200, -1, -1), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If
                            If wret.CommandData(counter2) = 39 Then
                                WDown = AddWindow(New DipWindowClass(Game, OwnBackground, OffSetX, Game.ScreenHeight - 200), OffSetX, Game.ScreenHeight - 200, 1024, 200)
                            End If

                        End If
                    Next counter2
                End If
            Next counter
            ' Whenever at least one window exists, a key press that reaches the end of the loop
            ' reports True, whatever the windows returned.
            tempreturn.flag = True
            Return tempreturn

        Else
            ' With no windows, the default ScreenReturnClass is returned unchanged.
            Return tempreturn
        End If

    End Function

End Class
