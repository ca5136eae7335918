''' <summary>
''' Map window. It turns clicks and hover on the map subpart into selection, orders, editor painting
''' and combat animation. All shared state lives in game.EditObj.
''' </summary>
Partial Public Class MapWindowClass2
    Inherits WindowClass

    ''' <summary>
    ''' Identifier that AddSubPart returns for the map subpart. SubpartNr(MapId) turns it into an
    ''' index into SubPartList, and the mouse handlers match it in Select Case against SubPartID.
    ''' Several methods paint SubPartList(0) directly instead of looking the index up. Those calls
    ''' reach the same map only while the map subpart sits at index 0, so any code that adds another
    ''' subpart ahead of it must change those calls as well.
    ''' </summary>
    Dim MapId As Integer
    ''' <summary>
    ''' Margins given to the constructor. They are subtracted from the screen size to size both the
    ''' window and its map subpart. Example: a 1280 × 1024 screen with the defaults tminwidth 200
    ''' and tminheight 0 gives a 1080 × 1024 window and map, placed at 0,0 inside the window.
    ''' </summary>
    Dim minheight As Integer
    Dim minwidth As Integer
    ''' <summary>
    ''' Tick counter for zoom throttling in handleTimer. After a tick it holds 0 or 1, and it is not
    ''' reset when Zoom leaves 1. Example: if it is left at 1 when zooming stops, the next tick with
    ''' Zoom = 1 raises it to 2. That tick skips the early return and resets it to 0, so the first
    ''' tick after zooming resumes does work.
    ''' </summary>
    Dim ZoomTimer As Integer
    Dim LastZoom As Single
    ''' <summary>
    ''' Time of the latest click. HandleMouseClick writes it, and so does UdsClickUnit, also when
    ''' UdsClickUnit runs for a refresh or from the constructor and not for a click.
    ''' </summary>
    Dim lastclickleft As Date
    ''' <summary>
    ''' The hover hex and unit last drawn by CheckMovePath; a change triggers a redraw.
    ''' </summary>
    Dim lastMouseOverX As Integer
    ''' <summary>
    ''' The constructor does not reset lastMouseOverY. Setting lastMouseOverX to -1 is enough there,
    ''' because every on-map hover hex has X of 0 or more. X therefore always differs on the first
    ''' hover, which already forces the first path redraw.
    ''' </summary>
    Dim lastMouseOverY As Integer
    Dim lastUnitSelected As Integer

    ''' <summary>
    ''' Latch set by DoRefresh when intercept hexes are merged, and cleared by UdsClickUnit.
    ''' </summary>
    Dim lastSelectX As Integer
    ''' <summary>
    ''' Selection coordinates copied when DoRefresh first sets lastSelectActive. The tests in this
    ''' class read only lastSelectActive, which decides whether UdsClickUnit drops
    ''' tempDidInterceptList after merging it one last time.
    ''' </summary>
    Dim lastSelectY As Integer
    Dim lastSelectActive As Boolean

    ''' <summary>
    ''' The window covers the screen minus tminwidth and tminheight, and the map subpart fills it.
    ''' If left/right click mode is active with a hex selected, the highlights are rebuilt right
    ''' away as an out-of-window call before the first paint.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, Optional ByVal tminheight As Integer = 0, Optional ByVal tminwidth As Integer = 200, Optional ByVal tZoomLevel As Integer = -2)
        ' The base window is as wide as the screen minus tminwidth and as tall as the screen minus
        ' tminheight. All other base constructor arguments are fixed values for this map window
        ' and do not depend on the parameters.
        MyBase.New(tGame, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, -1, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        minheight = tminheight
        minwidth = tminwidth
        ' The map subpart gets exactly the window size and is placed at 0,0, so it covers the
        ' whole window and its local coordinates equal window coordinates. tZoomLevel goes
        ' straight to MapPartClass unchanged; its default is -2.
        MapId = AddSubPart(New MapPartClass(tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, tGame, False, tZoomLevel, False), 0, 0, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, 0)
        ' The rebuild here needs all four conditions: Product at least 6, rule 701 above 0,
        ' left/right click mode on, and a unit order mode chosen. A newly opened map window then
        ' shows the same move, group or artillery highlights that a left click on the selected hex
        ' would produce.
        If game.Data.Product >= 6 And game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True And game.EditObj.udsUnitOrderMode > 0 Then
            If game.SelectX > -1 Then
                ' DrawLayersAndSuch runs first because it compares OldUnit with UnitSelected and
                ' may reset TempValue grids. UdsClickUnit then rebuilds TempValue and the
                ' highlight lists on top of that. UdsClickUnit is called with outOfWindowCall
                ' False, so its own Paint calls run, and the WindowReturnClass it returns is
                ' discarded here.
                DrawLayersAndSuch()
                UdsClickUnit(game.SelectX, game.SelectY, 0, False)
            End If
        End If
        ' TempCoordList is emptied after the rebuild, so the first Paint below starts from an
        ' empty list. This class sets up every full repaint the same way. TempCoordListLastMove,
        ' filled by UdsClickUnit, is kept, so the next click still repaints those highlights.
        game.EditObj.TempCoordList = New CoordList
        ' With mouseOverActive False, CheckMovePath treats no path as being on screen. It
        ' therefore clears nothing on its first call, and its redraw test is forced to pass for
        ' the first qualifying hover hex.
        game.EditObj.mouseOverActive = False

        SubPartList(SubpartNr(MapId)).Paint()
        mapframe = True
        ' -1 makes CheckMovePath redraw on the first hover.
        lastMouseOverX = -1
        lastUnitSelected = -1
        ' TempValue2 is cleared to 0. HandleMouseMove reads TempValue2 for hexes whose TempValue
        ' is 9999 or more. A 0 there gives the plain "Impossible to move here." text without a
        ' cost, so no cost from an earlier window shows up.
        game.HandyFunctionsObj.RedimTempValue2(0)
    End Sub

    ''' <summary>
    ''' Empty override, so this window gives no tooltip. Hex text goes to CurrentDescript in
    ''' HandleMouseMove.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
    End Sub

    ''' <summary>
    ''' Runs on each timer tick. It throttles ticks while zooming, turns edge scrolling into key
    ''' presses, and animates and then resolves combat.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        ' The returned object's flag is set True on animation frames and combat resolution, and
        ' False when no step ran. The scroll branches return whatever HandleKeyPress gives. The
        ' zoom and minimised early returns hand back this fresh object untouched.
        Dim ReturnObj As New WindowReturnClass
        Dim exchange As Integer
        Dim crt As Coordinate
        Dim combatResult As OrderResult

        ' While Zoom is 1, only every second tick does any work. ZoomTimer goes to 1 (return) and
        ' then 2 (reset to 0 and continue).
        If game.EditObj.Zoom = 1 Then
            ZoomTimer = ZoomTimer + 1
            If ZoomTimer = 1 Then
                Return ReturnObj
            End If
            ZoomTimer = 0
        End If

        ' While minimised nothing is done unless a battle animation is pending, so that combat
        ' still resolves.
        If game.FormRef.WindowState = FormWindowState.Minimized And game.EditObj.BattleTimerActive = False Then
            Return (ReturnObj)
        End If

        ' ScrollDir 1..4 become arrow-key codes 38 up, 39 right, 40 down and 37 left. The
        ' direction is cleared first, so each request scrolls one step.
        If game.EditObj.ScrollDir = 1 And game.EditObj.BattleTimerActive = False Then
            game.EditObj.ScrollDir = 0
            ReturnObj = HandleKeyPress(38, True)
            Return (ReturnObj)
        End If
        If game.EditObj.ScrollDir = 2 And game.EditObj.BattleTimerActive = False Then
            game.EditObj.ScrollDir = 0
            ReturnObj = HandleKeyPress(39, True)
            Return (ReturnObj)
        End If
        If game.EditObj.ScrollDir = 3 And game.EditObj.BattleTimerActive = False Then
            game.EditObj.ScrollDir = 0
            ReturnObj = HandleKeyPress(40, True)
            Return (ReturnObj)
        End If
        If game.EditObj.ScrollDir = 4 And game.EditObj.BattleTimerActive = False Then
            game.EditObj.ScrollDir = 0
            ReturnObj = HandleKeyPress(37, True)
            Return (ReturnObj)
        End If

        ' The animation is driven by BattleTimer. PopUpRefresh arms it at 1000 ms from frame 0,
        ' and intercept fire arms it at 100 ms from frame 10. Nothing runs while the AI thread is
        ' busy.
        If game.AIThreadRunning = False AndAlso game.EditObj.BattleTimerActive = True Then
            ' Frame 0 only occurs on the first tick after PopUpRefresh arms the timer, because
            ' each later tick adds 2 before anything else reads the frame. Intercept fire is armed
            ' at frame 10, so the blow sound never plays for it. Each ordinary attack or artillery
            ' battle plays it once.
            If game.EditObj.BattleAnimNr = 0 Then
                ' Volume2 is halved only for the blow sound on frame 0 and restored right after.
                exchange = game.EditObj.Volume2
                game.EditObj.Volume2 = game.EditObj.Volume2 / 2
                If game.EditObj.SoundOn = True Then
                    PlayAWave(game.AppPath & "sound/blow.wav", game.EditObj, False, 0)
                End If
                game.EditObj.Volume2 = exchange
            End If
            ' Once the timer has expired, the flags are cleared first so this block runs only
            ' once. Then combat is resolved for TempUnitList at the target hex.
            If Date.Compare(Date.Now, game.EditObj.BattleTimer) > 0 Then
                game.EditObj.BattleTimerActive = False
                game.EditObj.BattleAnimNr = 0
                ' A new CombatClass replaces game.TempCombat for each resolved battle, so every
                ' resolution starts from a fresh object and not from the one a previous battle
                ' used.
                game.TempCombat = New CombatClass(game, False)
                ' crt is a Coordinate value built from TargetX/TargetY/TargetMap as they stand
                ' when the timer expires. Anything that changes those fields between arming and
                ' expiry changes where the battle is fought.
                crt.x = game.EditObj.TargetX
                crt.y = game.EditObj.TargetY
                crt.map = game.EditObj.TargetMap
                If game.EditObj.battleTimerInterceptFire = True Then
                    ' 99 is passed in place of the order type when the battle is intercept fire.
                    combatResult = game.TempCombat.Init(crt, 1, game.EditObj.TempUnitList, 99, False, False)
                Else
                    ' For ordinary battles the pending OrderType is passed. PopUpRefresh arms the
                    ' timer only while OrderType is 2 or 11, so one of those two values normally
                    ' reaches Init here.
                    combatResult = game.TempCombat.Init(crt, 1, game.EditObj.TempUnitList, game.EditObj.OrderType, False, False)
                End If

                ' OK True means the combat was set up. With rule 839 = 1 the result is shown
                ' through popup 7 and PopUpRefresh is registered to run after it closes. Otherwise
                ' command (3, 5) is queued. Both branches return with the flag set.
                If combatResult.OK = True Then
                    If game.Data.RuleVar(839) = 1 Then
                        game.EditObj.PopupValue = 7
                        ReturnObj.AddCommand(5, 14)
                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                        ReturnObj.SetFlag(True)
                        Return (ReturnObj)
                    Else
                        ReturnObj.AddCommand(3, 5)
                        ReturnObj.SetFlag(True)
                        Return (ReturnObj)
                    End If
                Else
                    ' When Init reports failure, nothing is queued and only the flag is set.
                    ' BattleTimerActive was cleared above, so later ticks skip the whole battle
                    ' block until something arms the timer again.
                    ReturnObj.SetFlag(True)
                    Return (ReturnObj)
                End If

            Else
                ' The frame steps by 2 per tick and is capped at 32; quick intercept starts it at
                ' 10 at least. Example: starting from 0 it reaches 32 after 16 ticks.
                game.EditObj.BattleAnimNr = game.EditObj.BattleAnimNr + 2
                ' The floor is applied after the step. Example: with quickInterceptCombat on and a
                ' timer armed at frame 0, the first step gives 2, which is lifted to 10, and the
                ' next tick gives 12. A timer armed at frame 10 is never lifted, because it is
                ' already at 12 after its first step.
                If game.EditObj.quickInterceptCombat = True And game.EditObj.BattleAnimNr < 10 Then
                    game.EditObj.BattleAnimNr = 10
                End If
                ' The cap holds the frame at 32 on every later tick until the timer expires, so a
                ' long timer keeps repainting the same last frame.
                If game.EditObj.BattleAnimNr > 32 Then
                    game.EditObj.BattleAnimNr = 32
                End If
                ' Only the target hex is repainted for each frame, with alpha 255. The rest of the
                ' map keeps whatever was last painted there.
                SubPartList(SubpartNr(MapId)).PaintCoordinate(Nothing, game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.MapSelected, 255, Nothing)
                ' TempCoordList is replaced by a new list with active set to True before
                ' PaintCurrentBitmap. handleTimer does not restore the earlier list afterwards, so
                ' the highlights held before the battle are no longer in TempCoordList after the
                ' first frame.
                game.EditObj.TempCoordList = New CoordList
                game.EditObj.TempCoordList.active = True
                PaintCurrentBitmap(MapId)
                ReturnObj.SetFlag(True)
                ' The queued refresh commands depend on rule 839: one command when it is 0, three
                ' when it is not. The same split by rule 839 appears in the click, move and
                ' refresh paths of this class.
                If game.Data.RuleVar(839) = 0 Then
                    ReturnObj.AddCommand(4, 66)
                Else
                    ReturnObj.AddCommand(4, 67)
                    ReturnObj.AddCommand(4, 68)
                    ReturnObj.AddCommand(4, 9)
                End If

                Return (ReturnObj)
            End If
        End If

        ' Reached when no scroll request was pending and no battle is animating, or when the AI
        ' thread is running while a battle is armed.
        ReturnObj.SetFlag(False)
        Return ReturnObj
    End Function

    ''' <summary>
    ''' Repaints the map after a state change, choosing a full repaint or a highlight rebuild
    ''' according to the current order and mode.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        Dim layerRefresh As Boolean = False

        ' With rule 428, the hexes of units that just fired intercepts are added to the repaint
        ' list while an order is pending and no battle is running.
        If game.Data.RuleVar(428) > 0 AndAlso (game.EditObj.OrderType > 0 And game.EditObj.BattleTimerActive = False) AndAlso Not IsNothing(game.EditObj.tempDidInterceptList) Then
            ' AddList appends the interceptors' hexes to whatever TempCoordList already holds, so
            ' the next Paint in this method covers them together with the current highlights. The
            ' intercept list is only merged, not emptied, so every refresh under these conditions
            ' adds it again until UdsClickUnit drops it.
            game.EditObj.TempCoordList.AddList(game.EditObj.tempDidInterceptList)
            ' The latch keeps the selection from when the intercept hexes were first merged. The
            ' next move highlight rebuild in UdsClickUnit clears both the latch and
            ' tempDidInterceptList.
            If lastSelectActive = False Then
                lastSelectActive = True
                lastSelectX = game.SelectX
                lastSelectY = game.SelectY
            End If
        End If

        ' Product 6 with a pending order during an animated battle repaints subpart 0 and skips
        ' CheckMovePath. Unlike the branches below, this one leaves TempCoordList as it is, so the
        ' repaint uses the list left by the last frame or click.
        If game.Data.Product = 6 AndAlso (game.EditObj.OrderType > 0 And game.EditObj.BattleTimerActive = True) Then
            SubPartList(0).Paint()
        ElseIf game.EditObj.OrderType = 26 Then
            game.EditObj.TempCoordList = New CoordList
            SubPartList(0).Paint()
        Else
            If layerRefresh And (game.EditObj.ShowAirRange Or game.EditObj.ShowLISRange) Then
                If game.EditObj.OrderType > 0 Then
                    game.EditObj.TempCoordList = New CoordList
                    SubPartList(0).Paint()
                End If
                If game.Data.Turn > -1 Then
                    If (game.Data.RegimeObj(game.Data.Turn).AI = False And game.EditObj.OrderType = 0) AndAlso DrawLayersAndSuch() = False Then
                        SubPartList(SubpartNr(MapId)).Paint()
                    End If
                Else
                    game.EditObj.TempCoordList = New CoordList
                    SubPartList(0).Paint()
                End If
            ElseIf game.Data.RuleVar(701) >= 1 And game.EditObj.UnitSelected > -1 And game.EditObj.useLeftRightClickMode = True Then
                ' After a popup in left/right click mode, the highlights are rebuilt once for the
                ' selected unit's hex. The flag is cleared again at the end.
                If game.EditObj.udsReturnFromPopup = True Then
                    game.EditObj.udsReturnFromPopup = False
                    DrawLayersAndSuch()
                    ' With outOfWindowCall True, UdsClickUnit skips its own Paint calls and queued
                    ' commands, since DoRefresh returns nothing that could carry them. The unit's
                    ' own hex is passed as the extra repaint hex. The repaint follows straight
                    ' after, with TempCoordList emptied again.
                    UdsClickUnit(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0, True)
                    game.EditObj.TempCoordList = New CoordList
                    SubPartList(0).Paint()
                Else
                    ' Without a popup return, the existing TempCoordList is painted as it is, so
                    ' the highlights built by the last UdsClickUnit call stay on screen.
                    SubPartList(0).Paint()
                End If
            Else
                ' In that mode without a selected unit, any order except 26 is dropped and
                ' TempValue is reset to 9999, so no stale move grid stays drawn.
                If game.Data.RuleVar(701) >= 1 And game.EditObj.useLeftRightClickMode = True Then
                    If game.EditObj.OrderType <> 26 Then
                        game.EditObj.OrderType = 0
                    End If
                    game.HandyFunctionsObj.RedimTempValue(9999)
                End If
                game.EditObj.TempCoordList = New CoordList
                SubPartList(0).Paint()
            End If
            ' In the three remaining branches CheckMovePath(0) runs after the repaint. It paints
            ' on its own only when the hover hex or selected unit changed since its last draw, or
            ' when no path is marked as shown.
            CheckMovePath(0)
            ' Cleared for all three of these branches, not only the one that acted on it, so a
            ' popup return leads to at most one rebuild.
            game.EditObj.udsReturnFromPopup = False
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the order highlights for the selected unit according to udsUnitOrderMode: 1 move,
    ''' 48 group move, 11 artillery; any other mode only repaints. tx/ty/tmap is an extra hex for
    ''' the repaint list, normally the hex selected before. With outOfWindowCall True nothing is
    ''' painted or queued, and only EditObj state changes.
    ''' </summary>
    Public Function UdsClickUnit(ByVal tx As Integer, ByVal ty As Integer, ByVal tmap As Integer, ByVal outOfWindowCall As Boolean) As Object
        ' canMove is True only for a selected unit of the regime whose turn it is. The move and
        ' group branches use it to choose between building highlights and cancelling a pending
        ' order.
        Dim canMove As Boolean
        Dim canAttack As Boolean
        Dim canArtillery As Boolean
        Dim loopX As Integer
        Dim loopX2 As Integer
        Dim loopY As Integer
        Dim loopY2 As Integer
        Dim ReturnObj As New WindowReturnClass
        canMove = False
        canAttack = False
        canArtillery = False
        ' The group path counter survives only in group move mode.
        If game.EditObj.udsUnitOrderMode <> 48 Then
            game.EditObj.tempGroupMoveCounter = -1
        End If
        ' Orders are offered only for a unit of the regime whose turn it is. Artillery
        ' additionally needs a lowest AP of at least 10 and a range of at least 1.
        If game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
            canMove = True
            If game.Data.UnitObj(game.EditObj.UnitSelected).DidAttack = False AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(game.EditObj.UnitSelected).Historical).Type < 8 Then
                canAttack = True
            End If
            If game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected, False) >= 10 AndAlso game.HandyFunctionsObj.GetMaxArtRange(game.EditObj.UnitSelected, 0) >= 1 Then
                canArtillery = True
            End If
        End If
        lastclickleft = Now

        Dim attackList As CoordList
        Dim keepList As CoordList
        Dim artRange As Integer
        Dim directRange As Integer
        Dim losRange As Integer
        Dim maxRange As Integer
        Dim groupKeepList As CoordList
        Dim maxArtRange As Integer
        Dim artKeepList As CoordList
        Dim unitX As Integer
        Dim unitY As Integer
        Dim dist As Integer
        Dim specialCoord As Coordinate

        ' Mode 0 has no order. OrderUnit and OrderType are cleared, and the repaint list holds the
        ' previous highlights plus the selected hex and tx/ty, so the hexes highlighted earlier
        ' are part of this repaint.
        If game.EditObj.udsUnitOrderMode = 0 Then
            game.EditObj.OrderUnit = -1
            If Not IsNothing(game.EditObj.TempCoordListLastMove) Then
                ' Clone is used so that adding SelectX/SelectY and tx/ty changes only the list
                ' being painted. TempCoordListLastMove keeps just the previous highlights and is
                ' not cleared in this mode.
                game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone
                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
            Else
                game.EditObj.TempCoordList = New CoordList
                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
            End If
            game.EditObj.OrderType = 0
            If outOfWindowCall = False Then ReturnObj.AddCommand(4, 9)
            If outOfWindowCall = False Then ReturnObj.AddCommand(4, 67)
            If outOfWindowCall = False Then ReturnObj.AddCommand(4, 68)
            If outOfWindowCall = False Then ReturnObj.AddCommand(4, 69)
            If outOfWindowCall = False Then SubPartList(0).Paint()
        ElseIf game.EditObj.udsUnitOrderMode = 1 Then
            ' Mode 1 with an own unit. The move prediction becomes the highlight list, ranged
            ' targets are added under rule 419, and the previous round's highlights are appended
            ' so they are repainted too.
            If canMove Then
                attackList = New CoordList
                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                game.EditObj.OrderType = 1
                ' The prediction starts from game.SelectX/SelectY on MapSelected, not from the
                ' unit's stored coordinates, so the selection is expected to be on the unit's hex.
                ' Besides returning the hexes to highlight, it fills the TempValue grid that the
                ' click handler and CheckMovePath test for reachability.
                game.EditObj.TempCoordList = game.HandyFunctionsObj.MakeMovePrediction(game.EditObj.UnitSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, True)
                ' OrderType was set to 1 just above, so the OrderType > 0 part of this test always
                ' holds here. The merge then depends on rule 428, no running battle, and an
                ' intercept list that is not Nothing.
                If game.Data.RuleVar(428) > 0 AndAlso (game.EditObj.OrderType > 0 And game.EditObj.BattleTimerActive = False) AndAlso Not IsNothing(game.EditObj.tempDidInterceptList) Then
                    ' The intercept hexes are merged only into a non-empty prediction. counter is
                    ' the last index, so -1 means the list is empty.
                    If Not IsNothing(game.EditObj.TempCoordList) AndAlso game.EditObj.TempCoordList.counter > -1 Then
                        game.EditObj.TempCoordList.AddList(game.EditObj.tempDidInterceptList)
                    End If
                    ' With the latch set, this is the first rebuild since DoRefresh merged the
                    ' intercept hexes. They are painted once more with the new highlights, and
                    ' then the latch and the list are both dropped, so later refreshes stop adding
                    ' them.
                    If lastSelectActive Then
                        lastSelectActive = False
                        game.EditObj.tempDidInterceptList = Nothing
                    End If
                End If
                If game.Data.RuleVar(419) > 0 Then
                    ' TempLos and TempObstruct are zeroed first. A unit with less than 10 AP gets
                    ' no line of sight below, so it leaves no ranged targets from an earlier unit
                    ' for the TempLos > 0 click test.
                    game.HandyFunctionsObj.RedimTempLosValue(0)
                    game.HandyFunctionsObj.RedimTempObstructValue(0)
                    If game.HandyFunctionsObj.GetLowestAp(game.EditObj.UnitSelected, False) >= 10 Then
                        ' SetTempLos fills TempLos(0) from the unit's hex. The scan below reads a
                        ' value above 0 there as "in line of sight" before turning the window into
                        ' a target map.
                        game.HandyFunctionsObj.SetTempLos(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 19, False, False)
                        ' The three ranges set the scan size. The per-hex tests below use only
                        ' artRange and directRange, so rule 422 widens the window but never makes
                        ' a hex a target on its own.
                        artRange = game.HandyFunctionsObj.GetMaxArtRange(game.EditObj.UnitSelected, 0)
                        directRange = game.HandyFunctionsObj.GetMaxDirectRange(game.EditObj.UnitSelected, 0)
                        losRange = CInt(game.Data.RuleVar(422))
                        ' The extra 1 adds one ring around the largest range. Hexes just outside
                        ' every range are therefore visited too and have TempLos set to 0, so a
                        ' sighted enemy at the window edge is not left as a target.
                        maxRange = 1 + Math.Max(losRange, Math.Max(artRange, directRange))
                        ' The scan is a square of side 2 × maxRange + 1, clamped to 0..MapWidth
                        ' and 0..MapHeight, with no wrap. Example: artillery 3, direct 1 and rule
                        ' 422 = 5 give maxRange 6 and up to 13 × 13 hexes.
                        For loopX = Math.Max(0, game.Data.UnitObj(game.EditObj.UnitSelected).X - maxRange) To Math.Min(game.Data.MapObj(0).MapWidth, game.Data.UnitObj(game.EditObj.UnitSelected).X + maxRange)
                            ' Hexes outside this window keep the values SetTempLos wrote, so only
                            ' the window is turned into a target map.
                            For loopY = Math.Max(0, game.Data.UnitObj(game.EditObj.UnitSelected).Y - maxRange) To Math.Min(game.Data.MapObj(0).MapHeight, game.Data.UnitObj(game.EditObj.UnitSelected).Y + maxRange)
                                ' Within the scan window, TempLos(0) stays above 0 only on hexes
                                ' with a visible enemy that is in line of sight and within direct
                                ' or artillery range, or out of sight but within artillery range
                                ' (those are set to 100). HandleMouseClick treats TempLos > 0 as a
                                ' ranged target, so every other hex in the window is zeroed here.
                                If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(loopX, loopY, 0, game.Data.Turn, False, False, False) Then
                                    If game.EditObj.TempLos(0).Value(loopX, loopY) > 0 Then
                                        ' Direct range is checked first and artillery range
                                        ' second. Either one adds the hex to attackList and leaves
                                        ' its line-of-sight value in place. Example: with
                                        ' directRange 1 and artRange 3, an enemy in sight at
                                        ' distance 2 fails the first test and passes the second.
                                        If game.HandyFunctionsObj.Distance(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0, loopX, loopY, 0, directRange) <= directRange Then
                                            attackList.AddCoord(loopX, loopY, 0)
                                        ElseIf game.HandyFunctionsObj.Distance(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0, loopX, loopY, 0, artRange) <= artRange Then
                                            attackList.AddCoord(loopX, loopY, 0)
                                        Else
                                            game.EditObj.TempLos(0).Value(loopX, loopY) = 0
                                        End If
                                    ElseIf game.HandyFunctionsObj.Distance(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0, loopX, loopY, 0, artRange) <= artRange Then
                                        attackList.AddCoord(loopX, loopY, 0)
                                        game.EditObj.TempLos(0).Value(loopX, loopY) = 100
                                    Else
                                        game.EditObj.TempLos(0).Value(loopX, loopY) = 0
                                    End If
                                Else
                                    game.EditObj.TempLos(0).Value(loopX, loopY) = 0
                                End If
                            Next loopY
                        Next loopX
                    End If
                End If
                ' mouseOverActive False tells CheckMovePath at the end of this method that no path
                ' is on screen. It then draws one for the current hover hex if that hex qualifies,
                ' whatever it drew before.
                game.EditObj.mouseOverActive = False
                ' keepList is cloned before the attack hexes' old highlights, tx/ty and the
                ' previous TempCoordListLastMove are added. TempCoordListLastMove therefore holds
                ' only this round's highlights, and the next call repaints them once the highlight
                ' state has changed.
                keepList = game.EditObj.TempCoordList.Clone
                ' attackList stays empty when rule 419 is 0 or the unit has less than 10 AP, so
                ' only the move prediction is kept in those cases.
                If attackList.counter > -1 Then
                    keepList.AddList(attackList)
                    game.EditObj.TempCoordList.AddList(attackList)
                End If
                ' RemoveCoord(0) only changes the list painted now; keepList still has that entry.
                game.EditObj.TempCoordList.RemoveCoord(0)
                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                ' Appending the previous round's highlights makes this Paint cover hexes that were
                ' highlighted before, including ones that are not highlighted now.
                If Not IsNothing(game.EditObj.TempCoordListLastMove) Then
                    game.EditObj.TempCoordList.AddList(game.EditObj.TempCoordListLastMove)
                End If
                If outOfWindowCall = False Then SubPartList(0).Paint()
                ' keepList is stored only after the Paint, so the Paint above still used the
                ' previous TempCoordListLastMove. From here on the stored list is this round's
                ' prediction plus the attack hexes, and the next call repaints exactly those.
                game.EditObj.TempCoordListLastMove = keepList
                ' Queued commands are skipped on out-of-window calls because their ReturnObj is
                ' discarded.
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 9)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 67)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 68)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 69)
            ElseIf game.EditObj.OldUnit > -1 And game.EditObj.OrderType > 0 Then
                game.EditObj.OrderUnit = -1
                If Not IsNothing(game.EditObj.TempCoordListLastMove) Then
                    game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone
                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                Else
                    game.EditObj.TempCoordList = New CoordList
                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                    game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                End If
                ' The TempValue, TempAttack and TempLos grids are reset, so the right-click tests
                ' in the click handler find no reachable hex, no attack side and no ranged target
                ' left from the cancelled order.
                game.HandyFunctionsObj.RedimTempValue(9999)
                game.HandyFunctionsObj.RedimTempAttack(False)
                game.HandyFunctionsObj.RedimTempLosValue(0)
                game.EditObj.OrderType = 0
                If outOfWindowCall = False Then SubPartList(0).Paint()
                ' Set to Nothing so the next UdsClickUnit starts with no old highlights to
                ' repaint.
                game.EditObj.TempCoordListLastMove = Nothing
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 9)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 67)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 68)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 69)
            Else
                game.EditObj.OrderUnit = -1
                game.EditObj.OrderType = 0
                game.EditObj.TempCoordList = New CoordList
                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 9)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 67)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 68)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 69)
                If outOfWindowCall = False Then SubPartList(0).Paint()
            End If
        ElseIf game.EditObj.udsUnitOrderMode = 48 Then
            If canMove Then
                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                game.EditObj.OrderType = 48
                game.EditObj.TempCoordList = game.HandyFunctionsObj.MakeMovePredictionGroup(game.EditObj.UnitSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1)
                game.EditObj.mouseOverActive = False
                ' Cloned before the first entry is removed and before tx/ty and the old highlights
                ' are added, in the same way as keepList in mode 1, so the stored list holds only
                ' this round's group prediction.
                groupKeepList = game.EditObj.TempCoordList.Clone
                game.EditObj.TempCoordList.RemoveCoord(0)
                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                If Not IsNothing(game.EditObj.TempCoordListLastMove) Then
                    game.EditObj.TempCoordList.AddList(game.EditObj.TempCoordListLastMove)
                End If
                If outOfWindowCall = False Then SubPartList(0).Paint()
                game.EditObj.TempCoordListLastMove = groupKeepList
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 9)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 67)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 68)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 69)
            ElseIf game.EditObj.OldUnit > -1 And game.EditObj.OrderType > 0 Then
                game.EditObj.OrderUnit = -1
                If Not IsNothing(game.EditObj.TempCoordListLastMove) Then
                    game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone
                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                Else
                    game.EditObj.TempCoordList = New CoordList
                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                    game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                End If
                game.EditObj.OrderType = 0
                ' The three grids are reset as in the mode 1 cancel, so a cancelled group move
                ' leaves no reachable hexes and no attack sides for the right-click tests.
                game.HandyFunctionsObj.RedimTempValue(9999)
                game.HandyFunctionsObj.RedimTempAttack(False)
                game.HandyFunctionsObj.RedimTempLosValue(0)
                If outOfWindowCall = False Then SubPartList(0).Paint()
                game.EditObj.TempCoordListLastMove = Nothing
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 9)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 67)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 68)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 69)
            Else
                game.EditObj.OrderUnit = -1
                game.EditObj.OrderType = 0
                game.EditObj.TempCoordList = New CoordList
                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 9)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 67)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 68)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 69)
                If outOfWindowCall = False Then SubPartList(0).Paint()
            End If
        ElseIf game.EditObj.udsUnitOrderMode = 11 Then
            ' Mode 11 builds its target list from scratch. Only hexes with a visible enemy within
            ' maxArtRange are highlighted, and no movement prediction is made.
            If canArtillery Then
                game.EditObj.OrderType = 11
                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                ' TempCoordList starts empty here rather than from a prediction, so no first entry
                ' is removed as in modes 1 and 48.
                game.EditObj.TempCoordList = New CoordList
                unitX = game.Data.UnitObj(game.EditObj.UnitSelected).X
                unitY = game.Data.UnitObj(game.EditObj.UnitSelected).Y
                maxArtRange = game.HandyFunctionsObj.GetMaxArtRange(game.EditObj.UnitSelected, 0)
                ' TempValue is reset to 9999 before the scan, so the distances written below are
                ' the only values under 9999. The click handler's artillery test accepts values
                ' above 0 and below 9999.
                game.HandyFunctionsObj.RedimTempValue(9999)
                ' The window is fixed at ±4 (9 × 9 hexes) whatever maxArtRange is. Coordinates
                ' past an edge wrap to the other side. With MapWidth 49 (columns 0..49), 51
                ' becomes 1, -1 becomes 49 and -2 becomes 48.
                For loopX2 = unitX - 4 To unitX + 4
                    For loopY2 = unitY - 4 To unitY + 4
                        loopX = loopX2
                        loopY = loopY2
                        If loopX > game.Data.MapObj(0).MapWidth Then
                            loopX = loopX - (game.Data.MapObj(0).MapWidth + 1)
                        End If
                        If loopY > game.Data.MapObj(0).MapHeight Then
                            loopY = loopY - (game.Data.MapObj(0).MapHeight + 1)
                        End If
                        If loopX < 0 Then
                            loopX = game.Data.MapObj(0).MapWidth - (Math.Abs(loopX) - 1)
                        End If
                        If loopY < 0 Then
                            loopY = game.Data.MapObj(0).MapHeight - (Math.Abs(loopY) - 1)
                        End If
                        ' Each wrapped hex is tested once for a visible enemy, and the Distance
                        ' call then decides the range. Example: with maxArtRange 3, an enemy two
                        ' hexes away gets TempValue 2 and a coordinate entry, while an enemy four
                        ' hexes away stays at 9999 and is not listed.
                        If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(loopX, loopY, 0, game.Data.Turn, False, False, True) Then
                            dist = game.HandyFunctionsObj.Distance(unitX, unitY, 0, loopX, loopY, 0, maxArtRange + 1)
                            If dist <= maxArtRange Then
                                ' After RedimTempValue(9999), TempValue(0) holds the distance on
                                ' listed target hexes and 9999 elsewhere. The OrderType 11 right
                                ' click reads it.
                                game.EditObj.TempValue(0).Value(loopX, loopY) = dist
                                ' MovementSpecialCoordSet fills specialCoord for this hex, and its
                                ' y value is stored in TempValueSpecial at the same cell as the
                                ' distance.
                                game.HandyFunctionsObj.MovementSpecialCoordSet(game.Data.Turn, loopX, loopY, specialCoord)
                                game.EditObj.TempValueSpecial(0).Value(loopX, loopY) = specialCoord.y
                                game.EditObj.TempCoordList.AddCoord(loopX, loopY, 0)
                            End If
                        End If
                    Next loopY2
                Next loopX2
                ' artKeepList keeps only the target hexes. It is cloned before tx/ty and the old
                ' highlights are added, so the next call repaints just these targets.
                artKeepList = game.EditObj.TempCoordList.Clone
                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                If Not IsNothing(game.EditObj.TempCoordListLastMove) Then
                    game.EditObj.TempCoordList.AddList(game.EditObj.TempCoordListLastMove)
                End If
                game.EditObj.mouseOverActive = False
                If outOfWindowCall = False Then SubPartList(0).Paint()
                game.EditObj.TempCoordListLastMove = artKeepList
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 9)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 67)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 68)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 69)
            ElseIf game.EditObj.OldUnit > -1 And game.EditObj.OrderType > 0 Then
                game.EditObj.OrderUnit = -1
                If Not IsNothing(game.EditObj.TempCoordListLastMove) Then
                    game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone
                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                Else
                    game.EditObj.TempCoordList = New CoordList
                    game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                    game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                End If
                game.EditObj.OrderType = 0
                If outOfWindowCall = False Then SubPartList(0).Paint()
                game.EditObj.TempCoordListLastMove = Nothing
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 9)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 67)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 68)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 69)
            Else
                game.EditObj.OrderUnit = -1
                game.EditObj.OrderType = 0
                game.EditObj.TempCoordList = New CoordList
                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 9)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 67)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 68)
                If outOfWindowCall = False Then ReturnObj.AddCommand(4, 69)
                If outOfWindowCall = False Then SubPartList(0).Paint()
            End If
        Else
            game.EditObj.OrderUnit = -1
            If Not IsNothing(game.EditObj.TempCoordListLastMove) Then
                game.EditObj.TempCoordList = game.EditObj.TempCoordListLastMove.Clone
                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
            Else
                game.EditObj.TempCoordList = New CoordList
                game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
            End If
            game.EditObj.OrderType = 0
            game.EditObj.TempCoordList = New CoordList
            game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
            game.EditObj.TempCoordList.AddCoord(tx, ty, tmap)
            If outOfWindowCall = False Then ReturnObj.AddCommand(4, 9)
            If outOfWindowCall = False Then ReturnObj.AddCommand(4, 67)
            If outOfWindowCall = False Then ReturnObj.AddCommand(4, 68)
            If outOfWindowCall = False Then ReturnObj.AddCommand(4, 69)
            If outOfWindowCall = False Then SubPartList(0).Paint()
        End If
        ' CheckMovePath(0) runs for every mode, also on out-of-window calls, so the path preview
        ' is updated even when this method paints nothing itself.
        CheckMovePath(0)
        ' The flag is always True. Callers that return this result, such as the left click in
        ' left/right click mode, pass the flag and the queued commands on unchanged.
        ReturnObj.SetFlag(True)
        Return ReturnObj
    End Function

    ''' <summary>
    ''' Turns a mouse click into game or editor actions. It hit-tests the subparts, maps the pixel
    ''' to a hex, and updates the selection and selected unit. In left/right click mode a right
    ''' click can become an attack, artillery or transfer order, or fall through as a left click. In
    ''' the editor a left click paints with the current pencil. In play a left click carries out the
    ''' pending order, with moves going through ExecuteMovement. Each path returns a
    ''' WindowReturnClass with refresh commands and a flag.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim subpart As Integer
        Dim clickmap As Coordinate
        Dim clickunit As Integer
        Dim ReturnObj As New WindowReturnClass
        Dim locD As Coordinate
        Dim moveResult As New OrderResult
        Dim LocT As Integer
        Dim exchange As Integer
        Dim loopX As Integer

        lastclickleft = Now
        ' OldUnit keeps the selection from before this click. DrawLayersAndSuch compares it with
        ' UnitSelected to decide what to repaint.
        game.EditObj.OldUnit = game.EditObj.UnitSelected

        ' The hit test uses strict comparisons, so a click on a subpart's first or last pixel row
        ' or column hits nothing. Example: a subpart at x 0 with width 1080 accepts x from 1 to
        ' 1079.
        If SubPartCounter > -1 Then
            For subpart = 0 To SubPartCounter
                If x > SubPartX(subpart) And x < SubPartX(subpart) + SubPartW(subpart) And y > SubPartY(subpart) And y < SubPartY(subpart) + SubPartH(subpart) Then
                    Select Case SubPartID(subpart)
                        Case MapId
                            ' While the AI moves, clicks are ignored and the fresh ReturnObj is
                            ' returned with no flag set. OldUnit has already been overwritten with
                            ' UnitSelected by then, so the next DrawLayersAndSuch sees no change
                            ' of selection.
                            If game.EditObj.AIMoving = True Then Return ReturnObj
                            ' The selection from before the click is used to repaint the old hex,
                            ' to restore the selection when a move is refused, and as the extra
                            ' repaint hex for UdsClickUnit.
                            Dim keepselectedX As Integer = game.SelectX
                            Dim keepselectedY As Integer = game.SelectY
                            Dim keepselectedM As Integer = game.EditObj.MapSelected
                            ' ClickMap gets coordinates relative to the subpart's origin. With the
                            ' map at 0,0 these equal the window coordinates.
                            clickmap = SubPartList(subpart).ClickMap(x - SubPartX(subpart), y - SubPartY(subpart))
                            ' Clicks inside the subpart but off the map fall through to the next
                            ' subpart and end with flag False, with the selection left unchanged.
                            If clickmap.onmap = True Then
                                ' During a tutorial with an order pending, clicks on any hex but
                                ' TutX/TutY are ignored. TutX = -1 leaves clicks free.
                                If game.EditObj.TutMode = True And game.EditObj.OrderType > 0 And game.EditObj.OrderType < 9999 Then
                                    If game.EditObj.TutX > -1 Then
                                        If game.EditObj.TutX = clickmap.x And game.EditObj.TutY = clickmap.y Then
                                        Else
                                            Return ReturnObj
                                        End If
                                    End If
                                End If

                                game.SelectX = clickmap.x
                                game.SelectY = clickmap.y
                                ' The fourth argument is True only when the click moved to another
                                ' hex.
                                If keepselectedX = game.SelectX And keepselectedY = game.SelectY Then
                                    ' ClickOnHexGivesUnit gives the unit to select in the clicked
                                    ' hex. The result is stored as UnitSelected, where -1 means no
                                    ' unit everywhere in this class. The button, ClickMap's data1
                                    ' and its penalty are passed on as they are.
                                    clickunit = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, False, b, clickmap.data1, clickmap.penalty, False, False)
                                Else
                                    clickunit = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, True, b, clickmap.data1, clickmap.penalty, False, False)
                                End If

                                ' The chosen subformation is reset whenever the selected unit
                                ' changes.
                                If game.EditObj.UnitSelected <> clickunit Then
                                    game.EditObj.SFSelected = -1
                                End If
                                game.EditObj.UnitSelected = clickunit
                                ' The hex is bounds-checked before repainting, and it is repainted
                                ' with the map held before the click.
                                If game.SelectX > -1 And game.SelectY > -1 And game.SelectX <= game.Data.MapObj(game.EditObj.MapSelected).MapWidth And game.SelectY <= game.Data.MapObj(game.EditObj.MapSelected).MapHeight Then
                                    SubPartList(SubpartNr(MapId)).PaintCoordinate(Nothing, game.SelectX, game.SelectY, keepselectedM, game.EditObj.CounterAlpha, Nothing)
                                End If
                                ' The checks below apply only with rule 701 on, left/right click
                                ' mode on and a unit order mode chosen. Otherwise both buttons go
                                ' on to the common right and left click code further down.
                                If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True And game.EditObj.udsUnitOrderMode > 0 Then
                                    ' In left/right click mode a left click only reselects. The
                                    ' previous hex is passed as tx/ty so it joins the repaint
                                    ' list. History map mode (26) is excluded.
                                    If b = eMouseButton.Left AndAlso game.EditObj.OrderType <> 26 Then
                                        DrawLayersAndSuch()
                                        ' keepselectedX/Y/M, the hex selected before the click,
                                        ' becomes tx/ty/tmap, so UdsClickUnit repaints it along
                                        ' with the new selection and its highlights.
                                        ReturnObj = UdsClickUnit(keepselectedX, keepselectedY, keepselectedM, False)
                                        Return (ReturnObj)
                                    Else
                                        If b = eMouseButton.Right Then
                                            ' Right click on a hex marked in TempValue by the
                                            ' artillery scan opens the fire popup with the order
                                            ' unit as the only firer.
                                            If game.EditObj.OrderType = 11 AndAlso game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) > 0 AndAlso game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) < 9999 Then
                                                ' The order unit alone is the firer. OrderX/Y/Map
                                                ' and TargetX/Y/Map are both set to the clicked hex,
                                                ' and handleTimer reads TargetX/Y/Map when it
                                                ' resolves the battle.
                                                game.EditObj.TempUnitList = New UnitList
                                                game.EditObj.TempUnitList.Add(game.EditObj.OrderUnit, -1, -1, -1)
                                                game.EditObj.OrderX = game.SelectX
                                                game.EditObj.OrderY = game.SelectY
                                                game.EditObj.OrderMap = game.EditObj.MapSelected

                                                game.EditObj.TargetX = game.SelectX
                                                game.EditObj.TargetY = game.SelectY
                                                game.EditObj.TargetMap = game.EditObj.MapSelected

                                                ' OrderType stays 11. When the popup closes,
                                                ' PopUpRefresh arms the battle timer if the popup
                                                ' left units in TempUnitList, and cancels the order
                                                ' if the list is empty.
                                                game.EditObj.PopupValue = 22
                                                ReturnObj.AddCommand(5, 14)
                                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                ReturnObj.SetFlag(True)
                                                Return (ReturnObj)

                                            Else
                                                ' A transfer needs TempValue at the hex to be at
                                                ' least the unit's weight.
                                                If game.EditObj.OrderType = 18 AndAlso game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) >= game.HandyFunctionsObj.GetUnitWeight(game.EditObj.OrderUnit, False, False) Then
                                                    If game.EditObj.SoundOn = True Then
                                                        PlayAWave(game.AppPath + "sound/transfer.wav", game.EditObj, False, 0)
                                                    End If
                                                    ' DrawLayersAndSuch and the highlight rebuild follow
                                                    ' whatever the transfer returned in moveResult.
                                                    moveResult = game.ProcessingObj.LIS_DoStrategicTransfer(game.EditObj.OrderUnit, game.SelectX, game.SelectY, 0)
                                                    DrawLayersAndSuch()
                                                    ' UnitSelected is set to the order unit before the
                                                    ' rebuild, so UdsClickUnit builds highlights for the
                                                    ' transferred unit, with the clicked hex as both the
                                                    ' selection and tx/ty.
                                                    game.EditObj.UnitSelected = game.EditObj.OrderUnit
                                                    ReturnObj = UdsClickUnit(game.SelectX, game.SelectY, keepselectedM, False)
                                                    ReturnObj.SetFlag(True)

                                                    Return (ReturnObj)
                                                Else
                                                    ' Order 36 acts only when udsOrderPossible is True.
                                                    ' Otherwise the click passes the OrderType 1 and 48
                                                    ' checks below, which do not apply, and ends in the
                                                    ' common right-click code.
                                                    If game.EditObj.OrderType = 36 Then
                                                        If game.EditObj.udsOrderPossible = True Then
                                                            If game.EditObj.SoundOn = True Then
                                                                PlayAWave(game.AppPath + "sound/transfer.wav", game.EditObj, False, 0)
                                                            End If
                                                            ' The event ID is stored in rule 704. Selection,
                                                            ' OrderData and OrderX are then cleared, so the
                                                            ' rebuild starts with no unit.
                                                            Dim eventID1 As Integer = Val(game.Data.RuleVar(704))
                                                            ' The event runs before DrawLayersAndSuch and the
                                                            ' rebuild, so the repaint and the new highlights see
                                                            ' whatever map state the event left.
                                                            game.EventRelatedObj.DoCheckSpecificEvent(eventID1, 0, 0, 0, 0, 0, 0, 0, 0, False)
                                                            DrawLayersAndSuch()
                                                            game.EditObj.UnitSelected = -1
                                                            game.EditObj.OrderData = -1
                                                            game.EditObj.udsOrderPossible = False
                                                            game.EditObj.OrderX = -1

                                                            ReturnObj = UdsClickUnit(game.SelectX, game.SelectY, keepselectedM, False)
                                                            ReturnObj.SetFlag(True)
                                                            Return (ReturnObj)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            ' Right click with a pending move (OrderType 1). An
                                            ' adjacent attackable hex opens the attack popup, a
                                            ' ranged target opens the artillery popup, and any
                                            ' other hex is turned into a left click that either
                                            ' moves or cancels.
                                            If game.EditObj.OrderType = 1 Then
                                                If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True And game.EditObj.UnitSelected > -1 And game.EditObj.OrderUnit > -1 Then
                                                    Dim canAttackHex As Boolean = False
                                                    Dim unitX As Integer = game.Data.UnitObj(game.EditObj.OrderUnit).X
                                                    Dim unitY As Integer = game.Data.UnitObj(game.EditObj.OrderUnit).Y
                                                    ' X of -1 means the order unit is not on the map.
                                                    ' The attack and ranged checks are then skipped and
                                                    ' only the fall-through below applies.
                                                    If unitX > -1 Then
                                                        ' All 6 sides of the clicked hex are checked in
                                                        ' TempAttack. Any flag plus adjacency (distance 1)
                                                        ' turns the click into an attack popup and OrderType
                                                        ' 2, and PopUpRefresh later starts a timed battle
                                                        ' from it.
                                                        For LocT = 0 To 5
                                                            If game.EditObj.TempAttack(0).Value(game.SelectX, game.SelectY, LocT) = True Then
                                                                canAttackHex = True
                                                            End If
                                                        Next LocT

                                                        ' Adjacency is tested after the side scan. A flagged
                                                        ' hex two or more hexes away skips the attack popup
                                                        ' and can still be a ranged target below.
                                                        If game.HandyFunctionsObj.Distance(unitX, unitY, 0, game.SelectX, game.SelectY, 0, 1) = 1 Then
                                                            If canAttackHex = True Then
                                                                game.EditObj.PopupValue = 22
                                                                game.EditObj.TempUnitList = New UnitList
                                                                game.EditObj.TempUnitList.Add(game.EditObj.OrderUnit, -1, -1, -1)
                                                                ReturnObj.AddCommand(5, 14)
                                                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                ReturnObj.SetFlag(True)
                                                                ' OrderType is switched to 2 after the popup is
                                                                ' queued, so PopUpRefresh sees an attack order and
                                                                ' arms the timer when units were chosen.
                                                                game.EditObj.OrderType = 2
                                                                Return (ReturnObj)

                                                            End If
                                                        End If
                                                        ' TempLos above 0 marks a ranged target prepared by
                                                        ' UdsClickUnit, so the click becomes an artillery
                                                        ' order (11) on that hex.
                                                        If game.Data.RuleVar(419) > 0 Then
                                                            If game.EditObj.TempLos(0).Value(game.SelectX, game.SelectY) > 0 Then
                                                                game.EditObj.TempUnitList = New UnitList
                                                                game.EditObj.TempUnitList.Add(game.EditObj.OrderUnit, -1, -1, -1)
                                                                game.EditObj.OrderX = game.SelectX
                                                                game.EditObj.OrderY = game.SelectY
                                                                game.EditObj.OrderMap = game.EditObj.MapSelected

                                                                game.EditObj.TargetX = game.SelectX
                                                                game.EditObj.TargetY = game.SelectY
                                                                game.EditObj.TargetMap = game.EditObj.MapSelected

                                                                game.EditObj.PopupValue = 22
                                                                ReturnObj.AddCommand(5, 14)
                                                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                ReturnObj.SetFlag(True)
                                                                game.EditObj.OrderType = 11
                                                                Return (ReturnObj)
                                                            End If
                                                        End If
                                                    End If
                                                End If


                                                If game.EditObj.OrderUnit > -1 Then
                                                    ' Setting b to 1 passes this right click on to the
                                                    ' left-click code below, which carries out the move
                                                    ' for OrderType 1. The Else branch first rebuilds
                                                    ' the highlights and clears the order, so the same
                                                    ' fall-through then reaches the OrderType 0 path
                                                    ' instead.
                                                    If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(game.SelectX, game.SelectY, 0, game.Data.Turn, False, False, False) = False And game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) <= game.HandyFunctionsObj.GetLowestAp(game.EditObj.OrderUnit, False) Then
                                                        b = eMouseButton.Left
                                                    Else
                                                        ' UdsClickUnit rebuilds the highlights around the
                                                        ' clicked hex, and its return value is dropped.
                                                        ' OrderType is then set to 0, so the left-click code
                                                        ' below takes its OrderType 0 path and only
                                                        ' refreshes.
                                                        UdsClickUnit(game.SelectX, game.SelectY, 0, False)
                                                        game.EditObj.OrderType = 0
                                                        b = eMouseButton.Left
                                                    End If
                                                End If
                                            End If

                                            ' Group move right click. Only an adjacent hex with
                                            ' any TempAttack side opens the attack popup, and
                                            ' every other click falls through as a left click.
                                            If game.EditObj.OrderType = 48 Then
                                                If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True And game.EditObj.UnitSelected > -1 And game.EditObj.OrderUnit > -1 Then
                                                    Dim canAttackHex As Boolean = False
                                                    Dim unitX As Integer = game.Data.UnitObj(game.EditObj.OrderUnit).X
                                                    Dim unitY As Integer = game.Data.UnitObj(game.EditObj.OrderUnit).Y
                                                    If unitX > -1 Then
                                                        If game.HandyFunctionsObj.Distance(unitX, unitY, 0, game.SelectX, game.SelectY, 0, 1) = 1 Then
                                                            For LocT = 0 To 5
                                                                If game.EditObj.TempAttack(0).Value(game.SelectX, game.SelectY, LocT) = True Then
                                                                    canAttackHex = True
                                                                End If
                                                            Next LocT
                                                            If canAttackHex = True Then
                                                                game.EditObj.PopupValue = 22
                                                                game.EditObj.TempUnitList = New UnitList
                                                                game.EditObj.TempUnitList.Add(game.EditObj.OrderUnit, -1, -1, -1)
                                                                ReturnObj.AddCommand(5, 14)
                                                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                ReturnObj.SetFlag(True)
                                                                game.EditObj.OrderType = 2
                                                                Return (ReturnObj)
                                                            End If
                                                        End If

                                                    End If
                                                End If
                                                ' A group move right click always falls through to
                                                ' the left-click move code.
                                                b = eMouseButton.Left
                                            End If

                                            ' b is 1 here only because of the reassignments above.
                                            ' Without an order unit, the pending move is dropped
                                            ' and the panels are refreshed.
                                            If (game.EditObj.OrderType = 48 Or game.EditObj.OrderType = 1) AndAlso (b = eMouseButton.Left And game.EditObj.OrderUnit = -1) Then
                                                game.EditObj.OrderType = 0
                                                ReturnObj.AddCommand(4, 12)
                                                ReturnObj.AddCommand(4, 68)
                                                ReturnObj.AddCommand(4, 69)
                                                ReturnObj.AddCommand(4, 67)
                                                ReturnObj.AddCommand(4, 9)
                                                If game.EditObj.inSimpleEditor = True Then
                                                    ReturnObj.AddCommand(4, 99)
                                                End If
                                                ReturnObj.SetFlag(True)
                                                Return (ReturnObj)
                                            End If
                                        End If
                                    End If
                                End If


                                ' In the editor (Round 0) a right click only sets the anchor hex
                                ' for the road, river and bridge pencils.
                                If b = eMouseButton.Right Then
                                    If game.Data.Round = 0 Then
                                        game.EditObj.RightClickX = game.SelectX
                                        game.EditObj.RightCLickY = game.SelectY
                                    End If
                                    If game.Data.Round > 0 Then
                                        ' In play, a right click during order 9 may set the order
                                        ' target and then queues refreshes. Other orders do
                                        ' nothing more here on a right click.
                                        If game.EditObj.OrderType = 9 Then
                                            If game.EditObj.UnitSelected > -1 Then
                                                ' Order 9: a right click on another unit of the
                                                ' current regime makes it OrderTarget.
                                                If game.EditObj.OrderTarget <> game.EditObj.UnitSelected AndAlso game.EditObj.UnitSelected <> game.EditObj.OrderUnit Then
                                                    ' Only a unit of the regime whose turn it is becomes
                                                    ' OrderTarget here. The left-click version of order
                                                    ' 9 also accepts units that rule 528 allows.
                                                    If game.Data.Round > 0 And game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
                                                        game.EditObj.OrderTarget = game.EditObj.UnitSelected
                                                        ReturnObj.AddCommand(4, 30)
                                                    End If
                                                End If
                                            End If

                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnObj.AddCommand(4, 44)
                                                ReturnObj.AddCommand(4, 18)
                                                ReturnObj.AddCommand(4, 20)
                                                ReturnObj.AddCommand(4, 66)
                                            Else
                                                ReturnObj.AddCommand(4, 68)
                                                ReturnObj.AddCommand(4, 69)
                                                ReturnObj.AddCommand(4, 67)
                                                ReturnObj.AddCommand(4, 9)
                                            End If
                                        End If
                                    End If
                                End If

                                If b = eMouseButton.Left Then
                                    ' Round 0 is the editor. The current PencilType decides what a
                                    ' left click changes, and the repaint at the end of this
                                    ' method covers the clicked hex and, for terrain, its
                                    ' neighbours.
                                    If game.Data.Round = 0 Then
                                        ' Terrain pencil. PencilMode 0 paints one hex; any other
                                        ' mode flood-fills the connected area that matches the
                                        ' clicked hex's landscape and sprite.
                                        If game.EditObj.PencilType = 1 Then

                                            If game.EditObj.PencilMode = 0 Then
                                                ' 6 is the value of MsgBoxResult.Yes. keepselectedX
                                                ' is reused to hold the answer and stays Yes when
                                                ' the hex has no location.
                                                keepselectedX = 6
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                                    ' MsgBox returns a MsgBoxResult, which is stored in
                                                    ' keepselectedX as an Integer. No (7) leaves the hex
                                                    ' unchanged.
                                                    keepselectedX = MsgBox("There is a location in this hex. Are you sure to change landscape?", MsgBoxStyle.YesNo, "Decisive Campaigns : Ardennes")
                                                End If
                                                If keepselectedX = 6 Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType = game.EditObj.PencilData1
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr = game.EditObj.PencilData2
                                                    ' RandomizeHex gets the hex after the landscape type
                                                    ' and sprite are written, in the same order as in
                                                    ' landscapeFill.
                                                    game.HandyFunctionsObj.RandomizeHex(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                    ' Sea hexes cannot keep an owner, so the regime is
                                                    ' cleared.
                                                    If game.Data.LandscapeTypeObj(game.EditObj.PencilData1).IsSea = True Then
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                                    End If

                                                End If

                                            Else
                                                ' The fill starts at the selected hex. TempCoordList
                                                ' is emptied before DoRefresh, so the refresh paints
                                                ' from an empty list and so repaints the whole
                                                ' subpart.
                                                landscapeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If
                                        ElseIf game.EditObj.PencilType = 10 Then
                                            ' Special pencil (PencilType 10). It writes
                                            ' SpecialType and SpecialSprite, and both the
                                            ' single-hex and the fill mode call DoRefresh.
                                            If game.EditObj.PencilMode = 0 Then
                                                keepselectedX = 6

                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialType = game.EditObj.PencilData1
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialSprite = game.EditObj.PencilData2

                                                DoRefresh()
                                            Else
                                                specialFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If
                                        ElseIf game.EditObj.PencilType = 9 Then 'areacode
                                            ' Area codes are written in slot PencilData1 with the
                                            ' value PencilData2. The single-hex mode calls no
                                            ' DoRefresh; the common code at the end of this method
                                            ' repaints the hex.
                                            If game.EditObj.PencilMode = 0 Then

                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(game.EditObj.PencilData1) = game.EditObj.PencilData2

                                            Else
                                                areacodeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If
                                        ElseIf game.EditObj.PencilType = 11 Then
                                            If game.EditObj.PencilMode = 0 Then

                                                ' SetHexLibVarValue writes PencilData2 into slot
                                                ' PencilData1. The fill version matches the seed
                                                ' hex's value in that slot.
                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SetHexLibVarValue(game.EditObj.PencilData1, game.EditObj.PencilData2)

                                            Else
                                                hexLibVarFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                game.EditObj.TempCoordList = New CoordList
                                                DoRefresh()
                                            End If
                                        ElseIf game.EditObj.PencilType = 2 Then
                                            ' HexFacing is 1-based here, since 1 is subtracted
                                            ' before indexing the six side arrays. It is called in
                                            ' both directions so the shared edge is set on both
                                            ' hexes. The anchor is RightClickX/Y.
                                            exchange = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                            LocT = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                            ' Only a facing above -1 is used, and the anchor moves
                                            ' only then. A click on a hex for which HexFacing
                                            ' gives -1 therefore leaves every side and the anchor
                                            ' unchanged.
                                            If exchange > -1 Then
                                                exchange = exchange - 1
                                                LocT = LocT - 1
                                                ' Each side toggles on its own current value, so the
                                                ' two sides of an edge do not stay matched if they
                                                ' start out of step.
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(exchange) = -1 Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(exchange) = game.EditObj.PencilData1
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(exchange) = -1
                                                End If
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(LocT) = -1 Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(LocT) = game.EditObj.PencilData1
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(LocT) = -1
                                                End If
                                                ' The anchor moves to the clicked hex, so successive
                                                ' clicks draw a connected line.
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                            End If
                                        ElseIf game.EditObj.PencilType = 3 Then
                                            ' Owner painting skips sea hexes. Clicking a hex that
                                            ' already has PencilData1 clears it, and PencilData1
                                            ' above RegimeCounter paints no owner.
                                            If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea = False Then
                                                ' Painting a hex with the owner it already has
                                                ' clears it. PencilMode 0 clears only this hex, and
                                                ' any other mode clears the connected area of that
                                                ' owner through regimeFill(-1).
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.EditObj.PencilData1 Then
                                                    If game.EditObj.PencilMode = 0 Then
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                                    Else
                                                        regimeFill(-1)
                                                        game.EditObj.TempCoordList = New CoordList
                                                        DoRefresh()
                                                    End If
                                                Else
                                                    If game.EditObj.PencilMode = 0 Then
                                                        ' Example: with RegimeCounter 3 (regimes 0 to 3),
                                                        ' PencilData1 of 4 writes -1, so no owner is
                                                        ' painted.
                                                        If game.EditObj.PencilData1 > game.Data.RegimeCounter Then
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                                        Else
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.EditObj.PencilData1
                                                        End If

                                                    Else
                                                        If game.EditObj.PencilData1 > game.Data.RegimeCounter Then
                                                            regimeFill(-1)
                                                        Else
                                                            regimeFill(game.EditObj.PencilData1)
                                                        End If
                                                        game.EditObj.TempCoordList = New CoordList
                                                        DoRefresh()
                                                    End If
                                                End If
                                            End If
                                        ElseIf game.EditObj.PencilType = 4 Then
                                            ' A town is placed only where the hex has no location
                                            ' yet.
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location = -1 Then
                                                ' EditorPlaceLocation returns -1 when a prompt is
                                                ' refused and Nothing otherwise, and Nothing becomes
                                                ' 0 in the Integer exchange.
                                                exchange = EditorPlaceLocation()
                                            End If

                                        ElseIf game.EditObj.PencilType = 5 Then
                                            exchange = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                            LocT = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                            If exchange > -1 Then
                                                exchange = exchange - 1
                                                LocT = LocT - 1
                                                ' Both sides follow the anchor's side: if it is
                                                ' empty both are set, otherwise both are cleared.
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(exchange) = -1 Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(exchange) = game.EditObj.PencilData1
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RiverType(LocT) = game.EditObj.PencilData1
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RiverType(LocT) = -1
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(exchange) = -1
                                                End If
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RiverType(LocT) = -1 Then

                                                End If
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                            End If
                                        ElseIf game.EditObj.PencilType = 6 Then
                                            exchange = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                            LocT = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                            If exchange > -1 Then
                                                exchange = exchange - 1
                                                LocT = LocT - 1
                                                ' Bridges toggle each side on its own value, like
                                                ' roads.
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(exchange) = False Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(exchange) = True
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(exchange) = False
                                                End If
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(LocT) = False Then
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(LocT) = True
                                                Else
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(LocT) = False
                                                End If
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                            End If

                                        End If

                                        ' After any editor pencil, OrderType decides the refresh
                                        ' commands. OrderType 1 in the editor moves a unit with
                                        ' EditorMovement and returns at once.
                                        If game.EditObj.OrderType = 0 Then
                                            ReturnObj.AddCommand(4, 18)
                                            ReturnObj.AddCommand(4, 20)
                                            ReturnObj.AddCommand(4, 44)
                                        Else
                                            If game.EditObj.OrderType = 1 Then

                                                ' Editor moves use EditorMovement, not
                                                ' ExecuteMovement.
                                                game.ProcessingObj.EditorMovement(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, game.SelectX, game.SelectY, game.EditObj.MapSelected)

                                                game.EditObj.OrderType = 0
                                                ' The moved unit stays selected after the editor
                                                ' move, and OrderType goes back to 0.
                                                game.EditObj.UnitSelected = game.EditObj.OrderUnit
                                                If game.Data.RuleVar(839) = 0 Then
                                                    ReturnObj.AddCommand(4, 18)
                                                    ReturnObj.AddCommand(4, 20)
                                                    ReturnObj.AddCommand(4, 12)
                                                    ReturnObj.AddCommand(4, 66)
                                                    ReturnObj.AddCommand(4, 44)
                                                Else
                                                    ReturnObj.AddCommand(4, 69)
                                                    ReturnObj.AddCommand(4, 12)
                                                    ReturnObj.AddCommand(4, 67)
                                                    ReturnObj.AddCommand(4, 68)
                                                    ReturnObj.AddCommand(4, 9)
                                                    If game.EditObj.inSimpleEditor = True Then
                                                        ReturnObj.AddCommand(4, 99)
                                                    End If
                                                End If
                                                ReturnObj.SetFlag(True)
                                                Return (ReturnObj)
                                            ElseIf game.EditObj.OrderType = 3 Then
                                                ReturnObj.AddCommand(4, 18)
                                                ReturnObj.AddCommand(4, 20)
                                                ReturnObj.AddCommand(4, 44)
                                            ElseIf game.EditObj.OrderType = 4 Then
                                                ReturnObj.AddCommand(4, 18)
                                                ReturnObj.AddCommand(4, 20)
                                                ReturnObj.AddCommand(4, 44)
                                            ElseIf game.EditObj.OrderType = 5 Then
                                                ReturnObj.AddCommand(4, 18)
                                                ReturnObj.AddCommand(4, 20)
                                                ReturnObj.AddCommand(4, 44)
                                            ElseIf game.EditObj.OrderType = 20 Then
                                                ReturnObj.AddCommand(4, 18)
                                                ReturnObj.AddCommand(4, 20)
                                                ReturnObj.AddCommand(4, 44)
                                            ElseIf game.EditObj.OrderType = 21 Then
                                                ReturnObj.AddCommand(4, 18)
                                                ReturnObj.AddCommand(4, 20)
                                                ReturnObj.AddCommand(4, 44)
                                            End If
                                        End If

                                    End If
                                    ' With the supply layer on in play, a left click also shows or
                                    ' clears the supply path, on top of any order handling below.
                                    If game.Data.Round > 0 Then
                                        If game.EditObj.LayerSupplyOn = True Then
                                            ' A second click on the same hex and map clears both
                                            ' the anchor and the path. Any other hex starts a new
                                            ' path from that hex.
                                            If game.EditObj.RightClickX = game.SelectX And game.EditObj.RightCLickY = game.SelectY And game.EditObj.RightClickMap = game.EditObj.MapSelected Then
                                                game.EditObj.RightClickX = -1
                                                game.EditObj.RightCLickY = -1
                                                game.EditObj.SupplyPath = Nothing
                                            Else
                                                game.EditObj.SupplyPath = New CoordList
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                                game.EditObj.RightClickMap = game.EditObj.MapSelected
                                                Dim prevposX As Integer
                                                Dim prevposY As Integer
                                                Dim prevposMap As Integer
                                                Dim posX As Integer
                                                Dim posY As Integer
                                                Dim posmap As Integer
                                                posX = game.EditObj.RightClickX
                                                posY = game.EditObj.RightCLickY
                                                posmap = game.EditObj.RightClickMap
                                                ' Follows the TempSupCameFrom back-pointers from the
                                                ' clicked hex. The path ends at the first entry with
                                                ' onmap False, and the loop ends only if the chain
                                                ' reaches such an entry. Clicking the same hex again
                                                ' clears the path.
                                                Do While game.EditObj.TempSupCameFrom(posmap).Value(posX, posY).onmap = True
                                                    ' Entries are added from the clicked hex backwards,
                                                    ' so the path list starts at the clicked hex and
                                                    ' ends where the back-pointers stop.
                                                    game.EditObj.SupplyPath.AddCoord(posX, posY, posmap)
                                                    prevposX = game.EditObj.TempSupCameFrom(posmap).Value(posX, posY).x
                                                    prevposY = game.EditObj.TempSupCameFrom(posmap).Value(posX, posY).y
                                                    prevposMap = game.EditObj.TempSupCameFrom(posmap).Value(posX, posY).map
                                                    posX = prevposX
                                                    posY = prevposY
                                                    posmap = prevposMap

                                                Loop
                                            End If

                                            ReturnObj.AddCommand(4, 18)
                                            ReturnObj.AddCommand(4, 20)
                                            ReturnObj.AddCommand(4, 44)
                                            ReturnObj.AddCommand(4, 12)
                                        End If
                                    End If
                                    If game.Data.Round > 0 Then
                                        ' OrderType 0 or 26 only queues refreshes. Every other
                                        ' order is dispatched below.
                                        If game.EditObj.OrderType = 0 Or game.EditObj.OrderType = 26 Then
                                            If game.Data.RuleVar(839) = 0 Then
                                                ReturnObj.AddCommand(4, 18)
                                                ReturnObj.AddCommand(4, 20)
                                                ReturnObj.AddCommand(4, 44)
                                            Else
                                                ReturnObj.AddCommand(4, 69)
                                                ReturnObj.AddCommand(4, 68)
                                            End If
                                        Else
                                            ' Order 43: clicking a hex with TempValue 0 passes 41
                                            ' to Form3.Initialize and ends the order.
                                            If game.EditObj.OrderType = 43 Then
                                                ' The order acts only on a hex whose TempValue is 0.
                                                ' Any other value leaves the order pending, and the
                                                ' click ends with the common repaint at the end of
                                                ' this method.
                                                If game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) = 0 Then

                                                    Dim player As Form3
                                                    ' Form3 is built with formref, and Initialize is
                                                    ' called with the game data and 41. The order then
                                                    ' ends and TempCoordList is emptied.
                                                    player = New Form3(formref)
                                                    player.Initialize(game.Data, 41, 0, 0, game, -1)
                                                    game.EditObj.OrderType = 0
                                                    game.EditObj.TempCoordList = New CoordList

                                                    ReturnObj.AddCommand(4, 12)
                                                    ReturnObj.AddCommand(4, 29)
                                                    ReturnObj.SetFlag(True)
                                                    Return (ReturnObj)
                                                End If
                                            Else

                                                ' Moves. tempunit lists the units to move, and each
                                                ' one is then checked and moved in turn. A refusal,
                                                ' an unreachable hex or a battle returns at once, so
                                                ' units later in the list do not move.
                                                If game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48 Then
                                                    Dim tempunit As SimpleList
                                                    tempunit = New SimpleList
                                                    If game.EditObj.OrderType = 1 Then
                                                        ' Units that receive the move. OrderType 1 moves
                                                        ' OrderUnit alone. For 48, rule 954 = 1 takes every
                                                        ' placed own non-PreDef unit in OrderUnit's hex;
                                                        ' otherwise it takes every own non-PreDef unit with
                                                        ' the same Historical.
                                                        tempunit.Add(game.EditObj.OrderUnit, 1, 0, 0, 0, 0, 0, True, False)
                                                    ElseIf game.Data.RuleVar(954) = 1 Then
                                                        For LocT = 0 To game.Data.UnitCounter
                                                            ' OrderUnit itself passes this test when it is
                                                            ' placed, of the current regime and not predefined,
                                                            ' so it is moved as part of the list.
                                                            If game.Data.UnitObj(LocT).X > -1 And game.Data.UnitObj(LocT).X = game.Data.UnitObj(game.EditObj.OrderUnit).X And game.Data.UnitObj(LocT).Y = game.Data.UnitObj(game.EditObj.OrderUnit).Y And game.Data.UnitObj(LocT).Regime = game.Data.Turn And game.Data.UnitObj(LocT).PreDef = -1 Then
                                                                tempunit.Add(LocT, 1, 0, 0, 0, 0, 0, True, False)
                                                            End If
                                                        Next LocT
                                                    Else

                                                        Dim hisnr As Integer
                                                        hisnr = game.Data.UnitObj(game.EditObj.OrderUnit).Historical
                                                        For LocT = 0 To game.Data.UnitCounter
                                                            If game.Data.UnitObj(LocT).Historical = hisnr And game.Data.UnitObj(LocT).Regime = game.Data.Turn And game.Data.UnitObj(LocT).PreDef = -1 Then
                                                                tempunit.Add(LocT, 1, 0, 0, 0, 0, 0, True, False)
                                                            End If
                                                        Next LocT
                                                    End If

                                                    ' OrderUnit is overwritten with each list member, so
                                                    ' after the loop it holds the last unit processed.
                                                    ' The later refresh and reselection use that unit.
                                                    For LocT = 0 To tempunit.Counter
                                                        game.EditObj.OrderUnit = tempunit.Id(LocT)

                                                        If game.EditObj.OrderType = 48 Then
                                                            ' The move grid is recomputed for each group member
                                                            ' so the TempValue reachability test below uses that
                                                            ' unit's own costs.
                                                            game.HandyFunctionsObj.MakeMovePrediction(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, True, False, False, False, False, 0, True, True, False, False, False, False, False, -1, False, False)
                                                        End If

                                                        ' With OldUnit at -1, any later DrawLayersAndSuch
                                                        ' sees a change of selection from no unit.
                                                        game.EditObj.OldUnit = -1
                                                        ' UnitCounter is the last index, so > 14 means at
                                                        ' least 16 units are already there. The limit
                                                        ' applies only in hexes owned by the current regime
                                                        ' or unowned ones. On refusal the selection goes
                                                        ' back to the hex held before the click.
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter > 14 And (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Or game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1) Then
                                                            game.EditObj.FeedBackString = "Already max ammount of 16 units in that hex."
                                                            If game.Data.RuleVar(839) = 0 Then
                                                                ReturnObj.AddCommand(4, 29)
                                                                ReturnObj.AddCommand(4, 66)
                                                            Else
                                                                ReturnObj.AddCommand(4, 12)
                                                                ReturnObj.AddCommand(4, 68)
                                                                ReturnObj.AddCommand(4, 69)
                                                                ReturnObj.AddCommand(4, 67)
                                                                ReturnObj.AddCommand(4, 9)
                                                                If game.EditObj.inSimpleEditor = True Then
                                                                    ReturnObj.AddCommand(4, 99)
                                                                End If
                                                            End If
                                                            ' Only SelectX/SelectY are restored. UnitSelected
                                                            ' keeps the unit this click chose.
                                                            game.SelectX = keepselectedX
                                                            game.SelectY = keepselectedY
                                                            Return (ReturnObj)
                                                        Else
                                                            ' A unit already in the target hex is refused only
                                                            ' for single moves. Group moves skip this test, so a
                                                            ' member already in the target hex goes on to the
                                                            ' reachability test.
                                                            If game.Data.UnitObj(game.EditObj.OrderUnit).X = game.SelectX And game.Data.UnitObj(game.EditObj.OrderUnit).Y = game.SelectY And game.Data.UnitObj(game.EditObj.OrderUnit).Map = game.EditObj.MapSelected And game.EditObj.OrderType <> 48 Then
                                                                game.EditObj.FeedBackString = "Unit is already in this hex."
                                                                If game.Data.RuleVar(839) = 0 Then
                                                                    ReturnObj.AddCommand(4, 29)
                                                                    ReturnObj.AddCommand(4, 66)
                                                                Else
                                                                    ReturnObj.AddCommand(4, 12)
                                                                    ReturnObj.AddCommand(4, 68)
                                                                    ReturnObj.AddCommand(4, 69)
                                                                    ReturnObj.AddCommand(4, 67)
                                                                    ReturnObj.AddCommand(4, 9)
                                                                    If game.EditObj.inSimpleEditor = True Then
                                                                        ReturnObj.AddCommand(4, 99)
                                                                    End If
                                                                End If
                                                                game.SelectX = keepselectedX
                                                                game.SelectY = keepselectedY
                                                                If game.EditObj.OrderType = 1 Then
                                                                    Return (ReturnObj)
                                                                End If
                                                            Else
                                                                ' TempValue below 9999 marks a reachable hex.
                                                                If game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.SelectX, game.SelectY) < 9999 Then

                                                                    ' The question about a damaged location is asked
                                                                    ' only for units with air or naval subformations
                                                                    ' that move into a hex holding a location.
                                                                    If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.OrderUnit, False, False, False) Or game.HandyFunctionsObj.HasUnitNavySF(game.EditObj.OrderUnit) Then
                                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                                                            ' LocT = 0 limits the question to the first unit of
                                                                            ' the list. Answering No jumps to continuesub, which
                                                                            ' leaves the unit loop, so no unit of the list
                                                                            ' moves. The click then ends with flag False after
                                                                            ' the subpart loop.
                                                                            If LocT = 0 And game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).StructuralPts < game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).Type).StructuralPts Then
                                                                                If MsgBox("Are you sure you want to move into a damaged location?", MsgBoxStyle.YesNo, "Decisive Campaigns : Ardennes") = MsgBoxResult.No Then
                                                                                    GoTo continuesub
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                    ' DoCardSlot is set to -1 just before
                                                                    ' ExecuteMovement. Any value above -1 afterwards can
                                                                    ' therefore only come from the movement itself.
                                                                    game.EditObj.DoCardSlot = -1
                                                                    game.EditObj.AreaX = -1
                                                                    game.EditObj.AreaY = -1
                                                                    game.EditObj.AreaMap = -1

                                                                    ' ExecuteMovement starts from the order unit's
                                                                    ' stored X, Y and map and ends at the clicked hex.
                                                                    ' BattleUnit in its result tells whether a battle
                                                                    ' started, and CList lists the hexes of the move.
                                                                    moveResult = game.ProcessingObj.ExecuteMovement(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, game.SelectX, game.SelectY, game.EditObj.MapSelected, False, False)
                                                                    Dim Sped As Integer
                                                                    Dim Sped2 As Integer
                                                                    ' The movement sound plays for the first unit only
                                                                    ' (LocT = 0). Sped indexes SFTypeObj and Sped2
                                                                    ' indexes SFObj. A MoveType of -1 uses the type's
                                                                    ' MoveWAV; otherwise the file name comes from
                                                                    ' TempString(900 + MoveType).
                                                                    Sped = game.HandyFunctionsObj.GetLowestSpeed(game.EditObj.OrderUnit, -1, False)
                                                                    Sped2 = game.HandyFunctionsObj.GetLowestSpeed(game.EditObj.OrderUnit, -1, True)
                                                                    If Sped > -1 And LocT = 0 Then
                                                                        If game.Data.SFObj(Sped2).MoveType = -1 Then
                                                                            If Len(game.Data.SFTypeObj(Sped).MoveWAV) > 0 Then
                                                                                PlayAWave(game.AppPath & "sound/" & game.Data.SFTypeObj(Sped).MoveWAV, game.EditObj, False, 0)
                                                                            End If
                                                                        Else
                                                                            If Len(game.Data.TempString(900 + game.Data.SFObj(Sped2).MoveType)) > 0 Then
                                                                                PlayAWave(game.AppPath & "sound/" & game.Data.TempString(900 + game.Data.SFObj(Sped2).MoveType), game.EditObj, False, 0)
                                                                            End If
                                                                        End If
                                                                    End If

                                                                    ' BattleUnit -1 means the move finished without
                                                                    ' starting a combat.
                                                                    If moveResult.BattleUnit = -1 Then
                                                                        If game.EditObj.OrderType = 48 Then
                                                                            'no unit deselection for group move
                                                                        Else
                                                                            game.EditObj.OrderType = 0
                                                                        End If
                                                                        ' UnitSelected follows the moving unit, so for a
                                                                        ' group the last unit moved ends up selected.
                                                                        game.EditObj.UnitSelected = game.EditObj.OrderUnit
                                                                        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
                                                                            If moveResult.OK = True Then
                                                                                ' In left/right click mode the moved path joins
                                                                                ' TempCoordListLastMove, so the next UdsClickUnit
                                                                                ' repaints those hexes.
                                                                                game.EditObj.TempCoordListLastMove.AddList(moveResult.CList)
                                                                            End If
                                                                        Else
                                                                            ' Outside left/right click mode the moved path
                                                                            ' becomes TempCoordList itself, so the next paint
                                                                            ' covers those hexes.
                                                                            If moveResult.OK = True Then
                                                                                game.EditObj.TempCoordList = moveResult.CList
                                                                            End If
                                                                        End If
                                                                        If game.EditObj.ShowAirRange = True And game.Data.RuleVar(419) > 0 And game.Data.Product >= 6 Then
                                                                            If game.EditObj.UnitSelected > -1 Then
                                                                                ' Line of sight is recomputed from the unit's new
                                                                                ' hex and copied into the air range fields, in the
                                                                                ' same way as at the start of DrawLayersAndSuch.
                                                                                game.HandyFunctionsObj.SetTempLos(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 19, False, False)
                                                                                game.EditObj.airRangeTempLos = game.EditObj.TempLos(0).Clone
                                                                                game.EditObj.airRangeMaxObstruct = game.EditObj.TempObstruct(0).Clone
                                                                            End If

                                                                        End If
                                                                        If game.Data.RuleVar(839) = 0 Then
                                                                            ReturnObj.AddCommand(4, 44)
                                                                            ReturnObj.AddCommand(4, 20)
                                                                            ReturnObj.AddCommand(4, 18)
                                                                            ReturnObj.AddCommand(4, 12)
                                                                            ReturnObj.AddCommand(4, 29)
                                                                            ReturnObj.AddCommand(4, 66)
                                                                        Else
                                                                            ReturnObj.AddCommand(4, 12)
                                                                            ReturnObj.AddCommand(4, 68)
                                                                            ReturnObj.AddCommand(4, 69)
                                                                            ReturnObj.AddCommand(4, 67)
                                                                            ReturnObj.AddCommand(4, 9)
                                                                            If game.EditObj.inSimpleEditor = True Then
                                                                                ReturnObj.AddCommand(4, 99)
                                                                            End If
                                                                        End If
                                                                        ' The unit is reselected at its new hex and its
                                                                        ' highlights are rebuilt. ReturnObj is replaced by
                                                                        ' UdsClickUnit's result, so in this mode the
                                                                        ' commands queued above are dropped.
                                                                        If game.Data.RuleVar(701) > 0 And game.EditObj.useLeftRightClickMode = True Then
                                                                            ' SelectX/SelectY move to the unit's new hex before
                                                                            ' UdsClickUnit, which predicts from the selection.
                                                                            ' The new hex is also passed as tx/ty.
                                                                            game.SelectX = game.Data.UnitObj(game.EditObj.OrderUnit).X
                                                                            game.SelectY = game.Data.UnitObj(game.EditObj.OrderUnit).Y
                                                                            ReturnObj = UdsClickUnit(game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, keepselectedM, False)
                                                                        End If
                                                                        ReturnObj.SetFlag(True)

                                                                        If game.EditObj.LayerSupplyOn = True Then
                                                                            game.EditObj.TempCoordList = New CoordList
                                                                            ' The supply layer is rebuilt for the moved unit
                                                                            ' with an empty repaint list.
                                                                            game.HandyFunctionsObj.MakeSupplyLayer(game.EditObj.OrderUnit, False)
                                                                        End If

                                                                        ' DoCardSlot above -1 after the move means the
                                                                        ' movement triggered a card. Cards with an area slot
                                                                        ' open popup 1, cards with UnitSelect open popup 3,
                                                                        ' and others are played directly below.
                                                                        If game.EditObj.DoCardSlot > -1 Then
                                                                            If game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot > -1 Then
                                                                                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                                                                                ' AreaSlot and AreaValue are copied from the card
                                                                                ' for the popup. PopUpRefresh sets them back to -1
                                                                                ' when it runs.
                                                                                game.EditObj.AreaSlot = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot
                                                                                game.EditObj.AreaValue = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaValue
                                                                                game.EditObj.PopupValue = 1
                                                                                ReturnObj.AddCommand(5, 14)
                                                                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                                ReturnObj.SetFlag(True)
                                                                                game.EditObj.OrderType = 0
                                                                                Return (ReturnObj)
                                                                            End If
                                                                            If game.Data.ActionCardObj(game.EditObj.DoCardSlot).UnitSelect = True Then
                                                                                game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                                                                                game.EditObj.PopupValue = 3
                                                                                ReturnObj.AddCommand(5, 14)
                                                                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                                ReturnObj.SetFlag(True)
                                                                                game.EditObj.OrderType = 0
                                                                                Return (ReturnObj)
                                                                            End If
                                                                            ' MessCounter is saved before PlayCard. A higher
                                                                            ' count afterwards means the card added messages,
                                                                            ' and they are shown with popup 0.
                                                                            Sped = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                                                            game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)
                                                                            ' A non-empty LoadGame after PlayCard makes this
                                                                            ' click load that game at once, with the wait cursor
                                                                            ' shown during the load.
                                                                            If Len(game.Data.LoadGame) > 0 Then
                                                                                game.FormRef.Cursor = Cursors.WaitCursor
                                                                                ' FormRef is kept and put back around LoadGameNow,
                                                                                ' so the game keeps this form reference after the
                                                                                ' load.
                                                                                Dim tempform As Form = game.FormRef
                                                                                game.HandyFunctionsObj.LoadGameNow()
                                                                                game.FormRef = tempform
                                                                                game.FormRef.Cursor = Cursors.Default

                                                                                ' After the load only command (3, 13) is queued, and
                                                                                ' OrderType is cleared.
                                                                                ReturnObj.AddCommand(3, 13)
                                                                                game.EditObj.OrderType = 0
                                                                                Return (ReturnObj)
                                                                            End If
                                                                            Dim cntra As Integer
                                                                            cntra = 0
                                                                            ' After a card, production slots 0..3 of every
                                                                            ' location whose hex on MapSelected belongs to the
                                                                            ' current regime are checked. Items that can no
                                                                            ' longer be produced are cleared together with their
                                                                            ' remainder and percent.
                                                                            For Sped2 = 0 To game.Data.LocCounter
                                                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(Sped2).X, game.Data.LocObj(Sped2).Y).Regime = game.Data.Turn Then
                                                                                    For loopX = 0 To 3
                                                                                        If game.Data.LocObj(Sped2).Production(loopX) > -1 Then
                                                                                            ' CanProduceItem is asked about each filled slot,
                                                                                            ' and a False result empties the slot. Example: a
                                                                                            ' location producing items 5, -1, 8, -1, where 8 can
                                                                                            ' no longer be built, ends with 5, -1, -1, -1, and
                                                                                            ' both slot 2's remainder and its percent become 0.
                                                                                            If game.HandyFunctionsObj.CanProduceItem(Sped2, game.Data.Turn, game.Data.LocObj(Sped2).Production(loopX), -1, False, True).result = False Then
                                                                                                cntra = cntra + 1
                                                                                                game.Data.LocObj(Sped2).Production(loopX) = -1
                                                                                                game.Data.LocObj(Sped2).ProdPointRemainder(loopX) = 0
                                                                                                game.Data.LocObj(Sped2).ProdPercent(loopX) = 0
                                                                                            End If
                                                                                        End If
                                                                                    Next loopX
                                                                                End If
                                                                            Next Sped2
                                                                            ' Sped was reused to hold the message count from
                                                                            ' before PlayCard, so this compares the counts
                                                                            ' before and after the card.
                                                                            If game.Data.RegimeObj(game.Data.Turn).MessCounter > Sped Then
                                                                                game.EditObj.PopupValue = 0
                                                                                game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                                                                ReturnObj.AddCommand(5, 14)
                                                                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                                ReturnObj.SetFlag(True)
                                                                                Return (ReturnObj)
                                                                            End If

                                                                        End If
                                                                    Else

                                                                        game.TempCombat = New CombatClass(game, False)
                                                                        ' locD is the battle hex from the movement result.
                                                                        ' It is the target for both a normal attack and
                                                                        ' intercept fire.
                                                                        locD = New Coordinate
                                                                        locD.x = moveResult.BattleX
                                                                        locD.y = moveResult.BattleY
                                                                        locD.map = moveResult.BattleMap
                                                                        ' Intercept fire is not fought here. The battle
                                                                        ' timer is armed with 100 ms and frame 10, and
                                                                        ' handleTimer resolves the combat with order type 99
                                                                        ' when it expires. tempDidInterceptList records the
                                                                        ' interceptors' hexes so DoRefresh adds them to the
                                                                        ' repaint list.
                                                                        If moveResult.BattleIntercept = False Then
                                                                            ' Normal battle. BattleUnit is the only entry in
                                                                            ' TempUnitList, and combat Init runs at once with
                                                                            ' the pending OrderType rather than through the
                                                                            ' battle timer.
                                                                            game.EditObj.TempUnitList = New UnitList
                                                                            game.EditObj.TempUnitList.Add(moveResult.BattleUnit, -1, -1, -1)
                                                                            game.EditObj.DoCardSlot = -1
                                                                            ' From here on, moveResult holds the combat Init
                                                                            ' result, not the movement result.
                                                                            moveResult = game.TempCombat.Init(locD, 1, game.EditObj.TempUnitList, game.EditObj.OrderType, False, False)
                                                                        Else
                                                                            If game.EditObj.quickInterceptCombat = True Then

                                                                                ' OrderType and TempValue are reset before the timer
                                                                                ' is armed, so no move order and no reachable hex
                                                                                ' remain while the intercept animation runs.
                                                                                game.EditObj.OrderType = 0

                                                                                game.HandyFunctionsObj.RedimTempValue(9999)
                                                                                game.EditObj.BattleTimerActive = True

                                                                                game.EditObj.battleTimerInterceptFire = True
                                                                                game.EditObj.BattleTimer = Date.Now + New TimeSpan(0, 0, 0, 0, 100)
                                                                                game.EditObj.BattleAnimNr = 10
                                                                                ' GetInterceptFireUnits picks the firers for the
                                                                                ' battle hex. They become TempUnitList, which
                                                                                ' handleTimer passes to combat Init when the timer
                                                                                ' expires.
                                                                                game.EditObj.TempUnitList = game.HandyFunctionsObj.GetInterceptFireUnits(moveResult.BattleUnit, moveResult.BattleX, moveResult.BattleY)

                                                                                game.EditObj.DoCardSlot = -1
                                                                                game.EditObj.TargetX = locD.x
                                                                                game.EditObj.TargetY = locD.y
                                                                                game.EditObj.TargetMap = locD.map

                                                                                game.EditObj.TempCoordList = New CoordList
                                                                                game.EditObj.tempDidInterceptList = New CoordList
                                                                                ' One coordinate per firer is stored, on map 0.
                                                                                ' counter is the last index, so an empty firer list
                                                                                ' adds nothing.
                                                                                For loopX = 0 To game.EditObj.TempUnitList.counter
                                                                                    game.EditObj.tempDidInterceptList.AddCoord(game.Data.UnitObj(game.EditObj.TempUnitList.unr(loopX)).X, game.Data.UnitObj(game.EditObj.TempUnitList.unr(loopX)).Y, 0)
                                                                                Next loopX
                                                                                ' DoRefresh runs directly, so the map is repainted
                                                                                ' during this click rather than through a queued
                                                                                ' command.
                                                                                DoRefresh()
                                                                                ReturnObj.SetFlag(True)
                                                                                Return (ReturnObj)
                                                                            Else
                                                                                ' This branch arms the timer exactly like the
                                                                                ' quick-intercept branch. quickInterceptCombat
                                                                                ' otherwise changes only how the frame advances in
                                                                                ' handleTimer.
                                                                                game.EditObj.OrderType = 0

                                                                                game.HandyFunctionsObj.RedimTempValue(9999)
                                                                                game.EditObj.BattleTimerActive = True

                                                                                game.EditObj.battleTimerInterceptFire = True
                                                                                game.EditObj.BattleTimer = Date.Now + New TimeSpan(0, 0, 0, 0, 100)
                                                                                game.EditObj.BattleAnimNr = 10
                                                                                game.EditObj.TempUnitList = game.HandyFunctionsObj.GetInterceptFireUnits(moveResult.BattleUnit, moveResult.BattleX, moveResult.BattleY)

                                                                                game.EditObj.DoCardSlot = -1
                                                                                game.EditObj.TargetX = locD.x
                                                                                game.EditObj.TargetY = locD.y
                                                                                game.EditObj.TargetMap = locD.map

                                                                                game.EditObj.TempCoordList = New CoordList
                                                                                game.EditObj.tempDidInterceptList = New CoordList
                                                                                For loopX = 0 To game.EditObj.TempUnitList.counter
                                                                                    game.EditObj.tempDidInterceptList.AddCoord(game.Data.UnitObj(game.EditObj.TempUnitList.unr(loopX)).X, game.Data.UnitObj(game.EditObj.TempUnitList.unr(loopX)).Y, 0)
                                                                                Next loopX
                                                                                DoRefresh()
                                                                                ReturnObj.SetFlag(True)
                                                                                Return (ReturnObj)
                                                                            End If
                                                                        End If

                                                                        ' moveResult now holds the combat Init result. OK
                                                                        ' True shows the battle through popup 7 when rule
                                                                        ' 839 is 1, or through command (3, 5) otherwise, as
                                                                        ' handleTimer does after an animated battle.
                                                                        If moveResult.OK = True Then
                                                                            If game.Data.RuleVar(839) = 1 Then
                                                                                game.EditObj.PopupValue = 7
                                                                                ReturnObj.AddCommand(5, 14)
                                                                                game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                                ReturnObj.SetFlag(True)
                                                                                Return (ReturnObj)

                                                                            Else
                                                                                ReturnObj.AddCommand(3, 5)
                                                                                ReturnObj.SetFlag(True)

                                                                                Return (ReturnObj)

                                                                            End If

                                                                        Else
                                                                            ' A failed Init queues the usual refreshes and
                                                                            ' returns without a popup.
                                                                            If game.Data.RuleVar(839) = 0 Then
                                                                                ReturnObj.AddCommand(4, 44)
                                                                                ReturnObj.AddCommand(4, 20)
                                                                                ReturnObj.AddCommand(4, 18)
                                                                                ReturnObj.AddCommand(4, 12)
                                                                                ReturnObj.AddCommand(4, 29)
                                                                                ReturnObj.AddCommand(4, 66)
                                                                            Else
                                                                                ReturnObj.AddCommand(4, 68)
                                                                                ReturnObj.AddCommand(4, 69)
                                                                                ReturnObj.AddCommand(4, 12)
                                                                                ReturnObj.AddCommand(4, 67)
                                                                                ReturnObj.AddCommand(4, 9)
                                                                            End If
                                                                            ReturnObj.SetFlag(True)
                                                                            Return (ReturnObj)

                                                                        End If
                                                                    End If
                                                                Else
                                                                    ' Unreachable hex. With rule 839 = 0 the reason goes
                                                                    ' to FeedBackString. In both cases the order unit is
                                                                    ' reselected at its own hex and the order ends.
                                                                    If game.Data.RuleVar(839) = 0 Then
                                                                        game.EditObj.FeedBackString = "Cannot reach that hex"
                                                                        ReturnObj.AddCommand(4, 29)
                                                                        ReturnObj.AddCommand(4, 12)
                                                                    Else
                                                                        ReturnObj.AddCommand(4, 12)
                                                                        ReturnObj.AddCommand(4, 67)
                                                                        ReturnObj.AddCommand(4, 68)
                                                                        ReturnObj.AddCommand(4, 9)
                                                                        If game.EditObj.inSimpleEditor = True Then
                                                                            ReturnObj.AddCommand(4, 99)
                                                                        End If
                                                                    End If
                                                                    game.EditObj.UnitSelected = game.EditObj.OrderUnit
                                                                    game.SelectX = game.Data.UnitObj(game.EditObj.UnitSelected).X
                                                                    game.SelectY = game.Data.UnitObj(game.EditObj.UnitSelected).Y

                                                                    ReturnObj.SetFlag(True)
                                                                    game.EditObj.OrderType = 0
                                                                    Return (ReturnObj)
                                                                End If
                                                            End If
                                                        End If
                                                    Next LocT
                                                    ' In left/right click mode OrderType survives the
                                                    ' move, so further right clicks keep issuing moves.
                                                    If game.Data.RuleVar(701) < 1 Or game.EditObj.useLeftRightClickMode = False Then
                                                        game.EditObj.OrderType = 0
                                                    End If
                                                    ' Reached after the whole list was processed with no
                                                    ' battle, refusal or popup return. ReturnObj holds
                                                    ' the commands queued during the loop, or
                                                    ' UdsClickUnit's result in left/right click mode.
                                                    Return (ReturnObj)
                                                ElseIf game.EditObj.OrderType = 25 Then
                                                    If game.EditObj.OrderSubType = 1 Then
                                                        ' A road hex is added to TempCoordList only when
                                                        ' CanAddRoadToHex accepts it against the hexes
                                                        ' chosen so far.
                                                        If game.HandyFunctionsObj.CanAddRoadToHex(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.OrderUnit, game.EditObj.TempCoordList) = True Then
                                                            game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                            ReturnObj.AddCommand(4, 40)
                                                            ReturnObj.AddCommand(4, 12)
                                                            ReturnObj.AddCommand(4, 66)
                                                        End If
                                                    ElseIf game.EditObj.OrderSubType = 2 Then
                                                        ReturnObj.AddCommand(4, 40)
                                                    ElseIf game.EditObj.OrderSubType = 3 Then
                                                        ReturnObj.AddCommand(4, 40)
                                                    ElseIf game.EditObj.OrderSubType = 4 Then
                                                        ReturnObj.AddCommand(4, 40)
                                                    ElseIf game.EditObj.OrderSubType = 5 Then
                                                        ReturnObj.AddCommand(4, 40)
                                                    End If
                                                Else
                                                    ' For orders 2, 12, 11, 13, 14, 35, 36, 33, 15 and
                                                    ' 3, a left click here only queues refresh commands,
                                                    ' split by rule 839.
                                                    If game.EditObj.OrderType = 2 Then
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            ReturnObj.AddCommand(4, 44)
                                                            ReturnObj.AddCommand(4, 20)
                                                            ReturnObj.AddCommand(4, 18)
                                                            ReturnObj.AddCommand(4, 66)
                                                        Else
                                                            ReturnObj.AddCommand(4, 68)
                                                            ReturnObj.AddCommand(4, 69)
                                                            ReturnObj.AddCommand(4, 67)
                                                            ReturnObj.AddCommand(4, 9)
                                                        End If
                                                    ElseIf game.EditObj.OrderType = 12 Then
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            ReturnObj.AddCommand(4, 44)
                                                            ReturnObj.AddCommand(4, 20)
                                                            ReturnObj.AddCommand(4, 18)
                                                            ReturnObj.AddCommand(4, 66)
                                                        Else
                                                            ReturnObj.AddCommand(4, 68)
                                                            ReturnObj.AddCommand(4, 69)
                                                            ReturnObj.AddCommand(4, 67)
                                                            ReturnObj.AddCommand(4, 9)
                                                        End If
                                                    ElseIf game.EditObj.OrderType = 11 Then
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            ReturnObj.AddCommand(4, 44)
                                                            ReturnObj.AddCommand(4, 20)
                                                            ReturnObj.AddCommand(4, 18)
                                                            ReturnObj.AddCommand(4, 66)
                                                        Else
                                                            ReturnObj.AddCommand(4, 68)
                                                            ReturnObj.AddCommand(4, 69)
                                                            ReturnObj.AddCommand(4, 67)
                                                            ReturnObj.AddCommand(4, 9)
                                                        End If
                                                    ElseIf game.EditObj.OrderType = 13 Then
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            ReturnObj.AddCommand(4, 44)
                                                            ReturnObj.AddCommand(4, 20)
                                                            ReturnObj.AddCommand(4, 18)
                                                            ReturnObj.AddCommand(4, 66)
                                                        Else
                                                            ReturnObj.AddCommand(4, 68)
                                                            ReturnObj.AddCommand(4, 69)
                                                            ReturnObj.AddCommand(4, 67)
                                                            ReturnObj.AddCommand(4, 9)
                                                        End If
                                                    ElseIf game.EditObj.OrderType = 14 Then
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            ReturnObj.AddCommand(4, 44)
                                                            ReturnObj.AddCommand(4, 20)
                                                            ReturnObj.AddCommand(4, 18)
                                                            ReturnObj.AddCommand(4, 66)
                                                        Else
                                                            ReturnObj.AddCommand(4, 68)
                                                            ReturnObj.AddCommand(4, 69)
                                                            ReturnObj.AddCommand(4, 67)
                                                            ReturnObj.AddCommand(4, 9)
                                                        End If
                                                    ElseIf game.EditObj.OrderType = 35 Then
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            ReturnObj.AddCommand(4, 44)
                                                            ReturnObj.AddCommand(4, 20)
                                                            ReturnObj.AddCommand(4, 18)
                                                            ReturnObj.AddCommand(4, 66)
                                                        Else
                                                            ReturnObj.AddCommand(4, 68)
                                                            ReturnObj.AddCommand(4, 69)
                                                            ReturnObj.AddCommand(4, 67)
                                                            ReturnObj.AddCommand(4, 9)
                                                        End If
                                                    ElseIf game.EditObj.OrderType = 36 Then
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            ReturnObj.AddCommand(4, 44)
                                                            ReturnObj.AddCommand(4, 20)
                                                            ReturnObj.AddCommand(4, 18)
                                                            ReturnObj.AddCommand(4, 66)
                                                        Else
                                                            ReturnObj.AddCommand(4, 68)
                                                            ReturnObj.AddCommand(4, 69)
                                                            ReturnObj.AddCommand(4, 67)
                                                            ReturnObj.AddCommand(4, 9)
                                                        End If
                                                    ElseIf game.EditObj.OrderType = 33 Then
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            ReturnObj.AddCommand(4, 44)
                                                            ReturnObj.AddCommand(4, 20)
                                                            ReturnObj.AddCommand(4, 18)
                                                            ReturnObj.AddCommand(4, 66)
                                                        Else
                                                            ReturnObj.AddCommand(4, 68)
                                                            ReturnObj.AddCommand(4, 69)
                                                            ReturnObj.AddCommand(4, 67)
                                                            ReturnObj.AddCommand(4, 9)
                                                        End If
                                                    ElseIf game.EditObj.OrderType = 40 Then
                                                        If game.EditObj.UnitSelected > -1 Then
                                                            ' AirSupplyNeeded is called for the selected unit's
                                                            ' hex on map 0. TempValue2 is then copied cell by
                                                            ' cell into TempValue over all of map 0.
                                                            game.HandyFunctionsObj.AirSupplyNeeded(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0)
                                                            For loopX = 0 To game.Data.MapObj(0).MapWidth
                                                                For LocT = 0 To game.Data.MapObj(0).MapHeight
                                                                    game.EditObj.TempValue(0).Value(loopX, LocT) = game.EditObj.TempValue2(0).Value(loopX, LocT)
                                                                Next LocT
                                                            Next loopX
                                                        Else
                                                            ' Without a selected unit the list is emptied and
                                                            ' TempValue3 is reset to 9999.
                                                            game.EditObj.TempCoordList = New CoordList
                                                            game.HandyFunctionsObj.RedimTempValue3(9999)
                                                        End If
                                                        ReturnObj.AddCommand(4, 12)
                                                        ReturnObj.AddCommand(4, 68)
                                                        ReturnObj.AddCommand(4, 69)
                                                        ReturnObj.AddCommand(4, 67)
                                                        ReturnObj.AddCommand(4, 9)
                                                    ElseIf game.EditObj.OrderType = 15 Then
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            ReturnObj.AddCommand(4, 44)
                                                            ReturnObj.AddCommand(4, 20)
                                                            ReturnObj.AddCommand(4, 18)
                                                            ReturnObj.AddCommand(4, 66)
                                                        Else
                                                            ReturnObj.AddCommand(4, 68)
                                                            ReturnObj.AddCommand(4, 69)
                                                            ReturnObj.AddCommand(4, 67)
                                                            ReturnObj.AddCommand(4, 9)
                                                        End If
                                                    ElseIf game.EditObj.OrderType = 3 Then
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            ReturnObj.AddCommand(4, 44)
                                                            ReturnObj.AddCommand(4, 20)
                                                            ReturnObj.AddCommand(4, 18)
                                                            ReturnObj.AddCommand(4, 66)
                                                        Else
                                                            ReturnObj.AddCommand(4, 68)
                                                            ReturnObj.AddCommand(4, 69)
                                                            ReturnObj.AddCommand(4, 67)
                                                            ReturnObj.AddCommand(4, 9)
                                                        End If
                                                    ElseIf game.EditObj.OrderType = 9 Then
                                                        If game.EditObj.UnitSelected > -1 Then
                                                            If game.EditObj.OrderTarget <> game.EditObj.UnitSelected AndAlso game.EditObj.UnitSelected <> game.EditObj.OrderUnit Then
                                                                ' Besides own units, rule 528 = 1 also accepts units
                                                                ' of a regime whose relation value to the current
                                                                ' one is 2.
                                                                If game.Data.Round > 0 And (game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Or (game.Data.RuleVar(528) = 1 And game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(game.EditObj.UnitSelected).Regime) = 2)) Then
                                                                    game.EditObj.OrderTarget = game.EditObj.UnitSelected
                                                                    ReturnObj.AddCommand(4, 30)
                                                                End If
                                                            End If
                                                        End If

                                                        If game.Data.RuleVar(839) = 0 Then
                                                            ReturnObj.AddCommand(4, 44)
                                                            ReturnObj.AddCommand(4, 20)
                                                            ReturnObj.AddCommand(4, 18)
                                                            ReturnObj.AddCommand(4, 66)
                                                        Else
                                                            ReturnObj.AddCommand(4, 68)
                                                            ReturnObj.AddCommand(4, 69)
                                                            ReturnObj.AddCommand(4, 67)
                                                            ReturnObj.AddCommand(4, 9)
                                                        End If
                                                    ElseIf game.EditObj.OrderType = 45 Then
                                                        If game.EditObj.UnitSelected > -1 Then
                                                            If game.Data.Round > 0 And game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Then
                                                                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                                                                ReturnObj.AddCommand(4, 87)
                                                            End If
                                                        Else
                                                            ' With no unit selected UnitSelected is -1, so
                                                            ' OrderUnit becomes -1 and command 87 is still
                                                            ' queued.
                                                            game.EditObj.OrderUnit = game.EditObj.UnitSelected
                                                            ReturnObj.AddCommand(4, 87)
                                                        End If
                                                    ElseIf game.EditObj.OrderType = 6 Then
                                                        ' Order 6 opens production only for an on-map hex
                                                        ' that holds a location, and only while InsideSlotty
                                                        ' is False.
                                                        If game.SelectX > -1 And game.SelectY > -1 Then
                                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 Then
                                                                If game.EditObj.InsideSlotty = False Then
                                                                    ' Production can be opened for own locations, or any
                                                                    ' location in the editor, and only when the location
                                                                    ' type's MaxProd is above 0.
                                                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Or game.Data.Round = 0 Then
                                                                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).Type).MaxProd > 0 Then
                                                                            game.EditObj.OrderLoc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
                                                                            ReturnObj.AddCommand(4, 44)
                                                                            ReturnObj.AddCommand(4, 25)
                                                                            ' Command 18 is added only when ProdFlap is False.
                                                                            If game.EditObj.ProdFlap = False Then
                                                                                ReturnObj.AddCommand(4, 18)
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    ElseIf game.EditObj.OrderType = 45 Then
                                                        If game.EditObj.UnitSelected > -1 Then
                                                            If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                                                                game.EditObj.OrderUnit = game.EditObj.UnitSelected
                                                                ReturnObj.AddCommand(4, 44)
                                                                ReturnObj.AddCommand(4, 61)
                                                                ReturnObj.AddCommand(4, 18)
                                                            End If
                                                        End If
                                                    ElseIf game.EditObj.OrderType = 18 Or game.EditObj.OrderType = 49 Then
                                                        ' With both OrderUnit and OrderTarget set, the
                                                        ' clicked hex becomes TargetX/TargetY and command 35
                                                        ' is queued. Otherwise the click only refreshes.
                                                        If game.EditObj.OrderUnit > -1 And game.EditObj.OrderTarget > -1 Then
                                                            game.EditObj.TargetX = game.SelectX
                                                            game.EditObj.TargetY = game.SelectY
                                                            ReturnObj.AddCommand(4, 35)
                                                        Else
                                                            ReturnObj.AddCommand(4, 44)
                                                            ReturnObj.AddCommand(4, 20)
                                                            ReturnObj.AddCommand(4, 18)
                                                            ReturnObj.AddCommand(4, 66)
                                                        End If

                                                    ElseIf game.EditObj.OrderType = 7 Or game.EditObj.OrderType = 44 Then
                                                        ' Ownership is read from map 0 whatever MapSelected
                                                        ' is.
                                                        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime, False) = True Then
                                                            game.EditObj.OrderX = game.SelectX
                                                            game.EditObj.OrderY = game.SelectY
                                                            ' The order keeps running: OrderX/OrderY take the
                                                            ' hex, and command 88 or 89 is queued depending on
                                                            ' the order type.
                                                            If game.EditObj.OrderType = 7 Then
                                                                ReturnObj.AddCommand(4, 88)
                                                            End If
                                                            If game.EditObj.OrderType = 44 Then
                                                                ReturnObj.AddCommand(4, 89)
                                                            End If
                                                        Else
                                                            ' A hex not owned by the current regime or an ally
                                                            ' cancels order 7 or 44 and refreshes the panels.
                                                            game.EditObj.OrderType = 0
                                                            ReturnObj.AddCommand(4, 12)
                                                            ReturnObj.AddCommand(1, 5)
                                                            ReturnObj.AddCommand(4, 67)
                                                            ReturnObj.AddCommand(2, 69)
                                                            ReturnObj.AddCommand(4, 68)
                                                            ReturnObj.AddCommand(4, 9)
                                                        End If
                                                    ElseIf game.EditObj.OrderType = 34 Then
                                                        ReturnObj.AddCommand(4, 44)
                                                        ReturnObj.AddCommand(4, 20)
                                                        ReturnObj.AddCommand(4, 66)
                                                    ElseIf game.EditObj.OrderType = 19 Or game.EditObj.OrderType = 42 Then
                                                        ReturnObj.AddCommand(4, 68)
                                                        ReturnObj.AddCommand(4, 69)
                                                        ReturnObj.AddCommand(4, 67)
                                                        ReturnObj.AddCommand(4, 9)
                                                    ElseIf game.EditObj.OrderType = 20 Then
                                                        ReturnObj.AddCommand(4, 68)
                                                        ReturnObj.AddCommand(4, 69)
                                                        ReturnObj.AddCommand(4, 67)
                                                        ReturnObj.AddCommand(4, 9)

                                                    ElseIf game.EditObj.OrderType = 21 Then
                                                        ReturnObj.AddCommand(4, 68)
                                                        ReturnObj.AddCommand(4, 69)
                                                        ReturnObj.AddCommand(4, 67)
                                                        ReturnObj.AddCommand(4, 9)
                                                    ElseIf game.EditObj.OrderType = 4 Then
                                                        ReturnObj.AddCommand(4, 44)
                                                        ReturnObj.AddCommand(4, 20)
                                                        ReturnObj.AddCommand(4, 18)
                                                        ReturnObj.AddCommand(4, 66)
                                                    ElseIf game.EditObj.OrderType = 5 Then
                                                        ReturnObj.AddCommand(4, 44)
                                                        ReturnObj.AddCommand(4, 20)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If

                                Else

                                    If game.EditObj.LayerSupplyOn = True Then
                                        If game.EditObj.RightClickX = game.SelectX And game.EditObj.RightCLickY = game.SelectY And game.EditObj.RightClickMap = game.EditObj.MapSelected Then
                                            game.EditObj.RightClickX = -1
                                            game.EditObj.RightCLickY = -1
                                            game.EditObj.SupplyPath = Nothing
                                        Else
                                            game.EditObj.SupplyPath = New CoordList
                                            game.EditObj.RightClickX = game.SelectX
                                            game.EditObj.RightCLickY = game.SelectY
                                            game.EditObj.RightClickMap = game.EditObj.MapSelected
                                            Dim prevposX As Integer
                                            Dim prevposY As Integer
                                            Dim prevposMap As Integer
                                            Dim posX As Integer
                                            Dim posY As Integer
                                            Dim posmap As Integer
                                            posX = game.EditObj.RightClickX
                                            posY = game.EditObj.RightCLickY
                                            posmap = game.EditObj.RightClickMap
                                            ' Same back-pointer walk as in the left-click branch,
                                            ' so right clicks show or clear a supply path too.
                                            Do While game.EditObj.TempSupCameFrom(posmap).Value(posX, posY).onmap = True
                                                game.EditObj.SupplyPath.AddCoord(posX, posY, posmap)
                                                prevposX = game.EditObj.TempSupCameFrom(posmap).Value(posX, posY).x
                                                prevposY = game.EditObj.TempSupCameFrom(posmap).Value(posX, posY).y
                                                prevposMap = game.EditObj.TempSupCameFrom(posmap).Value(posX, posY).map
                                                posX = prevposX
                                                posY = prevposY
                                                posmap = prevposMap

                                            Loop
                                        End If

                                        ReturnObj.AddCommand(4, 18)
                                        ReturnObj.AddCommand(4, 20)
                                        ReturnObj.AddCommand(4, 44)
                                        ReturnObj.AddCommand(4, 12)
                                    ElseIf game.EditObj.OrderType = 0 Or game.EditObj.OrderType = 26 Then
                                        If game.Data.RuleVar(839) = 0 Then
                                            ReturnObj.AddCommand(4, 18)
                                            ReturnObj.AddCommand(4, 20)
                                            ReturnObj.AddCommand(4, 44)
                                        End If
                                    End If
                                End If
                                ' Without a permanent overlay only the old hex, the new hex and,
                                ' for the terrain pencil in the editor, its six neighbours are
                                ' repainted. With one, the whole map is repainted.
                                If game.Data.PermanentOverlayUse = False Then
                                    ' DrawLayersAndSuch may already repaint the whole subpart. The
                                    ' two PaintCoordinate calls below run in either case.
                                    DrawLayersAndSuch()
                                    ' The old hex is repainted with the map that was selected
                                    ' before the click, and the new hex with MapSelected.
                                    SubPartList(subpart).PaintCoordinate(Nothing, keepselectedX, keepselectedY, keepselectedM, 255, Nothing)
                                    SubPartList(subpart).PaintCoordinate(Nothing, game.SelectX, game.SelectY, game.EditObj.MapSelected, 255, Nothing)

                                    If game.Data.Round = 0 And game.EditObj.PencilType = 1 Then
                                        For LocT = 1 To 6
                                            locD = game.HandyFunctionsObj.HexNeighbourSameMap(game.SelectX, game.SelectY, game.EditObj.MapSelected, LocT)
                                            If locD.onmap = True Then
                                                SubPartList(subpart).PaintCoordinate(Nothing, locD.x, locD.y, locD.map, 255, Nothing)
                                            End If
                                        Next LocT
                                    End If
                                Else
                                    game.EditObj.TempCoordList = New CoordList
                                    SubPartList(subpart).Paint()
                                End If

                                ' Every path that reaches this point returns flag True, with
                                ' command 66 or with commands 67 and 9, depending on rule 839.
                                ReturnObj.SetFlag(True)
                                If game.Data.RuleVar(839) = 0 Then
                                    ReturnObj.AddCommand(4, 66)
                                Else
                                    ReturnObj.AddCommand(4, 67)
                                    ReturnObj.AddCommand(4, 9)
                                End If
                                Return ReturnObj
                            End If
                    End Select

                End If
