' Builds a bottom bar as wide as the screen and 150 pixels tall that shows the selected unit. The
' constructor takes any pending view modes from the edit object. If no unit is selected, it picks
' one from the selected hex, then resets the selection state and draws through dostuff. DoRefresh
' fixes the selection, clears card and detail choices when the unit differs from lastunit, and
' redraws. The UDS methods run a rule-driven event with the area set to the selected hex, then
' show the resulting bottom text in a UDSPartClass subpart.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class PlayExtraWindowClass2
    Inherits WindowClass
    ''' <summary>
    ''' View mode taken from EditObj.SetViewMode at construction; 0 when none was pending.
    ''' </summary>
    Dim CurrentView As Integer
    Dim currentView4 As Integer
    Dim w As Integer
    Dim h As Integer
    Dim cardsel As Integer
    Dim cardhover As Integer
    Dim lastunit As Integer
    Dim playcardid As Integer
    Dim playcard2id As Integer
    Dim fakeid As Integer
    Dim detailnr As Integer
    Dim detailnr2 As Integer
    Dim detailnr3 As Integer
    Dim detailnr2Top As Integer
    ''' <summary>
    ''' List objects paired with the rlist id fields below.
    ''' </summary>
    Dim rlistobj As ListClass
    Dim rlist2obj As ListClass
    Dim rlist3obj As ListClass
    Dim rlist4obj As ListClass
    Dim rlist5obj As ListClass
    Dim rlist6obj As ListClass
    Dim rlistid As Integer
    Dim rlist2id As Integer
    Dim rlist3id As Integer
    Dim rlist4id As Integer
    Dim rlist5id As Integer
    Dim rlist6id As Integer
    Dim tSelectX As Integer
    Dim tSelectY As Integer
    Dim tSelectMap As Integer
    Dim tCornerX As Integer
    Dim tCornerY As Integer
    ''' <summary>
    ''' Subpart ids; 0 means no subpart is currently added, which dostuff relies on before removing
    ''' one.
    ''' </summary>
    Dim sfid1 As Integer
    Dim sfid2 As Integer
    Dim sfid3 As Integer
    Dim sfid1b As Integer
    Dim sfid2b As Integer
    Dim sfid3b As Integer
    Dim viewingtrooptab As Boolean
    Dim extraTabId As Integer
    Dim smallTabId As Integer
    Dim leftTab1 As Integer
    Dim leftTab2 As Integer
    Dim leftTab3 As Integer
    Dim midTab1 As Integer
    Dim midTab2 As Integer
    Dim midTab3 As Integer
    Dim midTab4 As Integer
    Dim midTab5 As Integer
    Dim midTab6 As Integer
    ''' <summary>
    ''' Ten slots each, indices 0 to 9.
    ''' </summary>
    Dim SOretr(9) As Integer
    Dim SOsup(9) As Integer
    Dim SOrepl(9) As Integer
    Dim SOintercept(9) As Integer
    Dim SOmode(9) As Integer
    Dim goToMarchMove As Boolean
    Dim goToCombatMove As Boolean
    Dim timerRefreshMap As Boolean
    Dim stand1 As Integer
    Dim stand1b As Integer
    Dim stand2 As Integer
    Dim stand3 As Integer
    Dim stand4 As Integer
    ''' <summary>
    ''' Starts at page 1, not 0.
    ''' </summary>
    Dim pageNr As Integer = 1
    Sub New(ByRef tGame As GameClass, Optional ByVal screenbitmap As System.Drawing.Bitmap = Nothing, Optional ByVal sx As Integer = (-1), Optional ByVal sy As Integer = (-1))
        MyBase.New(tGame, tGame.ScreenWidth, 150, -1, tGame.MARCBOTBAR, False, 0, True, "", True)

        w = tGame.ScreenWidth
        h = 150
        Me.BlockBlit = True
        CurrentView = 0
        currentView4 = 0
        ' A pending view mode is used once: it is copied and then reset to 0, so the next window
        ' built does not pick it up again.
        If game.EditObj.SetViewMode > 0 Then
            CurrentView = game.EditObj.SetViewMode
            game.EditObj.SetViewMode = 0
        End If
        If game.EditObj.SetViewMode4 > 0 Then
            currentView4 = game.EditObj.SetViewMode4
            game.EditObj.SetViewMode4 = 0
        End If
        If game.SelectX > -1 And game.SelectY > -1 Then
            If game.EditObj.UnitSelected = -1 Then
                ' UnitCounter is the last used index of the hex's UnitList, and -1 means the hex
                ' is empty; otherwise the unit at that last index becomes the selection.
                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter > -1 Then
                    game.EditObj.UnitSelected = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter)
                End If
            End If
        End If
        detailnr = -1
        detailnr2 = -1
        detailnr3 = -1
        detailnr2Top = 0
        cardsel = -1
        cardhover = -1
        ' Also clears a SetViewMode4 value that was not positive and so was skipped above.
        game.EditObj.SetViewMode4 = 0
        viewingtrooptab = False
        dostuff()
    End Sub
    Public Overrides Sub DoRefresh()
        If game.EditObj.UnitSelected > -1 Then
            ' A unit whose X is -1 has no hex of its own, so the selection moves to the unit named
            ' by its OnBoard field.
            If game.Data.UnitObj(game.EditObj.UnitSelected).X = -1 Then
                game.EditObj.UnitSelected = game.Data.UnitObj(game.EditObj.UnitSelected).OnBoard
            End If
        End If
        ' A different unit makes the old card and detail indexes meaningless, so they go back to
        ' -1.
        If lastunit <> game.EditObj.UnitSelected Then
            cardsel = -1
            detailnr = -1
            detailnr2 = -1
            detailnr3 = -1
            cardhover = -1
        End If
        dostuff()
    End Sub
    Sub dostuff()
        Dim g As Graphics
        Dim f, g2 As Integer
        ' Subparts from the previous draw are removed and their ids zeroed before the background
        ' is rebuilt, so no stale id is kept.
        If stand1 > 0 Then
            RemoveSubPart(stand1)
            stand1 = 0
        End If
        If stand1b > 0 Then
            RemoveSubPart(stand1b)
            stand1b = 0
        End If

        If stand2 > 0 Then
            RemoveSubPart(stand2)
            stand2 = 0
        End If
        If stand3 > 0 Then
            RemoveSubPart(stand3)
            stand3 = 0
        End If
        If stand4 > 0 Then
            RemoveSubPart(stand4)
            stand4 = 0
        End If

        If sfid1 > 0 Then
            RemoveSubPart(sfid1)
            sfid1 = 0
        End If
        If sfid2 > 0 Then
            RemoveSubPart(sfid2)
            sfid2 = 0
        End If
        If sfid3 > 0 Then
            RemoveSubPart(sfid3)
            sfid3 = 0
        End If
        If sfid1b > 0 Then
            RemoveSubPart(sfid1b)
            sfid1b = 0
        End If
        If sfid2b > 0 Then
            RemoveSubPart(sfid2b)
            sfid2b = 0
        End If
        If sfid3b > 0 Then
            RemoveSubPart(sfid3b)
            sfid3b = 0
        End If

        Me.NewBackGroundAndClearAll(w, h, game.MARCBOTBAR)
        ClearMouse()
        g = System.Drawing.Graphics.FromImage(Me.OwnBitmap)
        f = 0
        g2 = 0


        ' Tiles the 256-pixel bar image across the width; at 1920 pixels it draws 8 copies at x =
        ' 0, 256, … 1792.
        Do While f < game.ScreenWidth
            DrawMod.DrawSimple(g, BitmapStore.GetBitmap(game.DC4_SMALLBARHORIZ, 0), f, g2)
            f += 256
        Loop

        ' Unit info and the troop tab are drawn only when HideUnit is nonzero and a unit is
        ' selected.
        If game.EditObj.HideUnit <> 0 Then
            If game.EditObj.UnitSelected > -1 Then
                DrawUnitInfo1280(g, game.EditObj.UnitSelected)
            End If
            If game.EditObj.UnitSelected > -1 Then TroopTab1280(g)
        End If

        g.Dispose()
    End Sub
    Sub SmallRightUds(ByVal g As System.Drawing.Graphics)
        Dim actionID As Integer
        Dim OldAreaX As Integer
        Dim OldAreaY As Integer

        Dim f12 As Integer
        ' Centres a 1024-wide area. Because Option Strict is Off, the division is done in floating
        ' point and rounded into the Integer. For w = 1280, f12 = 128 + 1024 = 1152, so the tab
        ' sits at x = 1024.
        f12 = (w - 1024) / 2
        f12 += 1024


        ' Rule variable 450 holds the id of the event to run, parsed with Val.
        actionID = VB.Val(game.Data.RuleVar(450))
        OldAreaX = game.EditObj.AreaX
        OldAreaY = game.EditObj.AreaY
        ' The event reads the selected hex through AreaX/AreaY. The old values are put back
        ' afterwards, so the edit state is the same after the call as before it.
        game.EditObj.AreaX = game.SelectX
        game.EditObj.AreaY = game.SelectY
        game.EventRelatedObj.DoCheckSpecificEvent(actionID, 0, 0, game.EditObj.UnitSelected, 0, 0, 0, 0, 0, False)
        game.EditObj.AreaX = OldAreaX
        game.EditObj.AreaY = OldAreaY

        ' The event leaves the text to show in UDSbottomText, which is passed to the new
        ' 154-by-210 subpart.
        smallTabId = AddSubPart(New WindowsApplication1.UDSPartClass(game, 154, 210, game.EditObj.UDSbottomText, Me.OwnBitmap, (f12) - 128, 7, True, False, False, False, False, False), f12 - 128, 7, 154, 210)
    End Sub
    Sub UnitUDSBottomTab(ByVal g As Drawing.Graphics)
        Dim actionID As Integer
        Dim OldAreaX As Integer
        Dim OldAreaY As Integer
        Dim f12 As Integer
        Dim f13 As Integer

        ' Left edge of the centred 1024 area; for w = 1280, f12 = 128, so the main tab starts at x
        ' = 0.
        f12 = (w - 1024) / 2

        actionID = VB.Val(game.Data.RuleVar(410))
        OldAreaX = game.EditObj.AreaX
        OldAreaY = game.EditObj.AreaY
        game.EditObj.AreaX = game.SelectX
        game.EditObj.AreaY = game.SelectY
        game.EventRelatedObj.DoCheckSpecificEvent(actionID, 0, 0, game.EditObj.UnitSelected, 0, 0, 0, 0, 0, False)
        game.EditObj.AreaX = OldAreaX
        game.EditObj.AreaY = OldAreaY

        ' The troop tab is drawn onto the bitmap before the UDS subpart is added over it.
        TroopTab(g, -26, 4)
        extraTabId = AddSubPart(New WindowsApplication1.UDSPartClass(game, 1280, 210, game.EditObj.UDSbottomText, Me.OwnBitmap, (f12) - 128, 7, True, False, False, False, False, False), f12 - 128, 7, 1280, 210)

        f13 = -1
        ' The extra narrow tab appears only when rule 450 is positive and the screen is at least
        ' 1920 wide.
        If game.Data.RuleVar(450) > 0.0# And game.ScreenWidth >= 1920 Then
            f13 = VB.Val(game.Data.RuleVar(450))
        End If

        If f13 > 0 Then
            OldAreaX = game.EditObj.AreaX
            OldAreaY = game.EditObj.AreaY
            game.EditObj.AreaX = game.SelectX
            game.EditObj.AreaY = game.SelectY
            game.EventRelatedObj.DoCheckSpecificEvent(f13, 0, 0, game.EditObj.UnitSelected, 0, 0, 0, 0, 0, False)
            game.EditObj.AreaX = OldAreaX
            game.EditObj.AreaY = OldAreaY

            ' Placed 16 pixels past the 1280-wide tab. For w = 1920, f12 = 448, the main tab
            ' starts at 320 and this one at 1616.
            smallTabId = AddSubPart(New WindowsApplication1.UDSPartClass(game, 154, 210, game.EditObj.UDSbottomText, Me.OwnBitmap, ((f12) - 128) + 16 + 1280, 7, True, False, False, False, False, False), (f12 + 16 + 1280) - 128, 7, 154, 210)
        End If
    End Sub

End Class