' Label reached by GoTo when a move into a damaged location is declined. It skips to the next
' subpart, and the click then ends with flag False.
continuesub:
            Next subpart
            ' No subpart contained an on-map click, or a move was declined.
            ReturnObj.SetFlag(False)
            Return ReturnObj
        End If
        ReturnObj.SetFlag(False)
        Return ReturnObj
    End Function

    ''' <summary>
    ''' Updates the overlay layers when the selection moves from OldUnit to UnitSelected. It returns
    ''' True when the whole map was repainted. Otherwise it repaints only the hexes of units linked
    ''' to the old and new selection.
    ''' </summary>
    Function DrawLayersAndSuch() As Boolean
        Dim ret As Boolean
        Dim subpart As Integer
        Dim loopvar As Integer
        Dim looptil As Integer
        Dim loopx As Integer
        Dim loopy As Integer
        Dim loc As Coordinate
        ' Every PaintCoordinate call in this method uses map 0.
        Dim mapslot As Integer = 0
        ret = False

        ' Line of sight from the selected unit is recomputed, and the air range copies are
        ' refreshed from TempLos(0) and TempObstruct(0).
        If game.Data.RuleVar(419) > 0 And game.Data.Product >= 6 Then
            If game.EditObj.UnitSelected > -1 Then
                game.HandyFunctionsObj.SetTempLos(game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 19, False, False)
                game.EditObj.airRangeTempLos = game.EditObj.TempLos(0).Clone
                game.EditObj.airRangeMaxObstruct = game.EditObj.TempObstruct(0).Clone
            End If
        End If
        ' With air range shown and no order pending, the old unit's range marks are cleared and
        ' the new unit's are built. Any reset or rebuild of a grid sets ret, which asks for a full
        ' repaint.
        If game.EditObj.ShowAirRange = True And game.EditObj.OrderType = 0 Then
            If game.EditObj.OldUnit > -1 Then
                If game.EditObj.OldUnit <> game.EditObj.UnitSelected Then
                    ' An own air unit leaves TempValue reset to 9999. For an air unit of another
                    ' regime TempValue is left as it is, and ret is not set.
                    If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.OldUnit, False, False, False) = True Then
                        If game.Data.Turn = game.Data.UnitObj(game.EditObj.OldUnit).Regime Then
                            game.HandyFunctionsObj.RedimTempValue(9999)
                            ret = True
                        End If
                    Else
                        ' For a unit without air subformations, rule 419 resets TempValue and
                        ' TempValue2. Without rule 419, only a unit with artillery resets
                        ' TempValue.
                        If game.Data.RuleVar(419) > 0 Then
                            game.HandyFunctionsObj.RedimTempValue(9999)
                            game.HandyFunctionsObj.RedimTempValue2(0)
                            ret = True
                        ElseIf game.HandyFunctionsObj.HasUnitArtSF(game.EditObj.OldUnit, game.Data) Then
                            game.HandyFunctionsObj.RedimTempValue(9999)
                            ret = True
                        End If
                    End If
                End If
            End If
            If game.EditObj.UnitSelected > -1 And game.EditObj.OldUnit <> game.EditObj.UnitSelected Then
                If game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                    If game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.UnitSelected, False, False, False) = True Then
                        ' loopvar = Int(rdn × rule 147) − rdn. Example: rdn 10 with rule 147 = 1.5
                        ' gives 5, and 10 − 5 = 5 > 0, so the range is predicted. With 2.0 it
                        ' gives 10, and 10 − 10 = 0, so nothing is drawn.
                        loopvar = Int(game.HandyFunctionsObj.GetLowestAirRdn(game.EditObj.UnitSelected, True) * game.Data.RuleVar(147)) - game.HandyFunctionsObj.GetLowestAirRdn(game.EditObj.UnitSelected, True)
                        game.HandyFunctionsObj.RedimTempValue(9999)
                        If game.HandyFunctionsObj.GetLowestAirRdn(game.EditObj.UnitSelected, True) - loopvar > 0 Then
                            ' The prediction runs from the unit's hex on map 0 and is given
                            ' loopvar as an argument. ret is set only when the prediction ran.
                            game.HandyFunctionsObj.MakeMovePrediction(game.EditObj.UnitSelected, game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0, False, False, True, False, True, loopvar, False, False, False, False, False, True, False, -1, False, False)
                            ret = True
                        End If
                    ElseIf game.Data.RuleVar(419) > 0 Then
                        ret = True
                    Else
                        If game.HandyFunctionsObj.HasUnitArtSF(game.EditObj.UnitSelected, game.Data) Then
                            looptil = game.HandyFunctionsObj.GetUnitBestArtRange(game.EditObj.UnitSelected, game.Data) + 1
                            game.HandyFunctionsObj.RedimTempValue(9999)

                            For loopx = Math.Max(0, game.Data.UnitObj(game.EditObj.UnitSelected).X - looptil) To Math.Min(game.Data.MapObj(0).MapWidth, loopx + game.Data.UnitObj(game.EditObj.UnitSelected).X + looptil)
                                For loopy = Math.Max(0, game.Data.UnitObj(game.EditObj.UnitSelected).Y - looptil) To Math.Min(game.Data.MapObj(0).MapHeight, loopx + game.Data.UnitObj(game.EditObj.UnitSelected).Y + looptil)
                                    loc = New Coordinate
                                    loc.onmap = True
                                    loc.x = loopx
                                    loc.y = loopy
                                    ' Every hex that CanDoArtAttack accepts gets TempValue 0 on
                                    ' the 9999 background.
                                    If game.HandyFunctionsObj.CanDoArtAttack(game.EditObj.UnitSelected, loc, False) = True Then
                                        game.EditObj.TempValue(0).Value(loopx, loopy) = 0
                                    End If
                                Next loopy
                            Next loopx

                            ret = True
                        End If

                    End If
                Else
                    ' A unit of another regime under rule 419 also triggers a full repaint,
                    ' without rebuilding any grid.
                    If game.Data.RuleVar(419) > 0 Then
                        ret = True
                    End If
                End If
            End If


        Else
            ' With an order pending, air range shown and rule 419 on, the full repaint is still
            ' requested.
            If game.EditObj.ShowAirRange = True Then
                If game.Data.RuleVar(419) > 0 Then
                    ret = True
                End If
            End If
        End If

        ' The LIS range is handled only with rule 403 on. It follows the same pattern: TempValue4
        ' is reset for an old own unit and rebuilt for a new own unit.
        If game.EditObj.ShowLISRange = True And game.Data.RuleVar(403) > 0 Then

            If game.EditObj.OldUnit > -1 Then
                If game.EditObj.OldUnit <> game.EditObj.UnitSelected Then
                    If game.Data.Turn = game.Data.UnitObj(game.EditObj.OldUnit).Regime Then
                        game.HandyFunctionsObj.RedimTempValue4(9999)
                        ret = True
                    End If
                End If
            End If
            If game.EditObj.UnitSelected > -1 And game.EditObj.OldUnit <> game.EditObj.UnitSelected Then
                If game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                    Dim hisnr As Integer
                    hisnr = game.Data.UnitObj(game.EditObj.UnitSelected).Historical
                    If hisnr > -1 Then
                        Dim startrange As Integer
                        Dim effectrange As Integer
                        ' effectrange and startrange come from the unit's historical variables 72
                        ' and 71.
                        effectrange = game.Data.HistoricalUnitObj(hisnr).GiveHisVarValue(72)
                        startrange = game.Data.HistoricalUnitObj(hisnr).GiveHisVarValue(71)
                        If startrange > 0 Then
                            ' TempValue(0) is saved in tempmove because MakeMovePrediction2's
                            ' result is read back from TempValue(0). It is written back cell by
                            ' cell after TempValue4 is filled.
                            Dim tempmove(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) As Integer
                            For loopx = 0 To game.Data.MapObj(0).MapWidth
                                For loopy = 0 To game.Data.MapObj(0).MapHeight
                                    tempmove(loopx, loopy) = game.EditObj.TempValue(0).Value(loopx, loopy)
                                Next loopy
                            Next loopx
                            ' startrange × 2 is passed together with effectrange. The loop below
                            ' then reads the result from TempValue(0), which tempmove saved
                            ' beforehand.
                            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, effectrange, 0, startrange * 2, game.Data.UnitObj(game.EditObj.UnitSelected).X, game.Data.UnitObj(game.EditObj.UnitSelected).Y, 0, False, True, False, False, False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
                            For loopx = 0 To game.Data.MapObj(0).MapWidth
                                For loopy = 0 To game.Data.MapObj(0).MapHeight
                                    ' Bands: a cost up to startrange gives 0, a cost below 2 ×
                                    ' startrange gives cost − startrange, anything else gives
                                    ' 9999. Example with startrange 3: 2 → 0, 4 → 1, 5 → 2, 6 →
                                    ' 9999.
                                    If game.EditObj.TempValue(0).Value(loopx, loopy) <= startrange Then
                                        game.EditObj.TempValue4(0).Value(loopx, loopy) = 0
                                    ElseIf game.EditObj.TempValue(0).Value(loopx, loopy) < startrange * 2 Then
                                        game.EditObj.TempValue4(0).Value(loopx, loopy) = game.EditObj.TempValue(0).Value(loopx, loopy) - startrange
                                    Else
                                        game.EditObj.TempValue4(0).Value(loopx, loopy) = 9999
                                    End If
                                    game.EditObj.TempValue(0).Value(loopx, loopy) = tempmove(loopx, loopy)
                                Next loopy
                            Next loopx
                        Else
                            ' A startrange of 0 or less gives no LIS range: the whole TempValue4
                            ' grid becomes 9999.
                            game.HandyFunctionsObj.RedimTempValue4(9999)
                        End If
                        ' ret is set for any own unit with a Historical, whether or not a range
                        ' was drawn.
                        ret = True
                    End If
                End If
            End If

        End If
        ' HQ power only asks for a full repaint when an own HQ is deselected or selected. No grid
        ' is touched.
        If game.EditObj.ShowHQPower = True Then
            If game.EditObj.UnitSelected <> game.EditObj.OldUnit Then
                If game.EditObj.OldUnit > -1 Then
                    If game.Data.Turn = game.Data.UnitObj(game.EditObj.OldUnit).Regime Then
                        If game.Data.UnitObj(game.EditObj.OldUnit).IsHQ = True Then
                            ret = True
                        End If
                    End If
                End If
                If game.EditObj.UnitSelected > -1 Then
                    If game.Data.Turn = game.Data.UnitObj(game.EditObj.UnitSelected).Regime Then
                        If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                            ret = True
                        End If
                    End If
                End If
            End If
        End If

        ' subpart is never assigned in this function, so SubPartList(0) is what gets painted.
        If ret = True Then
            game.EditObj.TempCoordList = New CoordList
            SubPartList(subpart).Paint()
        Else
            ' Linked units of both the old and the new selection are repainted, so the old
            ' highlight clears as the new one appears.
            If game.EditObj.ShowSameHistorical = True Then
                ' Product 7 links units by HQ. Other products link by Historical, or by HQ when
                ' rule 976 = 1.
                If game.Data.Product = 7 Then
                    If game.EditObj.OldUnit > -1 Then
                        If game.Data.UnitObj(game.EditObj.OldUnit).IsHQ = False Then
                            For loopvar = 0 To game.Data.UnitCounter
                                If (game.Data.UnitObj(loopvar).IsHQ = False And game.Data.UnitObj(loopvar).HQ = game.Data.UnitObj(game.EditObj.OldUnit).HQ) Or game.Data.UnitObj(game.EditObj.OldUnit).HQ = loopvar Then
                                    ' Only placed units (X above -1) that are not predefined are
                                    ' repainted, always on map 0.
                                    If game.Data.UnitObj(loopvar).X > -1 And game.Data.UnitObj(loopvar).PreDef = -1 Then
                                        SubPartList(subpart).PaintCoordinate(Nothing, game.Data.UnitObj(loopvar).X, game.Data.UnitObj(loopvar).Y, mapslot, 255, Nothing)
                                    End If
                                End If
                            Next loopvar
                        End If
                    End If
                    If game.EditObj.UnitSelected > -1 Then
                        If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = False Then
                            For loopvar = 0 To game.Data.UnitCounter
                                If (game.Data.UnitObj(loopvar).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ) Or (game.Data.UnitObj(game.EditObj.UnitSelected).HQ = loopvar) Then
                                    If game.Data.UnitObj(loopvar).X > -1 And game.Data.UnitObj(loopvar).PreDef = -1 Then
                                        SubPartList(subpart).PaintCoordinate(Nothing, game.Data.UnitObj(loopvar).X, game.Data.UnitObj(loopvar).Y, mapslot, 255, Nothing)
                                    End If
                                End If
                            Next loopvar
                        End If
                    End If


                Else
                    If game.EditObj.UnitSelected <> game.EditObj.OldUnit Then

                        ' The old and new selections are handled in separate loops. Each loop is
                        ' skipped when its unit is -1 or has no Historical.
                        If game.EditObj.OldUnit > -1 Then
                            If game.Data.UnitObj(game.EditObj.OldUnit).Historical > -1 Then
                                For loopvar = 0 To game.Data.UnitCounter
                                    ' Rule 976 = 1 switches the link from Historical to HQ, and
                                    ' the unit's own HQ is repainted as well.
                                    If game.Data.RuleVar(976) = 1 Then
                                        If (game.Data.UnitObj(loopvar).HQ = game.Data.UnitObj(game.EditObj.OldUnit).HQ) Or (game.Data.UnitObj(game.EditObj.OldUnit).HQ = loopvar) Then
                                            If game.Data.UnitObj(loopvar).X > -1 And game.Data.UnitObj(loopvar).PreDef = -1 Then
                                                SubPartList(subpart).PaintCoordinate(Nothing, game.Data.UnitObj(loopvar).X, game.Data.UnitObj(loopvar).Y, mapslot, 255, Nothing)
                                            End If
                                        End If
                                    Else
                                        If game.Data.UnitObj(loopvar).Historical = game.Data.UnitObj(game.EditObj.OldUnit).Historical Then
                                            If game.Data.UnitObj(loopvar).X > -1 And game.Data.UnitObj(loopvar).PreDef = -1 Then
                                                SubPartList(subpart).PaintCoordinate(Nothing, game.Data.UnitObj(loopvar).X, game.Data.UnitObj(loopvar).Y, mapslot, 255, Nothing)
                                            End If
                                        End If
                                    End If
                                Next loopvar
                            End If
                        End If
                        If game.EditObj.UnitSelected > -1 Then
                            If game.Data.UnitObj(game.EditObj.UnitSelected).Historical > -1 Then
                                For loopvar = 0 To game.Data.UnitCounter
                                    If game.Data.RuleVar(976) = 1 Then
                                        If (game.Data.UnitObj(loopvar).HQ = game.Data.UnitObj(game.EditObj.UnitSelected).HQ) Or (game.Data.UnitObj(game.EditObj.UnitSelected).HQ = loopvar) Then
                                            If game.Data.UnitObj(loopvar).X > -1 And game.Data.UnitObj(loopvar).PreDef = -1 Then
                                                SubPartList(subpart).PaintCoordinate(Nothing, game.Data.UnitObj(loopvar).X, game.Data.UnitObj(loopvar).Y, mapslot, 255, Nothing)
                                            End If
                                        End If
                                    Else
                                        If game.Data.UnitObj(loopvar).Historical = game.Data.UnitObj(game.EditObj.UnitSelected).Historical Then
                                            If game.Data.UnitObj(loopvar).X > -1 And game.Data.UnitObj(loopvar).PreDef = -1 Then
                                                SubPartList(subpart).PaintCoordinate(Nothing, game.Data.UnitObj(loopvar).X, game.Data.UnitObj(loopvar).Y, mapslot, 255, Nothing)
                                            End If
                                        End If
                                    End If
                                Next loopvar
                            End If
                        End If
                    End If
                End If
            End If
            ' Selecting or leaving an HQ repaints the units whose HQ is that unit.
            If game.EditObj.ShowUnderHQ = True Then
                If game.EditObj.UnitSelected <> game.EditObj.OldUnit Then
                    If game.EditObj.OldUnit > -1 Then
                        ' When the old selection was an HQ, every placed unit under it that is not
                        ' predefined is repainted. A newly selected HQ is handled the same way
                        ' below.
                        If game.Data.UnitObj(game.EditObj.OldUnit).IsHQ = True Then
                            For loopvar = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(loopvar).HQ = game.EditObj.OldUnit Then
                                    If game.Data.UnitObj(loopvar).X > -1 And game.Data.UnitObj(loopvar).PreDef = -1 Then
                                        SubPartList(subpart).PaintCoordinate(Nothing, game.Data.UnitObj(loopvar).X, game.Data.UnitObj(loopvar).Y, mapslot, 255, Nothing)
                                    End If
                                End If
                            Next loopvar
                        End If
                    End If
                    If game.EditObj.UnitSelected > -1 Then
                        If game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                            For loopvar = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(loopvar).HQ = game.EditObj.UnitSelected Then
                                    If game.Data.UnitObj(loopvar).X > -1 And game.Data.UnitObj(loopvar).PreDef = -1 Then
                                        SubPartList(subpart).PaintCoordinate(Nothing, game.Data.UnitObj(loopvar).X, game.Data.UnitObj(loopvar).Y, mapslot, 255, Nothing)
                                    End If
                                End If
                            Next loopvar
                        End If
                    End If

                End If
            End If
        End If

        Return (ret)
    End Function
    ''' <summary>
    ''' Draws the move path from the hovered hex back to the unit. It is active only when rule 540 =
    ''' 1 and Round &gt; 0, and returns True when it painted.
    ''' </summary>
    Function CheckMovePath(ByVal subpartMapSlot As Integer) As Boolean
        ' keepmv holds the caller's TempCoordList while this method paints with its own list, and
        ' puts it back afterwards, so the highlights survive a path redraw.
        Dim keepmv As CoordList

        Dim ret As Boolean
        Dim effect As Integer
        Dim loc As Coordinate
        Dim slot As Integer

        ' Outside rule 540 = 1, or in the editor (Round 0), the method returns False and does
        ' nothing.
        If game.Data.RuleVar(540) = 1 And game.Data.Round > 0 Then
            keepmv = New CoordList

            ret = False
            ' MouseOverX of -1 means there is no hover hex, and the method returns False without
            ' painting.
            If game.EditObj.MouseOverX > -1 Then
                ' Path thresholds: move orders and order 36 need TempValue below 999. Transfers 18
                ' and 49 need TempValue of at least the unit's weight. No order unit means no
                ' path.
                If (game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48) And game.EditObj.TempValue(0).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) < 999 Then
                    ret = True
                End If
                If game.EditObj.OrderType = 36 And game.EditObj.TempValue(0).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) < 999 Then
                    ret = True
                End If
                If game.EditObj.OrderUnit > -1 Then
                    ' Example: a unit of weight 3 needs a TempValue of 3 or more at the hover hex
                    ' for a transfer path.
                    If (game.EditObj.OrderType = 18 Or game.EditObj.OrderType = 49) And game.EditObj.TempValue(0).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) >= game.HandyFunctionsObj.GetUnitWeight(game.EditObj.OrderUnit, False, False) Then
                        ret = True
                    End If
                End If

                ' Without an order unit no path is drawn, whatever the tests above found.
                If game.EditObj.OrderUnit = -1 Then
                    ret = False
                End If

                If ret = True Then
                    ' It repaints only when the selected unit or the hover hex changed, or no path
                    ' is shown yet. Mouse movement within one hex therefore does not repaint.
                    If (game.EditObj.MouseOverX > -1 And game.EditObj.MouseOverY > -1) AndAlso ((lastUnitSelected <> game.EditObj.UnitSelected) Or (lastMouseOverX <> game.EditObj.MouseOverX) Or (lastMouseOverY <> game.EditObj.MouseOverY) Or game.EditObj.mouseOverActive <> True) Then
                        ' TempCoordList is swapped for the set of hexes to repaint: the old path
                        ' when one is shown, plus the new path. It is painted and then put back.
                        ' The old path is included so its highlight is cleared.
                        keepmv = game.EditObj.TempCoordList
                        game.EditObj.TempCoordList = New CoordList
                        ' The old path is added only when one is marked as shown. Otherwise
                        ' nothing is on screen that needs clearing.
                        If game.EditObj.mouseOverActive = True Then

                            game.EditObj.TempCoordList.AddList(game.EditObj.TempMovePathList)

                            ' tempGroupMoveCounter is -1 outside group move mode, so this loop
                            ' adds nothing there.
                            For effect = 0 To game.EditObj.tempGroupMoveCounter
                                If Not game.EditObj.tempGroupMovePath(effect) Is Nothing Then
                                    game.EditObj.TempCoordList.AddList(game.EditObj.tempGroupMovePath(effect))
                                End If
                            Next effect

                        End If
                        game.EditObj.TempMovePathList = New CoordList
                        ' loc is a Coordinate value whose map field is still 0 from its
                        ' declaration, so the first entry is on map 0, matching TempCameFrom(0).
                        loc.onmap = True

                        loc.x = game.EditObj.MouseOverX
                        loc.y = game.EditObj.MouseOverY
                        ' Follows TempCameFrom back-pointers from the hover hex; the walk ends at
                        ' the first entry with onmap False.
                        Do While loc.onmap = True
                            ' The hover hex itself is the first entry, so the path list runs from
                            ' the hover hex back to where the back-pointers stop.
                            game.EditObj.TempMovePathList.AddCoord(loc.x, loc.y, loc.map)
                            loc = game.EditObj.TempCameFrom(0).Value(loc.x, loc.y)
                        Loop

                        game.EditObj.TempCoordList.AddList(game.EditObj.TempMovePathList)

                        ' Group paths: a tempGroupMoveCameFrom entry keeps the previous hex in
                        ' data1/data2. data1 of -1, or a hex missing from the list, ends the path.
                        If game.Data.RuleVar(459) > 0 And game.Data.Product >= 6 Then
                            ' Each group member gets a new path list. Members with no
                            ' tempGroupMoveCameFrom list keep an empty one.
                            For effect = 0 To game.EditObj.tempGroupMoveCounter
                                game.EditObj.tempGroupMovePath(effect) = New CoordList
                                If Not game.EditObj.tempGroupMoveCameFrom(effect) Is Nothing Then

                                    loc.x = game.EditObj.MouseOverX
                                    loc.y = game.EditObj.MouseOverY

                                    loc.onmap = True

                                    Do While loc.onmap = True
                                        game.EditObj.tempGroupMovePath(effect).AddCoord(loc.x, loc.y, loc.map)

                                        ' FindSlot looks up the current hex on map 0. -1 means the
                                        ' hex has no back-pointer, which ends that member's path.
                                        slot = game.EditObj.tempGroupMoveCameFrom(effect).FindSlot(loc.x, loc.y, 0)
                                        If slot > -1 Then
                                            If game.EditObj.tempGroupMoveCameFrom(effect).coord(slot).data1 > -1 Then
                                                loc.onmap = True
                                                loc.x = game.EditObj.tempGroupMoveCameFrom(effect).coord(slot).data1
                                                loc.y = game.EditObj.tempGroupMoveCameFrom(effect).coord(slot).data2
                                            Else
                                                loc.onmap = False
                                            End If
                                        Else
                                            loc.onmap = False
                                        End If
                                    Loop
                                    game.EditObj.TempCoordList.AddList(game.EditObj.tempGroupMovePath(effect))
                                End If
                            Next effect
                        End If
                        ' These fields record what was just drawn. The next call with the same
                        ' unit and hover hex, while mouseOverActive is True, returns False without
                        ' painting.
                        game.EditObj.mouseOverActive = True
                        lastMouseOverY = game.EditObj.MouseOverY
                        lastMouseOverX = game.EditObj.MouseOverX
                        lastUnitSelected = game.EditObj.UnitSelected
                        ' Paint uses the subpart index the caller gives: 0 from UdsClickUnit and
                        ' DoRefresh, the hit subpart from HandleMouseMove.
                        SubPartList(subpartMapSlot).Paint()
                        game.EditObj.TempCoordList = keepmv
                        ' In mode 36 the event numbered in rule 703 fires after each path redraw.
                        If game.EditObj.udsUnitOrderMode = 36 Then
                            Dim eventID1 As Integer = Val(game.Data.RuleVar(703))
                            game.EventRelatedObj.DoCheckSpecificEvent(eventID1, 0, 0, 0, 0, 0, 0, 0, 0, False)
                        End If
                        ' True tells HandleMouseMove to queue its path refresh commands.
                        Return (True)
                    End If

                Else

                    ' Moving off a valid target clears the shown path once; mouseOverActive stops
                    ' it repeating.
                    If game.EditObj.mouseOverActive = True Then
                        keepmv = game.EditObj.TempCoordList
                        game.EditObj.TempCoordList = New CoordList
                        game.EditObj.mouseOverActive = False

                        game.EditObj.TempCoordList.AddList(game.EditObj.TempMovePathList)

                        For effect = 0 To game.EditObj.tempGroupMoveCounter
                            If Not game.EditObj.tempGroupMovePath(effect) Is Nothing Then
                                game.EditObj.TempCoordList.AddList(game.EditObj.tempGroupMovePath(effect))
                                ' Group paths are cleared once they are added to the repaint list,
                                ' and TempMovePathList is replaced below, so nothing is left for a
                                ' later clear.
                                game.EditObj.tempGroupMovePath(effect) = New CoordList
                            End If
                        Next effect
                        game.EditObj.TempMovePathList = New CoordList
                        SubPartList(subpartMapSlot).Paint()
                        game.EditObj.TempCoordList = keepmv

                        Return (True)

                    End If
                End If

            End If

        End If

        ' False means nothing was painted.
        Return (False)
    End Function
    ''' <summary>
    ''' Updates MouseOverX/Y, the path preview and CurrentDescript for the hovered hex.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim subpart As Integer
        Dim loc As Coordinate
        Dim x2 As Integer
        Dim y2 As Integer
        Dim suf As String
        Dim ret As Boolean
        Dim amount As Integer
        Dim facing As Integer
        Dim stf As String
        Dim UpdateTempMove As Boolean
        Dim ReturnObj As New WindowReturnClass
        Dim tempo As String
        ' tempo holds the old description, so a refresh is requested only when the text changed.
        tempo = game.EditObj.CurrentDescript
        If SubPartCounter > -1 Then
            For subpart = 0 To SubPartCounter
                ' Same strict hit test as in HandleMouseClick, so border pixels belong to no
                ' subpart.
                If x > SubPartX(subpart) And x < SubPartX(subpart) + SubPartW(subpart) And y > SubPartY(subpart) And y < SubPartY(subpart) + SubPartH(subpart) Then

                    Select Case SubPartID(subpart)

                        Case MapId
                            loc = SubPartList(subpart).ClickMap(x - SubPartX(subpart), y - SubPartY(subpart))
                            If loc.onmap = True Then

                                ' MouseOverX/Y are updated before CheckMovePath, which reads them
                                ' as the hover hex.
                                game.EditObj.MouseOverX = loc.x
                                game.EditObj.MouseOverY = loc.y

                                UpdateTempMove = CheckMovePath(subpart)
                                If UpdateTempMove = True Then
                                    ret = True
                                End If


                                ' With no order pending, the text describes the hex. With the
                                ' supply layer on, it describes supply instead.
                                If game.EditObj.OrderType = 0 Then
                                    If game.EditObj.LayerSupplyOn = False Then
                                        suf = game.HandyFunctionsObj.GetHexName(loc.x, loc.y, loc.map, False)

                                        ' Example: a hex named X at 3,4 with no owner gives
                                        ' "X(3,4) - Unoccupied Territory".
                                        suf = suf & "(" & Trim(Str(loc.x)) & "," & Trim(Str(loc.y)) & ")"
                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).Regime = -1 Then
                                            suf = suf & " - Unoccupied Territory"
                                        Else
                                            suf = suf & " - " & game.Data.RegimeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).Regime).Name
                                        End If
                                        ' The loss and battle counters of the regime whose turn it
                                        ' is are appended only when above 0. Example: SupplyLost 5
                                        ' and BattleStack 2 add ", SupplyLost = 5, BattleStack =
                                        ' 2".
                                        If game.EditObj.HideAS = False And game.Data.Round > 0 Then
                                            x2 = loc.x : y2 = loc.y
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).SupplyLost(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).SupplyLost(game.Data.Turn)
                                                suf = suf & ", SupplyLost = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).PowerPointsLost(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).PowerPointsLost(game.Data.Turn)
                                                suf = suf & ", PowerPtsLost = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).SupplyKilled(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).SupplyKilled(game.Data.Turn)
                                                suf = suf & ", SupplyKilled = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).PowerPointsKilled(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).PowerPointsKilled(game.Data.Turn)
                                                suf = suf & ", PowerPtsKilled = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).BattleStack(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).BattleStack(game.Data.Turn)
                                                suf = suf & ", BattleStack = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).BattleStackArt(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).BattleStackArt(game.Data.Turn)
                                                suf = suf & ", BattleStackArt = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).BattleStackAir(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).BattleStackAir(game.Data.Turn)
                                                suf = suf & ", BattleStackAir = " & Trim(Str(amount))
                                            End If
                                        End If

                                        game.EditObj.CurrentDescript = suf
                                    Else
                                        ' The supply text is the TempSup value in AP against rule
                                        ' 3. Example: TempSup 25 with rule 3 = 40 gives "25ap/40".
                                        suf = Trim(Str(game.EditObj.TempSup(loc.map).Value(loc.x, loc.y))) & "ap/"
                                        suf = suf & Trim(Str(game.Data.RuleVar(3)))
                                        stf = ""
                                        ' Later thresholds overwrite earlier ones, so the highest
                                        ' one exceeded wins. Example: rules 51/52/53/3 set to
                                        ' 10/20/30/40 and a value of 25 give the 50% text.
                                        If game.EditObj.TempSup(loc.map).Value(loc.x, loc.y) > game.Data.RuleVar(51) Then
                                            stf = ", 25% supply penalty"
                                        End If
                                        If game.EditObj.TempSup(loc.map).Value(loc.x, loc.y) > game.Data.RuleVar(52) Then
                                            stf = ", 50% supply penalty"
                                        End If
                                        If game.EditObj.TempSup(loc.map).Value(loc.x, loc.y) > game.Data.RuleVar(53) Then
                                            stf = ", 75% supply penalty"
                                        End If
                                        If game.EditObj.TempSup(loc.map).Value(loc.x, loc.y) > game.Data.RuleVar(3) Then
                                            stf = ", No supply"
                                        End If
                                        ' Sea hexes show "Sea." and no penalty text.
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).LandscapeType).IsSea = True Then
                                            suf = "Sea."
                                            stf = ""
                                        End If
                                        game.EditObj.CurrentDescript = suf & stf
                                        x2 = loc.x : y2 = loc.y

                                        If game.Data.Round > 0 Then
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).SupplyLost(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).SupplyLost(game.Data.Turn)

                                                game.EditObj.CurrentDescript = game.EditObj.CurrentDescript & ", SupplyLost = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).PowerPointsLost(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).PowerPointsLost(game.Data.Turn)

                                                game.EditObj.CurrentDescript = game.EditObj.CurrentDescript & ", PowerPtsLost = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).SupplyKilled(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).SupplyKilled(game.Data.Turn)

                                                game.EditObj.CurrentDescript = game.EditObj.CurrentDescript & ", SupplyKilled = " & Trim(Str(amount))
                                            End If
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).PowerPointsKilled(game.Data.Turn) > 0 Then
                                                amount = game.Data.MapObj(game.EditObj.MapSelected).HexObj(x2, y2).PowerPointsKilled(game.Data.Turn)
                                                game.EditObj.CurrentDescript = game.EditObj.CurrentDescript & ", PowerPtsKilled = " & Trim(Str(amount))
                                            End If

                                            ' The hint about supply paths is added only in play.
                                            game.EditObj.CurrentDescript = game.EditObj.CurrentDescript & ", Right click a hex to see supply path"
                                        End If
                                    End If

                                    If game.Data.Round > 0 Then
                                        If game.Data.ShrowdOn = True Then
                                            ' Shroude below 1 for the current regime replaces the
                                            ' whole text, so nothing is shown about a hidden hex.
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).Shroude(game.Data.Turn) < 1 Then
                                                game.EditObj.CurrentDescript = "Shrouded..."
                                            End If
                                        End If
                                    End If
                                ElseIf (game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48) And game.Data.Round > 0 Then
                                    If game.EditObj.MouseOverX > -1 And game.EditObj.MouseOverY > -1 Then

                                        ' TempValue below 9999 is a reachable hex. TempValue2 can
                                        ' still give a cost for an unreachable one, and TempString
                                        ' text, when set, replaces the cost text.
                                        If game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) < 9999 Then
                                            game.EditObj.CurrentDescript = "Move Cost = " & Str(game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY))
                                            amount = game.EditObj.TempValueSpecial2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)
                                            If amount > 0 Then
                                                game.EditObj.CurrentDescript = game.EditObj.CurrentDescript & " , Fuel Cost = " & Str(amount)
                                            End If
                                        ElseIf game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) < 9999 Then
                                            If game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) > 0 Then
                                                game.EditObj.CurrentDescript = "Impossible to move here. Move Cost = " & game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY).ToString
                                            Else
                                                game.EditObj.CurrentDescript = "Impossible to move here."
                                            End If
                                            amount = game.EditObj.TempValueSpecial2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)
                                            If amount > 0 Then
                                                game.EditObj.CurrentDescript = game.EditObj.CurrentDescript & " , Fuel Cost = " & Str(amount)
                                            End If
                                        Else
                                            game.EditObj.CurrentDescript = "Impossible to move here. "
                                            amount = game.EditObj.TempValueSpecial2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)
                                            If amount > 0 Then
                                                game.EditObj.CurrentDescript = game.EditObj.CurrentDescript & " , Fuel Cost = " & Str(amount)
                                            End If
                                        End If

                                        If IsNothing(game.EditObj.TempString(0)) = False Then
                                            If Len(game.EditObj.TempString(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)) > 0 Then
                                                game.EditObj.CurrentDescript = game.EditObj.TempString(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)
                                            End If
                                        End If
                                        ' The hover coordinates go in front of whichever text was
                                        ' chosen. Str puts a leading space before positive
                                        ' numbers. Example: "(3,4) Move Cost =  12".
                                        game.EditObj.CurrentDescript = "(" & game.EditObj.MouseOverX.ToString & "," & game.EditObj.MouseOverY.ToString & ") " & game.EditObj.CurrentDescript
                                    End If

                                Else

                                    ' Order 35 shows the bridge demolition preview for the side
                                    ' between OrderX/OrderY and the hover hex. It then returns at
                                    ' once with flag and overlay False.
                                    If game.EditObj.OrderType = 35 Then
                                        suf = "To far away."
                                        facing = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, loc.x, loc.y, loc.map)
                                        ' A facing of 0 or less is treated as "too far away". The
                                        ' 1-based facing is then made 0-based for the side arrays.
                                        If facing > 0 Then
                                            facing = facing - 1
                                            suf = "No river."
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(facing) > -1 Then
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(facing) = True Then
                                                    ' Example: GetBlowBridgePts of 12, rule 7 = 20 and
                                                    ' BridgeCostModifier 1.5 give "Unit has a chance of
                                                    ' 12 :  30". Int drops any fraction from both
                                                    ' numbers.
                                                    amount = Int(game.HandyFunctionsObj.GetBlowBridgePts(game.EditObj.OrderUnit))
                                                    x2 = Int(game.Data.RuleVar(7) * game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(facing)).BridgeCostModifier)
                                                    suf = "Unit has a chance of " & Str(amount) & " : " & Str(x2) & " to demolish this bridge. "
                                                Else
                                                    suf = "No bridge."
                                                End If
                                            End If


                                        End If
                                        game.EditObj.CurrentDescript = suf

                                        If game.Data.RuleVar(839) = 0 Then
                                            ReturnObj.AddCommand(4, 29)
                                        Else
                                            ReturnObj.AddCommand(4, 44)
                                        End If
                                        ReturnObj.SetFlag(False)
                                        ReturnObj.SetOverlay(False)
                                        Return ReturnObj


                                    Else
                                        If game.EditObj.OrderType = 26 Then
                                            game.EditObj.CurrentDescript = "The history map"
                                        Else
                                            If game.EditObj.OrderType = 36 Then
                                                suf = "To far away."
                                                facing = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, loc.x, loc.y, loc.map)
                                                ' Preview only: the move AP cost to the hovered hex
                                                ' must fit within the unit's lowest AP before any
                                                ' build cost is shown.
                                                If facing > -1 Then
                                                    If game.HandyFunctionsObj.MoveApCostPreview(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, loc.x, loc.y, loc.map, False, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False).x <= game.HandyFunctionsObj.GetLowestAp(game.EditObj.OrderUnit, False) Then
                                                        facing = facing - 1
                                                        ' Rule 32 = -1 offers only bridges. Otherwise the
                                                        ' river test below chooses between a bridge and a
                                                        ' road.
                                                        If game.Data.RuleVar(32) = -1 Then
                                                            ' A bridge needs a river on that side and
                                                            ' CanConstructBridge's approval.
                                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(facing) > -1 And game.HandyFunctionsObj.CanConstructBridge(game.EditObj.OrderUnit, game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, facing) = True Then
                                                                ' VB's Or evaluates both operands. Math.Max(0, …)
                                                                ' therefore keeps the RegimeSlot index valid when
                                                                ' rule 822 is -1, which skips the resource
                                                                ' requirement.
                                                                If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(825) Then
                                                                    ' Bridge EP cost = river BridgeCostModifier × bridge
                                                                    ' EPCost × RoadCostModifier of the hovered hex's
                                                                    ' landscape. Example: 1.5 × 10 × 2 = 30 EP, which
                                                                    ' must not exceed the unit's EP.
                                                                    If game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(facing)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                        suf = "Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(facing)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).LandscapeType).RoadCostModifier) & " EP"
                                                                    Else
                                                                        suf = "Not enough EP. Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(facing)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).LandscapeType).RoadCostModifier) & " EP"
                                                                    End If

                                                                Else
                                                                    suf = "Not enough resources to build bridge."
                                                                    ' The resource count and name are shown only when
                                                                    ' rule 822 names a regime slot. The count is rule
                                                                    ' 823 + rule 825.
                                                                    If game.Data.RuleVar(822) > -1 Then
                                                                        suf = suf & ". " & Str(game.Data.RuleVar(823) + game.Data.RuleVar(825)) & "x " & game.Data.RegimeSlotName(CInt(game.Data.RuleVar(822)))
                                                                    End If

                                                                End If
                                                            Else
                                                                suf = "Not a suitable location for a bridge."
                                                            End If
                                                        Else
                                                            ' With rule 32 set, a river side without a bridge
                                                            ' offers a bridge, and any other side offers a road.
                                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(facing) > -1 And game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(facing) = False Then
                                                                If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(825) Then
                                                                    If game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(facing)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                        suf = "Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(facing)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).LandscapeType).RoadCostModifier) & " EP"
                                                                        If game.Data.RuleVar(822) > -1 Then
                                                                            suf = suf & ". " & Str(game.Data.RuleVar(823) + game.Data.RuleVar(825)) & "x " & game.Data.RegimeSlotName(CInt(game.Data.RuleVar(822)))
                                                                        End If
                                                                    Else
                                                                        suf = "Not enough EP. Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(facing)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).LandscapeType).RoadCostModifier) & " EP"
                                                                    End If
                                                                Else
                                                                    suf = "Not enough resources to build bridge."
                                                                    If game.Data.RuleVar(822) > -1 Then
                                                                        suf = suf & ". " & Str(game.Data.RuleVar(823) + game.Data.RuleVar(825)) & "x " & game.Data.RegimeSlotName(CInt(game.Data.RuleVar(822)))
                                                                    End If


                                                                End If

                                                            Else
                                                                If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).LandscapeType).CanBuildRoad = False Then
                                                                    suf = "You are not allowed to build roads on this landscape type"
                                                                ElseIf game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(facing) = -1 Then

                                                                    If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(823) Then
                                                                        ' Road EP cost = EPCost of road type rule 32 ×
                                                                        ' RoadCostModifier of the hovered hex. An existing
                                                                        ' road of type rule 821 is priced with that type and
                                                                        ' checked against rule 824 instead of 823.
                                                                        If game.Data.RoadTypeObj(CInt(game.Data.RuleVar(32))).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                            suf = "Road Cost: " & Str(game.Data.RoadTypeObj(CInt(game.Data.RuleVar(32))).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).LandscapeType).RoadCostModifier) & " EP"
                                                                            If game.Data.RuleVar(822) > -1 Then
                                                                                suf = suf & ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(CInt(game.Data.RuleVar(822)))
                                                                            End If
                                                                        Else
                                                                            suf = "Not enough EP. Road Cost: " & Str(game.Data.RoadTypeObj(CInt(game.Data.RuleVar(32))).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).LandscapeType).RoadCostModifier) & " EP"
                                                                        End If

                                                                    Else
                                                                        suf = "Not enough resources to construct road."
                                                                        If game.Data.RuleVar(822) > -1 Then
                                                                            suf = suf & ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(CInt(game.Data.RuleVar(822)))
                                                                        End If

                                                                    End If
                                                                Else

                                                                    ' A side whose road is of type rule 821 is priced
                                                                    ' with that road type and checked against rule 824
                                                                    ' resources.
                                                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(facing) = game.Data.RuleVar(821) Then
                                                                        If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(824) Then
                                                                            If game.Data.RoadTypeObj(CInt(game.Data.RuleVar(821))).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                                suf = "Road Cost: " & Str(game.Data.RoadTypeObj(CInt(game.Data.RuleVar(821))).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).LandscapeType).RoadCostModifier) & " EP"
                                                                                If game.Data.RuleVar(822) > -1 Then
                                                                                    suf = suf & ". " & Str(game.Data.RuleVar(824)) & "x " & game.Data.RegimeSlotName(CInt(game.Data.RuleVar(822)))
                                                                                End If
                                                                            Else
                                                                                suf = "Not enough EP. Road Cost: " & Str(game.Data.RoadTypeObj(CInt(game.Data.RuleVar(821))).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).LandscapeType).RoadCostModifier) & " EP"
                                                                            End If
                                                                        Else
                                                                            suf = "Not enough resources to construct road."
                                                                            If game.Data.RuleVar(822) > -1 Then
                                                                                suf = suf & ". " & Str(game.Data.RuleVar(824)) & "x " & game.Data.RegimeSlotName(CInt(game.Data.RuleVar(822)))
                                                                            End If
                                                                        End If

                                                                    Else
                                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(facing) > -1 And Not (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(facing) = game.Data.RuleVar(821) And game.Data.RuleVar(820) > -1) Then
                                                                            suf = "Already road/bridge here."
                                                                        Else
                                                                            suf = "Not enough resources to construct road."
                                                                            If game.Data.RuleVar(822) > -1 Then
                                                                                suf = suf & ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(CInt(game.Data.RuleVar(822)))
                                                                            End If
                                                                        End If

                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Else
                                                        suf = "Not enough AP. "
                                                    End If
                                                End If

                                                ' suf starts as "To far away." and keeps that text
                                                ' when facing is -1.
                                                game.EditObj.CurrentDescript = suf
                                            End If
                                        End If
                                    End If
                                End If
                                ' With rule 839 = 0, command 29 is queued on every on-map hover.
                                If game.Data.RuleVar(839) = 0 Then
                                    ReturnObj.AddCommand(4, 29)
                                Else
                                    ' With rule 839 not 0, the panel refresh is queued only when
                                    ' the text changed.
                                    If tempo <> game.EditObj.CurrentDescript And game.EditObj.OrderType > 0 Then
                                        game.EditObj.PurelyOrderRedrawRefresh = False
                                        ReturnObj.AddCommand(4, 68)
                                    Else
                                        If tempo <> game.EditObj.CurrentDescript And game.Data.Product >= 6 And game.Data.RuleVar(419) > 0 Then
                                            game.EditObj.PurelyOrderRedrawRefresh = False
                                            ReturnObj.AddCommand(4, 68)
                                        End If
                                    End If

                                End If

                                ' The flag reports only whether CheckMovePath painted. A text
                                ' change on its own leaves it False.
                                ReturnObj.SetFlag(ret)
                                If ret = True Then
                                    ReturnObj.AddCommand(4, 67)
                                    ' PurelyOrderRedrawRefresh is set True when the path was
                                    ' repainted and False when only the description changed.
                                    game.EditObj.PurelyOrderRedrawRefresh = True
                                    ReturnObj.AddCommand(4, 68)
                                    ReturnObj.AddCommand(4, 9)
                                End If
                                Return ReturnObj
                            End If
                            ' Reached for a point inside the map subpart but off the map.
                            ' MouseOverX/Y still hold the last on-map hex, so CheckMovePath tests
                            ' that hex again.
                            UpdateTempMove = CheckMovePath(subpart)
                            If UpdateTempMove = True Then
                                ret = True
                            End If

                    End Select
                End If

            Next subpart

            ReturnObj.SetFlag(ret)

            If ret = True Then
                ReturnObj.AddCommand(4, 67)
                game.EditObj.PurelyOrderRedrawRefresh = True
                ReturnObj.AddCommand(4, 68)
                ReturnObj.AddCommand(4, 9)
            End If
            Return ReturnObj
        End If
        ReturnObj.SetFlag(False)
        ReturnObj.SetOverlay(False)
        Return (ReturnObj)
    End Function

    ''' <summary>
    ''' Editor town placement. It asks for a people number (unowned hexes only) and a name, and
    ''' returns -1 when either is refused. An owned hex takes its regime's People.
    ''' </summary>
    Function EditorPlaceLocation() As Object
        Dim ret As String
        Dim lval As Integer
        Dim people As String
        Dim neg As Integer
        ' Only an unowned hex asks for a people number. An owned hex takes its regime's People
        ' instead.
        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1 Then
            people = InputBox("Give People # for town...", "Decisive Campaigns : Ardennes")

            ' InputBox returns an empty string on Cancel or on empty input, which abandons the
            ' placement with nothing changed.
            If people = "" Then
                Return -1
            End If
            ' Val reads the leading number. Example: "2x" gives 2, and text with no leading digits
            ' gives 0, which passes the range test.
            lval = Val(people)
            ' Accepted people numbers are 0 up to PeopleCounter.
            If lval < 0 Or lval > game.Data.PeopleCounter Then
                MsgBox("Invalid people#", , "Decisive Campaigns : Ardennes")
                Return -1
            End If

        End If
        ' The hex's current Name is offered as the default name.
        ret = InputBox("Give Name for this location...", "Decisive Campaigns : Ardennes", game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Name)
        If ret = "" Then
            Return -1
        Else
            ' neg keeps the hex owner for choosing the People value after AddLoc.
            neg = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime
            ' Location types with OverdrawLTNr replace the terrain under the new location.
            If game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawLTNr > -1 Then
                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawLTNr
                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawSpriteNr
            End If
            ' AddLoc comes after any terrain overdraw, and the hex's Location is set to the new
            ' index right after it.
            game.Data.AddLoc(game.SelectX, game.SelectY, game.EditObj.MapSelected)

            ' This relies on AddLoc placing the new location at index LocCounter.
            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location = game.Data.LocCounter
            If neg > -1 Then
                game.Data.LocObj(game.Data.LocCounter).People = game.Data.RegimeObj(neg).People
            Else
                game.Data.LocObj(game.Data.LocCounter).People = lval
            End If
            ' All four production slots start empty.
            game.Data.LocObj(game.Data.LocCounter).Production(0) = -1
            game.Data.LocObj(game.Data.LocCounter).Production(1) = -1
            game.Data.LocObj(game.Data.LocCounter).Production(2) = -1
            game.Data.LocObj(game.Data.LocCounter).Production(3) = -1
            ' The new location starts at its type's full StructuralPts, with no HQ and with type
            ' PencilData1.
            game.Data.LocObj(game.Data.LocCounter).StructuralPts = game.Data.LocTypeObj(game.EditObj.PencilData1).StructuralPts
            game.Data.LocObj(game.Data.LocCounter).HQ = -1
            game.Data.LocObj(game.Data.LocCounter).Type = game.EditObj.PencilData1
            game.Data.LocObj(game.Data.LocCounter).Name = ret
        End If
        ' Success returns Nothing, which the click handler's Integer exchange receives as 0.
        ' Refusal returns -1.
        Return Nothing
    End Function
    ''' <summary>
    ''' Sets hex library variable slot to code on every hex connected to the selected hex that has
    ''' the seed's value in that slot and the seed's sea/land kind. It uses the generation flood
    ''' fill described below.
    ''' </summary>
    Function hexLibVarFill(ByVal slot As Integer, ByVal code As Integer)
        Dim findnext As Integer
        Dim lastfind As Integer
        Dim locx As Integer
        Dim locy As Integer
        ' Flood fill done in generations. tempfield holds the pass number in which a hex was
        ' reached, and the seed is 1. Each pass scans the whole map, writes every hex marked with
        ' the current pass, and marks matching unmarked neighbours with the next pass. The loop
        ' ends after a pass finds no hex, so the cost is about (fill depth + 1) full map scans.
        Dim tempfield(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim loc As Coordinate
        Dim loop2 As Integer
        Dim isSea As Boolean
        Dim targetValue As Integer

        ' The seed is the selected hex, used without a bounds check, so SelectX/SelectY must be on
        ' the map.
        tempfield(game.SelectX, game.SelectY) = 1
        ' targetValue is read before any write, so the seed's original value decides which
        ' neighbours join.
        targetValue = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(slot)
        isSea = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea
        findnext = 1
        ' Example: seed A with a matching chain A–B–C. Pass 1 writes A and marks B with 2. Pass 2
        ' writes B and marks C with 3, since A already holds 1. Pass 3 writes C. Pass 4 finds no
        ' hex marked 4, and the loop ends.
        Do While findnext = 1
            findnext = 0
            ' lastfind starts at 0, so the first pass looks for 1, the seed's mark.
            lastfind = lastfind + 1
            For locx = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For locy = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    ' An unmarked cell holds Nothing, which never equals a pass number of 1 or
                    ' more.
                    If tempfield(locx, locy) = lastfind Then
                        findnext = 1
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(locx, locy).SetHexLibVarValue(slot, code)
                        For loop2 = 1 To 6
                            loc = game.HandyFunctionsObj.HexNeighbourSameMap(locx, locy, game.EditObj.MapSelected, loop2)
                            If loc.onmap = True Then
                                ' tempfield is an Object array, so a hex not yet reached holds
                                ' Nothing, and in Visual Basic Nothing = 0 is True. This test is
                                ' the only thing that stops a hex from being queued twice. It also
                                ' keeps the fill finite when the new value equals the value being
                                ' replaced.
                                If tempfield(loc.x, loc.y) = 0 Then
                                    If game.Data.MapObj(loc.map).HexObj(loc.x, loc.y).GetHexLibVarValue(slot) = targetValue Then
                                        ' The fill never crosses between sea and land; it matches
                                        ' the seed hex's IsSea.
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(loc.map).HexObj(loc.x, loc.y).LandscapeType).IsSea = isSea Then
                                            ' Neighbours are marked with the next pass number, so
                                            ' they are written in the following scan, not in this
                                            ' one.
                                            tempfield(loc.x, loc.y) = lastfind + 1
                                        End If
                                    End If
                                End If
                            End If
                        Next loop2
                    End If
                Next locy
            Next locx
        Loop
    End Function

    ''' <summary>
    ''' Sets owner newreg on every hex connected to the selected one that has its original owner and
    ''' its sea/land kind. Example: a land seed of regime 2 with newreg -1 clears regime 2 from its
    ''' connected land area. The fill stops at sea and at hexes with other owners.
    ''' </summary>
    Function regimeFill(ByVal newreg As Integer)
        Dim findnext As Integer
        Dim lastfind As Integer
        Dim locx As Integer
        Dim locy As Integer
        ' Same generation flood fill as hexLibVarFill. Neighbours join when they have the seed's
        ' original regime and the same sea/land kind.
        Dim tempfield(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim loc As Coordinate
        Dim loop2 As Integer
        Dim isSea As Boolean
        Dim targetRegime As Integer

        tempfield(game.SelectX, game.SelectY) = 1
        targetRegime = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime
        isSea = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea
        findnext = 1
        Do While findnext = 1
            findnext = 0
            lastfind = lastfind + 1
            For locx = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For locy = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    If tempfield(locx, locy) = lastfind Then
                        findnext = 1
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(locx, locy).Regime = newreg
                        For loop2 = 1 To 6
                            loc = game.HandyFunctionsObj.HexNeighbourSameMap(locx, locy, game.EditObj.MapSelected, loop2)
                            If loc.onmap = True Then
                                If tempfield(loc.x, loc.y) = 0 Then
                                    If game.Data.MapObj(loc.map).HexObj(loc.x, loc.y).Regime = targetRegime Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(loc.map).HexObj(loc.x, loc.y).LandscapeType).IsSea = isSea Then
                                            tempfield(loc.x, loc.y) = lastfind + 1
                                        End If
                                    End If
                                End If
                            End If
                        Next loop2
                    End If
                Next locy
            Next locx
        Loop
    End Function


    ''' <summary>
    ''' Writes code into AreaCode(slot) across the connected area of hexes that hold the seed's code
    ''' in that slot and have the seed's sea/land kind.
    ''' </summary>
    Function areacodeFill(ByVal slot As Integer, ByVal code As Integer)
        Dim findnext As Integer
        Dim lastfind As Integer
        Dim locx As Integer
        Dim locy As Integer
        ' Same generation flood fill as hexLibVarFill, matching the seed's code in AreaCode(slot)
        ' and its sea/land kind.
        Dim tempfield(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim loc As Coordinate
        Dim loop2 As Integer
        Dim isSea As Boolean
        Dim targetAC As Integer

        tempfield(game.SelectX, game.SelectY) = 1
        targetAC = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(slot)
        isSea = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea
        findnext = 1
        Do While findnext = 1
            findnext = 0
            lastfind = lastfind + 1
            For locx = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For locy = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    If tempfield(locx, locy) = lastfind Then
                        findnext = 1
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(locx, locy).AreaCode(slot) = code
                        For loop2 = 1 To 6
                            loc = game.HandyFunctionsObj.HexNeighbourSameMap(locx, locy, game.EditObj.MapSelected, loop2)
                            If loc.onmap = True Then
                                If tempfield(loc.x, loc.y) = 0 Then
                                    If game.Data.MapObj(loc.map).HexObj(loc.x, loc.y).AreaCode(slot) = targetAC Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(loc.map).HexObj(loc.x, loc.y).LandscapeType).IsSea = isSea Then
                                            tempfield(loc.x, loc.y) = lastfind + 1
                                        End If
                                    End If
                                End If
                            End If
                        Next loop2
                    End If
                Next locy
            Next locx
        Loop
    End Function

    ''' <summary>
    ''' Paints landscape newland with sprite newspr over the connected area of hexes that match the
    ''' seed's landscape and sprite, skipping hexes with a location. A sea landscape clears the
    ''' owners.
    ''' </summary>
    Function landscapeFill(ByVal newland As Integer, ByVal newspr As Integer)
        Dim findnext As Integer
        Dim lastfind As Integer
        Dim locx As Integer
        Dim locy As Integer
        ' Same generation flood fill, matching both LandscapeType and SpriteNr of the seed.
        Dim tempfield(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim loc As Coordinate
        Dim targetLand As Integer
        Dim loop2 As Integer
        Dim targetspr As Integer
        tempfield(game.SelectX, game.SelectY) = 1
        targetLand = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
        targetspr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
        findnext = 1
        Do While findnext = 1
            findnext = 0
            lastfind = lastfind + 1
            For locx = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For locy = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    If tempfield(locx, locy) = lastfind Then
                        findnext = 1
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(locx, locy).LandscapeType = newland
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(locx, locy).SpriteNr = newspr
                        ' RandomizeHex runs for each hex after its landscape and sprite are
                        ' written.
                        game.HandyFunctionsObj.RandomizeHex(locx, locy, game.EditObj.MapSelected)
                        ' A sea landscape clears the owner of every filled hex.
                        If game.Data.LandscapeTypeObj(newland).IsSea = True Then
                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(locx, locy).Regime = -1
                        End If
                        For loop2 = 1 To 6
                            loc = game.HandyFunctionsObj.HexNeighbourSameMap(locx, locy, game.EditObj.MapSelected, loop2)
                            If loc.onmap = True Then
                                If tempfield(loc.x, loc.y) = 0 Then
                                    ' Landscape and sprite must both match. Example: a forest hex
                                    ' with sprite 2 next to forest with sprite 3 does not join the
                                    ' fill.
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).LandscapeType = targetLand And game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).SpriteNr = targetspr Then
                                        ' Hexes holding a location are never added, so the fill
                                        ' stops at towns. The seed hex itself is still repainted.
                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).Location = -1 Then
                                            tempfield(loc.x, loc.y) = lastfind + 1
                                        End If
                                    End If
                                End If
                            End If
                        Next loop2
                    End If
                Next locy
            Next locx
        Loop

    End Function

    ''' <summary>
    ''' Writes SpecialType newland and SpecialSprite newspr over the connected area that matches the
    ''' seed's pair, crossing sea, land and location hexes alike.
    ''' </summary>
    Function specialFill(ByVal newland As Integer, ByVal newspr As Integer)
        Dim findnext As Integer
        Dim lastfind As Integer
        Dim locx As Integer
        Dim locy As Integer
        ' Same generation flood fill on SpecialType and SpecialSprite. There is no location or sea
        ' check here.
        Dim tempfield(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim loc As Coordinate
        Dim targetLand As Integer
        Dim loop2 As Integer
        Dim targetspr As Integer

        tempfield(game.SelectX, game.SelectY) = 1
        targetLand = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialType
        targetspr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialSprite
        findnext = 1
        Do While findnext = 1
            findnext = 0
            lastfind = lastfind + 1
            For locx = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For locy = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    If tempfield(locx, locy) = lastfind Then
                        findnext = 1
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(locx, locy).SpecialType = newland
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(locx, locy).SpecialSprite = newspr

                        For loop2 = 1 To 6
                            loc = game.HandyFunctionsObj.HexNeighbourSameMap(locx, locy, game.EditObj.MapSelected, loop2)
                            If loc.onmap = True Then
                                If tempfield(loc.x, loc.y) = 0 Then
                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).SpecialType = targetLand And game.Data.MapObj(game.EditObj.MapSelected).HexObj(loc.x, loc.y).SpecialSprite = targetspr Then
                                        tempfield(loc.x, loc.y) = lastfind + 1
                                    End If
                                End If
                            End If
                        Next loop2
                    End If
                Next locy
            Next locx
        Loop

    End Function

    ''' <summary>
    ''' Runs after a popup closes. Attack (2) and artillery (11) with chosen units arm the battle
    ''' timer for 1000 ms from frame 0, and handleTimer then animates and resolves. An empty unit
    ''' list cancels the order.
    ''' </summary>
    Sub PopUpRefresh()
        ' Attack popup closed. A non-empty TempUnitList starts the animated battle and ends the
        ' method, while an empty one cancels the attack.
        If game.EditObj.OrderType = 2 Then
            If game.EditObj.TempUnitList.counter > -1 Then
                game.EditObj.BattleTimerActive = True
                game.EditObj.battleTimerInterceptFire = False
                game.EditObj.BattleAnimNr = 0
                ' BattleTimer is 1000 ms from now, so handleTimer animates for that long before
                ' the combat is resolved.
                game.EditObj.BattleTimer = Date.Now + New TimeSpan(0, 0, 0, 0, 1000)
                Exit Sub
            Else
                ' After the cancel, OrderType is 0, so the artillery test below is skipped and the
                ' common cleanup runs.
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.OrderType = 0
            End If
        End If
        ' Artillery popup closed. It is handled the same way as the attack.
        If game.EditObj.OrderType = 11 Then
            If game.EditObj.TempUnitList.counter > -1 Then
                game.EditObj.BattleTimerActive = True
                game.EditObj.battleTimerInterceptFire = False
                game.EditObj.BattleAnimNr = 0
                game.EditObj.BattleTimer = Date.Now + New TimeSpan(0, 0, 0, 0, 1000)
                Exit Sub
            Else
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.OrderType = 0
            End If
        End If

        ' The order unit is reselected at its current hex; without one, the order is dropped.
        If game.EditObj.OrderUnit > -1 Then
            ' The order unit is reselected at its current hex, which after a move is its new
            ' position.
            game.EditObj.UnitSelected = game.EditObj.OrderUnit
            game.SelectX = game.Data.UnitObj(game.EditObj.UnitSelected).X
            game.SelectY = game.Data.UnitObj(game.EditObj.UnitSelected).Y
        Else
            game.EditObj.OrderType = 0
        End If
        ' The target and area fields go back to -1, so no battle or card area is left over for the
        ' next order.
        game.EditObj.TargetX = -1
        game.EditObj.TargetY = -1
        game.EditObj.AreaSlot = -1
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1
        game.EditObj.AreaMap = -1
        game.EditObj.AreaValue = -1
        ' Makes DoRefresh rebuild the left/right click highlights once.
        If game.Data.RuleVar(701) >= 1 Then
            game.EditObj.udsReturnFromPopup = True
        End If

        ' DoRefresh repaints with these settings. In left/right click mode with a selected unit,
        ' it also rebuilds the highlights once.
        DoRefresh()
    End Sub

End Class
