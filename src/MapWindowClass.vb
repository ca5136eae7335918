''' <summary>
''' Map window. It owns one MapPartClass sub-part that fills the screen minus the reserved margins.
''' Timer ticks, clicks and mouse moves on that part go either to editor pencils (Round = 0) or to
''' unit orders (Round &gt; 0). Every handler returns a WindowReturnClass whose command codes and
''' flag are passed back to the caller.
''' </summary>
Partial Public Class MapWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Id returned by AddSubPart. SubpartNr converts it back to the index into SubPartList.
    ''' </summary>
    Private MapId As Integer
    ''' <summary>
    ''' Height in pixels taken off ScreenHeight when the constructor sizes both the window and its
    ''' map part. With the default of 0 the map is as tall as the screen. A value of 100 on a
    ''' 768-pixel screen gives a window and a map part 668 pixels high.
    ''' </summary>
    Private minheight As Integer
    ''' <summary>
    ''' Width in pixels taken off ScreenWidth for the same sizing. The default of 200 is what leaves
    ''' an 824-pixel-wide map on a 1024-pixel screen. Passing 0 makes the map as wide as the screen.
    ''' </summary>
    Private minwidth As Integer
    ''' <summary>
    ''' Tick counter used only while EditObj.Zoom is 1.
    ''' </summary>
    Private ZoomTimer As Integer
    Private LastZoom As Single


    ''' <summary>
    ''' The map part is the screen minus the two margins. With the defaults on a 1024x768 screen it
    ''' is 824x768.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, _
                   Optional tminheight As Integer = 0, _
                   Optional tminwidth As Integer = 200, _
                   Optional ByVal tZoomLevel As Integer = -2)

        ' The base window gets the same width and height as the map part added below, each
        ' computed as screen size minus margin. The part therefore covers the window exactly. The
        ' mouse handlers test points against the part's own bounds, so if the two expressions were
        ' changed separately, some window pixels would no longer reach the map.
        MyBase.New(tGame, _
                   tGame.ScreenWidth - tminwidth, _
                   tGame.ScreenHeight - tminheight, _
                   -1, -1, False, 0, True)


        ' Margins kept as given to the constructor.
        minheight = tminheight
        minwidth = tminwidth


        ' The map part sits at offset 0,0 inside the window, so window and part coordinates
        ' coincide. The mouse handlers still subtract SubPartX and SubPartY before calling
        ' ClickMap. tZoomLevel is passed straight to MapPartClass, and the argument left empty
        ' takes MapPartClass's own default. MapId keeps the returned id, and every later lookup of
        ' the part goes through it.
        MapId = AddSubPart(New MapPartClass(tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight, tGame, , tZoomLevel), _
                            0, 0, tGame.ScreenWidth - tminwidth, tGame.ScreenHeight - tminheight)

        ' Reset before the first Paint so a list left in EditObj from earlier use is not drawn in
        ' this window.
        game.EditObj.TempCoordList = New CoordList
        ' SubpartNr turns the id from AddSubPart into the list index, the same lookup used in
        ' handleTimer and DoRefresh. The paint runs inside the constructor, so the map is drawn
        ' before the window handles its first tick or click.
        SubPartList(SubpartNr(MapId)).Paint()
        ' Set only after the first paint of the map part.
        Me.mapframe = True


    End Sub

    ''' <summary>
    ''' Overrides the base handler with no action. Hover text for the map comes from HandleMouseMove
    ''' through EditObj.CurrentDescript.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
    End Sub

    ''' <summary>
    ''' Per-tick work in priority order: zoom throttling, nothing while minimised, one queued scroll
    ''' step, then battle animation. Scroll requests are not cleared during a battle and wait until
    ''' it ends. The battle branch also runs while minimised, but only while the AI thread is idle.
    ''' </summary>
    Public Overrides Function handleTimer() As WindowReturnClass
        ' On the zoom-skip and minimised paths this object is returned untouched, with no command
        ' and no SetFlag call, so those returns carry whatever WindowReturnClass holds by default.
        ' The scroll paths return HandleKeyPress's own result instead. Every remaining path sets
        ' the flag explicitly.
        Dim tempwindowreturn As New WindowReturnClass

        ' At zoom 1 only every second tick does any work: ZoomTimer goes 1 (return at once), then
        ' 2 (reset to 0 and continue).
        If game.EditObj.Zoom = 1 Then
            ' ZoomTimer changes only on ticks where Zoom is 1. If the zoom changes while the
            ' counter holds 1, it keeps that value. The first tick back at zoom 1 then raises it
            ' to 2, resets it and runs, so no extra tick is skipped at the switch.
            ZoomTimer = ZoomTimer + 1
            If ZoomTimer = 1 Then
                Return tempwindowreturn
            Else
                ZoomTimer = 0
            End If
        End If

        ' A minimised window without a battle returns before ScrollDir is read. A pending scroll
        ' request therefore survives and is carried out on the first tick after the window is
        ' restored. The scroll tests are tried in order 1 to 4, and each one clears the request
        ' before moving.
        If game.FormRef.WindowState = FormWindowState.Minimized And game.EditObj.BattleTimerActive = False Then
            Return tempwindowreturn
        ElseIf game.EditObj.ScrollDir = 1 And game.EditObj.BattleTimerActive = False Then
            ' Cleared before handling, so each request moves the map one step. ScrollDir 1-4 map
            ' to the key codes 38 up, 39 right, 40 down and 37 left.
            game.EditObj.ScrollDir = 0
            ' The scroll reuses this window's own key handler, so a timed scroll and a key press
            ' move the map the same way. The handler's WindowReturnClass is returned as it is, and
            ' the local one is discarded.
            tempwindowreturn = HandleKeyPress(38)
            Return tempwindowreturn
        ElseIf game.EditObj.ScrollDir = 2 And game.EditObj.BattleTimerActive = False Then
            game.EditObj.ScrollDir = 0
            tempwindowreturn = HandleKeyPress(39)
            Return tempwindowreturn
        ElseIf game.EditObj.ScrollDir = 3 And game.EditObj.BattleTimerActive = False Then
            game.EditObj.ScrollDir = 0
            tempwindowreturn = HandleKeyPress(40)
            Return tempwindowreturn
        ElseIf game.EditObj.ScrollDir = 4 And game.EditObj.BattleTimerActive = False Then
            game.EditObj.ScrollDir = 0
            tempwindowreturn = HandleKeyPress(37)
            Return tempwindowreturn
        ElseIf game.AIThreadRunning = False AndAlso game.EditObj.BattleTimerActive = True Then
            ' BattleAnimNr is 0 only on the first animation tick, because each later tick adds 2.
            ' The sound therefore plays once per battle.
            If game.EditObj.BattleAnimNr = 0 Then
                ' The file path is AppPath followed by a name under sound/. The sound plays only
                ' while SoundOn is set. With sound off, the first tick still raises BattleAnimNr
                ' to 2, so the sound is not retried later in the same battle even if sound is
                ' switched on meanwhile.
                If game.EditObj.SoundOn = True Then PlayAWave(game.AppPath & "sound/att_arm3.wav", game.EditObj)
            End If
            ' BattleTimer is a deadline compared with the current clock. Until it passes, each
            ' tick takes the animation branch below. The first tick after it starts the combat,
            ' however many animation ticks ran before, so the animation length is set by the
            ' deadline and not by the frame cap.
            If Date.Now > game.EditObj.BattleTimer Then
                ' Switched off before combat starts so later ticks cannot start the same combat
                ' again.
                game.EditObj.BattleTimerActive = False
                ' Reset so that the next battle starts again at frame 0. That is also the value
                ' that lets the opening sound play, so leaving it at 32 would start the next
                ' battle at the capped frame and without its sound.
                game.EditObj.BattleAnimNr = 0
                ' A new CombatClass for each battle, aimed at TargetX/TargetY/TargetMap with the
                ' units in TempUnitList.
                game.TempCombat = New CombatClass(game)
                Dim m As New Coordinate
                m.x = game.EditObj.TargetX
                m.y = game.EditObj.TargetY
                m.map = game.EditObj.TargetMap
                ' Init gets the target coordinate, the units collected in TempUnitList and the
                ' pending OrderType. Only the OK field of its result is read here. It chooses
                ' between opening the combat view and returning with just the flag set.
                Dim Result As OrderResult = game.TempCombat.Init(m, 1, game.EditObj.TempUnitList, game.EditObj.OrderType)
                If Result.OK = True Then
                    ' With RuleVar(839) = 1 the combat is shown through popup 7, requested by
                    ' command 5,10. Any other value sends command 3,5 instead. Both paths set the
                    ' flag and return at once, so no animation repaint happens on the tick that
                    ' starts the combat.
                    If game.Data.RuleVar(839) = 1 Then
                        game.EditObj.PopupValue = 7
                        tempwindowreturn.AddCommand(5, 10)
                        ' The delegate is stored in EditObj, so the code that closes the popup can
                        ' call back into this window. PopUpRefresh then clears the area fields and
                        ' repaints the whole map.
                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                        tempwindowreturn.SetFlag(True)
                        Return tempwindowreturn
                    Else

                        tempwindowreturn.AddCommand(3, 5)
                        tempwindowreturn.SetFlag(True)
                        Return tempwindowreturn
                    End If
                Else
                    ' A failed Init still returns with the flag set, but without a command.
                    tempwindowreturn.SetFlag(True)
                    Return tempwindowreturn
                End If

            Else
                ' Grows by 2 per tick and stops at 32, so the cap is reached after 16 ticks
                ' however long BattleTimer runs.
                game.EditObj.BattleAnimNr += 2
                If game.EditObj.BattleAnimNr > 32 Then game.EditObj.BattleAnimNr = 32
                ' Only the target hex is repainted on each tick, on MapSelected, before
                ' PaintCurrentBitmap.
                SubPartList(SubpartNr(MapId)).PaintCoordinate(Nothing, game.EditObj.TargetX, game.EditObj.TargetY, game.EditObj.MapSelected, 255)
                ' The same pairing as DoRefresh: the part is painted first, then
                ' PaintCurrentBitmap is called with MapId. Here only one hex was painted, so the
                ' rest of the part keeps its earlier drawing.
                PaintCurrentBitmap(MapId)
                tempwindowreturn.SetFlag(True)
                ' Each animation tick sends a refresh request. Command 4,66 is sent under
                ' RuleVar(839) = 0; otherwise 4,67, 4,68 and 4,9 are sent in that order. The flag
                ' is already set for both.
                If game.Data.RuleVar(839) = 0 Then
                    tempwindowreturn.AddCommand(4, 66)
                Else
                    tempwindowreturn.AddCommand(4, 67)
                    tempwindowreturn.AddCommand(4, 68)
                    tempwindowreturn.AddCommand(4, 9)
                End If
                Return tempwindowreturn
            End If
        Else
            ' No zoom skip, scroll request or battle: nothing to report.
            tempwindowreturn.SetFlag(False)
            Return tempwindowreturn
        End If

    End Function

    ''' <summary>
    ''' Full repaint of the map part. Used after fills and after popups close.
    ''' </summary>
    Public Overrides Sub DoRefresh()
        ' The whole part is redrawn, unlike the click handler, which repaints only the old hex,
        ' the new hex and, in the editor, the neighbours. Paint comes before PaintCurrentBitmap,
        ' matching the order used in the constructor and in the battle animation.
        SubPartList(SubpartNr(MapId)).Paint()
        PaintCurrentBitmap(MapId)
    End Sub

    ''' <summary>
    ''' b is the mouse button as the branches use it: 1 left, 2 right. Only a click inside the map
    ''' part that lands on a hex does anything. Each path builds and returns its own
    ''' WindowReturnClass.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim Index1 As Integer
        Dim Index2 As Integer
        Dim CounterParts As Integer
        Dim c As Integer
        Dim r2 As Integer
        Dim c2 As Integer
        Dim PtNr As Integer
        Dim TtNr As Integer
        ' Holds the unit returned by ClickOnHexGivesUnit. Later it is reused to remember the
        ' regime's MessCounter before a card is played, so that new messages can be detected.
        Dim tempLong As Integer
        Dim tempBool As Boolean
        Dim m As Coordinate
        Dim tempwindowreturn As New WindowReturnClass()
        Dim tempcoord As Coordinate
        ' Starts as an empty OrderResult. It is replaced by ExecuteMovement's result and, when a
        ' move meets an enemy, by the combat's Init result.
        Dim result As New OrderResult
        ' oldSX and oldSY keep the selection from before this click. They drive the repeat-click
        ' test, the repaint of the old hex and the restore after a refused move.
        Dim oldSX As Integer
        Dim oldSY As Integer
        Dim removedProd As Integer

        ' fx, fy and fm buffer one came-from link while the supply path is traced, so that the
        ' link can be read completely before the current hex changes.
        Dim fx As Integer
        Dim fy As Integer
        Dim fm As Integer

        ' tempx, tempy and tempmap are the hex currently visited by the supply back-trace. They
        ' start as copies of the anchor.
        Dim tempx As Integer
        Dim tempy As Integer
        Dim tempmap As Integer

        ' SubPartCounter is the highest part index, so -1 means there are no parts and the loop is
        ' skipped.
        If SubPartCounter > -1 Then
            ' Each part is tested in turn. Only a part whose id equals MapId is handled. A hit on
            ' any other part falls through to the next part and finally to the False flag after
            ' the loop.
            For CounterParts = 0 To SubPartCounter
                ' The comparisons are strict, so a click exactly on a sub-part's edge pixel hits
                ' no part.
                If x > SubPartX(CounterParts) And x < SubPartX(CounterParts) + SubPartW(CounterParts) Then
                    If y > SubPartY(CounterParts) And y < SubPartY(CounterParts) + SubPartH(CounterParts) Then
                        Select Case SubPartID(CounterParts)
                            Case MapId
                                ' Previous selection kept so it can be repainted afterwards and
                                ' restored when a move is refused.
                                oldSX = game.SelectX
                                oldSY = game.SelectY
                                ' Map of the previous selection, used when that hex is repainted.
                                c = game.EditObj.MapSelected
                                ' Window coordinates are made relative to the part before ClickMap
                                ' turns them into a hex. Besides x and y, the result carries
                                ' onmap, data1 and penalty; data1 and penalty are passed on to
                                ' ClickOnHexGivesUnit.
                                m = SubPartList(CounterParts).ClickMap(x - SubPartX(CounterParts), y - SubPartY(CounterParts))
                                If m.onmap = True Then
                                    ' In tutorial mode with an order pending and a tutorial hex
                                    ' set, clicks on any other hex are ignored. The return carries
                                    ' no command.
                                    If game.EditObj.TutMode = True And game.EditObj.OrderType > 0 And game.EditObj.OrderType < 9999 _
                                        AndAlso game.EditObj.TutX > -1 AndAlso Not (game.EditObj.TutX = m.x And game.EditObj.TutY = m.y) Then
                                        'tutmode is on and hex is wrong
                                        Return tempwindowreturn
                                    Else
                                        ' Rebuilt to hold the old and the new selected hex, both
                                        ' entered with map 0.
                                        game.EditObj.TempCoordList = New CoordList()
                                        ' The old selection is recorded before SelectX and SelectY
                                        ' are overwritten. Reversing these steps would record the
                                        ' new hex twice and lose the old one.
                                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, 0)
                                        game.SelectX = m.x
                                        game.SelectY = m.y
                                        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, 0)

                                        ' ClickOnHexGivesUnit gets False when the click repeats
                                        ' the current selection and True when the selection moves.
                                        If oldSX = game.SelectX And oldSY = game.SelectY Then
                                            ' The result becomes UnitSelected below. Elsewhere in
                                            ' this method a value above -1 is treated as a unit
                                            ' index, so -1 stands for no unit. The button b and
                                            ' the hex's data1 and penalty are passed through as
                                            ' well.
                                            tempLong = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, False, b, m.data1, m.penalty)
                                        Else
                                            tempLong = game.HandyFunctionsObj.ClickOnHexGivesUnit(game.SelectX, game.SelectY, game.EditObj.MapSelected, True, b, m.data1, m.penalty)
                                        End If
                                        ' Choosing a different unit drops the subformation
                                        ' selection.
                                        If game.EditObj.UnitSelected <> tempLong Then game.EditObj.SFSelected = -1
                                        ' Assigned after the comparison above, so SFSelected is
                                        ' reset only when the unit actually changes. Clicking the
                                        ' same unit again keeps the chosen subformation.
                                        game.EditObj.UnitSelected = tempLong
                                        If b = eMouseButton.Right Then
                                            ' In the editor a right-click only records the anchor
                                            ' and may lower the height. It then goes on to the
                                            ' non-left branches and the repaint at the end, unless
                                            ' the simple editor returns first.
                                            If game.Data.Round = 0 Then
                                                ' Right-click in the editor sets the anchor hex used
                                                ' by the road, river and bridge pencils on the next
                                                ' left-click.
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                                ' Height pencil in raise mode: right-click lowers
                                                ' the hex by one level, never below 0.
                                                If game.EditObj.PencilType = 12 AndAlso game.EditObj.PencilMode = 0 And game.EditObj.PencilData1 = 1 Then
                                                    Dim tempinteger1 As Integer
                                                    Dim tempinteger As Integer
                                                    Dim tempinteger2 As Integer
                                                    Dim neigh As Integer
                                                    ' The new height is computed on MapSelected and
                                                    ' written back before the neighbour clamp, so the
                                                    ' clamp below may overwrite it a second time.
                                                    tempinteger1 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel - 1
                                                    ' Example: a hex at 0 gives -1, which is raised back
                                                    ' to 0. A right-click on the lowest level therefore
                                                    ' changes nothing apart from what the clamp may do.
                                                    If tempinteger1 < 0 Then tempinteger1 = 0
                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel = tempinteger1
                                                    tempinteger = tempinteger1
                                                    tempinteger2 = tempinteger1
                                                    ' Clamps the new height so it differs from each
                                                    ' neighbour by at most 3. The lower bound is checked
                                                    ' first. Example: lowering a hex from 5 to 4 next to
                                                    ' a neighbour at 8 gives a lower bound of 8 - 3 = 5,
                                                    ' so the hex goes back to 5. Neighbour heights are
                                                    ' read from map 0.
                                                    For neigh = 1 To 6
                                                        tempcoord = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, neigh)
                                                        If tempcoord.onmap Then
                                                            If game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).HeightLevel + 3 < tempinteger2 Then tempinteger2 = game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).HeightLevel + 3
                                                            If game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).HeightLevel - 3 > tempinteger Then tempinteger = game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).HeightLevel - 3
                                                        End If
                                                    Next neigh
                                                    ' tempinteger is the highest neighbour minus 3 and
                                                    ' tempinteger2 is the lowest neighbour plus 3. At
                                                    ' most one of them is applied, the lower bound
                                                    ' first. When no neighbour limits the hex, both
                                                    ' still equal tempinteger1 and nothing more is
                                                    ' written.
                                                    If tempinteger > tempinteger1 Then
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel = tempinteger
                                                    ElseIf tempinteger2 < tempinteger1 Then
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel = tempinteger2
                                                    End If
                                                End If


                                                ' The simple editor stops here with its own commands
                                                ' and skips the repaint steps below.
                                                If game.Data.SimpleEditor = True Then
                                                    ' The simple editor sends commands 4,12 and 4,69
                                                    ' with the flag set and returns before any hex is
                                                    ' repainted here. The anchor and any height change
                                                    ' made above are kept.
                                                    tempwindowreturn.AddCommand(4, 12)
                                                    tempwindowreturn.AddCommand(4, 69)
                                                    tempwindowreturn.SetFlag(True)

                                                    Return tempwindowreturn
                                                End If
                                            End If
                                            ' The two Round tests are separate Ifs, but they
                                            ' cannot both pass, so at most one of the editor and
                                            ' the play right-click blocks runs for a click.
                                            If game.Data.Round > 0 Then
                                                ' Right-click with order 9 picks a target unit of
                                                ' the current regime. It must differ from the order
                                                ' unit and from the present target.
                                                If game.EditObj.OrderType = 9 AndAlso game.EditObj.UnitSelected > -1 _
                                                    AndAlso game.EditObj.OrderTarget <> game.EditObj.UnitSelected _
                                                    AndAlso game.EditObj.UnitSelected <> game.EditObj.OrderUnit _
                                                    AndAlso (game.Data.Round > 0 _
                                                    And game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn) Then
                                                    ' The target is replaced only when it changes, and
                                                    ' command 4,30 is sent only then. Right-clicking the
                                                    ' current target or the order unit adds nothing
                                                    ' here.
                                                    game.EditObj.OrderTarget = game.EditObj.UnitSelected

                                                    tempwindowreturn.AddCommand(4, 30)
                                                End If
                                                ' Supply layer: right-clicking a new hex shows its
                                                ' supply path. Right-clicking the same hex again
                                                ' clears the path and the anchor.
                                                If game.EditObj.LayerSupplyOn = True Then
                                                    ' The anchor fields are shared with the editor
                                                    ' pencils, so in play they hold the last hex whose
                                                    ' supply path was shown. A match on all three of x,
                                                    ' y and map means a repeat click on the same hex.
                                                    If Not (game.EditObj.RightClickX = game.SelectX And game.EditObj.RightCLickY = game.SelectY And game.EditObj.RightClickMap = game.EditObj.MapSelected) Then
                                                        ' A fresh list is made for every new hex, so the
                                                        ' previous path is dropped and not extended.
                                                        game.EditObj.SupplyPath = New CoordList
                                                        game.EditObj.RightClickX = game.SelectX
                                                        game.EditObj.RightCLickY = game.SelectY
                                                        game.EditObj.RightClickMap = game.EditObj.MapSelected


                                                        ' The trace walks on copies, so the anchor fields
                                                        ' stay on the clicked hex while the copies move back
                                                        ' along the links.
                                                        tempx = game.EditObj.RightClickX
                                                        tempy = game.EditObj.RightCLickY
                                                        tempmap = game.EditObj.RightClickMap


                                                        ' This drops the old and new selection pair recorded
                                                        ' earlier in this click, so that pair is not kept
                                                        ' once a supply path is traced.
                                                        game.EditObj.TempCoordList = New CoordList
                                                        ' Walks the came-from links back from the clicked
                                                        ' hex, adding each hex until a link points off the
                                                        ' map. The path therefore starts at the clicked hex.
                                                        ' The loop ends only when an off-map entry is met,
                                                        ' so the chain in TempSupCameFrom must not contain a
                                                        ' cycle.
                                                        Do While game.EditObj.TempSupCameFrom(tempmap).Value(tempx, tempy).onmap = True

                                                            ' Each hex is added before its link is followed, so
                                                            ' the last hex reached, whose own link is off the
                                                            ' map, is not added. Example: a chain A to B to C,
                                                            ' with C's link off the map, gives the path A, B. If
                                                            ' the clicked hex's own link is off the map, the
                                                            ' path stays empty.
                                                            game.EditObj.SupplyPath.AddCoord(tempx, tempy, tempmap)


                                                            ' All three fields are read from the current entry
                                                            ' before tempx, tempy or tempmap change. Assigning
                                                            ' tempx first and then reading y with it would index
                                                            ' a different entry.
                                                            fx = game.EditObj.TempSupCameFrom(tempmap).Value(tempx, tempy).x
                                                            fy = game.EditObj.TempSupCameFrom(tempmap).Value(tempx, tempy).y
                                                            fm = game.EditObj.TempSupCameFrom(tempmap).Value(tempx, tempy).map

                                                            tempx = fx
                                                            tempy = fy
                                                            tempmap = fm

                                                        Loop
                                                    Else
                                                        ' RightClickMap keeps its value, but with x and y at
                                                        ' -1 the next right-click can never match the
                                                        ' anchor, because a click reaches this point only on
                                                        ' a map hex.
                                                        game.EditObj.RightClickX = -1
                                                        game.EditObj.RightCLickY = -1
                                                        game.EditObj.SupplyPath = Nothing
                                                    End If
                                                End If
                                                ' Every in-game right-click ends here and skips the
                                                ' left-click handling.
                                                tempwindowreturn.AddCommand(4, 44)
                                                tempwindowreturn.AddCommand(4, 18)
                                                tempwindowreturn.AddCommand(4, 20)
                                                tempwindowreturn.AddCommand(4, 66)
                                                tempwindowreturn.AddCommand(4, 12)
                                                tempwindowreturn.SetFlag(True)
                                                Return tempwindowreturn
                                            End If
                                        End If

                                        ' Left-click handling is split by Round: first the editor
                                        ' pencils, then the order handling in play.
                                        If b = eMouseButton.Left Then
                                            If game.Data.Round = 0 Then
                                                ' Pencil types 1, 10, 9, 11, 12 and 3 each have a
                                                ' single-hex mode (PencilMode 0) and a fill mode.
                                                ' Types 2, 5 and 6 act on one edge between the
                                                ' anchor and the clicked hex, and type 4 acts on one
                                                ' hex.
                                                If game.EditObj.PencilType = 1 Then
                                                    If game.EditObj.PencilMode = 0 Then
                                                        Dim ans As Integer
                                                        ans = 6
                                                        ' MsgBox returns 6 for Yes. Without a location no
                                                        ' prompt is shown and ans stays 6, so the change
                                                        ' goes ahead.
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 Then ans = MsgBox("There is a location in this hex. Are you sure to change landscape?", MsgBoxStyle.YesNo, "Decisive Campaigns : Ardennes")


                                                        ' Any other answer, such as No, which MsgBox returns
                                                        ' as 7, leaves the hex as it was.
                                                        If ans = 6 Then


                                                            ' RandomizeHex is called only after both the
                                                            ' landscape and the sprite hold their new values.
                                                            ' The sea check after it reads the pencil's
                                                            ' landscape type, not the hex.
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType = game.EditObj.PencilData1
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr = game.EditObj.PencilData2
                                                            game.HandyFunctionsObj.RandomizeHex(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                            ' A hex turned to sea loses its regime.
                                                            If game.Data.LandscapeTypeObj(game.EditObj.PencilData1).IsSea = True Then game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1

                                                        End If
                                                    Else
                                                        'fill function
                                                        landscapeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                        ' A fill can change hexes anywhere, so the list is
                                                        ' emptied and the whole map repainted.
                                                        game.EditObj.TempCoordList = New CoordList
                                                        DoRefresh()
                                                    End If
                                                ElseIf game.EditObj.PencilType = 10 Then
                                                    If game.EditObj.PencilMode = 0 Then
                                                        Dim ans As Integer
                                                        ans = 6
                                                        ' Special type and sprite are set without a prompt,
                                                        ' even on a location hex.
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialType = game.EditObj.PencilData1
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialSprite = game.EditObj.PencilData2
                                                        DoRefresh()
                                                    Else
                                                        'fill function
                                                        specialFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                        game.EditObj.TempCoordList = New CoordList
                                                        DoRefresh()
                                                    End If
                                                ElseIf game.EditObj.PencilType = 9 Then
                                                    If game.EditObj.PencilMode = 0 Then
                                                        ' The single-hex case writes only the chosen slot
                                                        ' and calls no DoRefresh. The hex is redrawn by the
                                                        ' repaint of the selection at the end of this
                                                        ' method.
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(game.EditObj.PencilData1) = game.EditObj.PencilData2
                                                    Else
                                                        'fill function
                                                        areacodeFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                        game.EditObj.TempCoordList = New CoordList
                                                        DoRefresh()
                                                    End If


                                                ElseIf game.EditObj.PencilType = 11 Then
                                                    If game.EditObj.PencilMode = 0 Then
                                                        ' Like the area code pencil, this changes one slot
                                                        ' of one hex and relies on the repaint at the end of
                                                        ' the method.
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SetHexLibVarValue(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                    Else
                                                        'fill function
                                                        hexLibVarFill(game.EditObj.PencilData1, game.EditObj.PencilData2)
                                                        game.EditObj.TempCoordList = New CoordList
                                                        DoRefresh()
                                                    End If


                                                ElseIf game.EditObj.PencilType = 12 Then
                                                    If game.EditObj.PencilMode = 0 Then
                                                        Dim tempinteger1 As Integer
                                                        Dim tempinteger As Integer
                                                        Dim tempinteger2 As Integer
                                                        Dim neigh As Integer
                                                        ' Set mode starts from PencilData2 as the target
                                                        ' height. Raise mode replaces it in the next step
                                                        ' with the current height plus one.
                                                        tempinteger1 = game.EditObj.PencilData2
                                                        ' PencilData1 = 1 raises the hex by one level. Any
                                                        ' other value sets it to PencilData2.
                                                        If game.EditObj.PencilData1 = 1 Then tempinteger1 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel + 1
                                                        ' Written before the clamp, so the hex holds its
                                                        ' unclamped value until one of the two bounds below
                                                        ' replaces it.
                                                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel = tempinteger1
                                                        tempinteger = tempinteger1
                                                        tempinteger2 = tempinteger1
                                                        ' Same clamp as the right-click lowering: at most 3
                                                        ' from each neighbour, with neighbours read from map
                                                        ' 0. Example: setting 10 beside a neighbour at 6
                                                        ' gives an upper bound of 9, so 9 is stored. With
                                                        ' neighbours at 2 and 14 the lower bound 11 wins,
                                                        ' because it is checked before the upper bound.
                                                        For neigh = 1 To 6
                                                            tempcoord = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, neigh)
                                                            If tempcoord.onmap Then
                                                                If game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).HeightLevel + 3 < tempinteger2 Then tempinteger2 = game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).HeightLevel + 3
                                                                If game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).HeightLevel - 3 > tempinteger Then tempinteger = game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).HeightLevel - 3
                                                            End If
                                                        Next neigh
                                                        If tempinteger > tempinteger1 Then
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel = tempinteger
                                                        ElseIf tempinteger2 < tempinteger1 Then
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel = tempinteger2
                                                        End If
                                                    Else
                                                        ' Fill exists only for the set mode (PencilData1 =
                                                        ' 0), which fills with PencilData2. The raise mode
                                                        ' has no fill.
                                                        If game.EditObj.PencilData1 = 0 Then
                                                            'fill function
                                                            heightLevelFill(game.EditObj.PencilData2)
                                                            game.EditObj.TempCoordList = New CoordList
                                                            DoRefresh()
                                                        End If
                                                    End If


                                                ElseIf game.EditObj.PencilType = 2 Then
                                                    ' r2 is the side of the anchor hex facing the
                                                    ' clicked hex; c2 is the clicked hex's side facing
                                                    ' back. A value above -1 means the two hexes are
                                                    ' adjacent.
                                                    r2 = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                    ' Each road edge is stored twice, once in each hex's
                                                    ' per-side array, which is why both facings are
                                                    ' needed. c2 is used only after r2 shows that the
                                                    ' hexes are adjacent.
                                                    c2 = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                                    If r2 > -1 Then
                                                        ' The facing minus 1 is the index into the per-side
                                                        ' arrays.
                                                        r2 -= 1
                                                        c2 -= 1
                                                        ' Toggle keyed on the clicked hex's side. Both ends
                                                        ' of the edge are always written together, so they
                                                        ' stay equal.
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(c2) = -1 Then
                                                            ' PencilData1 is the road type written on both
                                                            ' sides. A second click across the same edge finds
                                                            ' the clicked side set and clears both sides to -1.
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(r2) = game.EditObj.PencilData1
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(c2) = game.EditObj.PencilData1
                                                        Else
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(r2) = -1
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(c2) = -1
                                                        End If
                                                    Else
                                                        If r2 > -1 Then
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RoadType(r2) = -1
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RoadType(c2) = -1
                                                        End If
                                                    End If
                                                    ' The anchor moves to the clicked hex even when it
                                                    ' was not adjacent. Successive clicks then draw a
                                                    ' chain.
                                                    game.EditObj.RightClickX = game.SelectX
                                                    game.EditObj.RightCLickY = game.SelectY
                                                ElseIf game.EditObj.PencilType = 3 Then
                                                    ' Regimes are only painted on land.
                                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea = False Then
                                                        ' An equal regime is a no-op, so neither the list
                                                        ' reset nor the fill runs. A fill started on a hex
                                                        ' that already has the pencil's regime therefore
                                                        ' changes nothing.
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.EditObj.PencilData1 Then
                                                            'hex already has this regime
                                                        Else
                                                            If game.EditObj.PencilMode = 0 Then
                                                                ' A PencilData1 beyond RegimeCounter stands for no
                                                                ' regime (-1), for both the single hex and the fill.
                                                                If game.EditObj.PencilData1 > game.Data.RegimeCounter Then
                                                                    ' The coordinate list is emptied before the
                                                                    ' single-hex change. Pencils 1, 9, 11 and 12 leave
                                                                    ' it holding the old and new selection instead.
                                                                    game.EditObj.TempCoordList = New CoordList
                                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1
                                                                Else
                                                                    game.EditObj.TempCoordList = New CoordList
                                                                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.EditObj.PencilData1
                                                                End If
                                                            Else
                                                                'fill function
                                                                If game.EditObj.PencilData1 > game.Data.RegimeCounter Then
                                                                    ' regimeFill writes whatever value it is given, so
                                                                    ' -1 here clears the regime across the connected
                                                                    ' area.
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

                                                    ' An empty hex gets a new location at once. An
                                                    ' occupied one asks first.
                                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location = -1 Then
                                                        ' EditorPlaceLocation reads the location type from
                                                        ' PencilData1 and the hex from SelectX, SelectY and
                                                        ' MapSelected. It does all its prompting before
                                                        ' writing anything.
                                                        r2 = EditorPlaceLocation()
                                                    Else
                                                        If MsgBox("Replace existing location?", MsgBoxStyle.YesNo, "Decisive Campaigns : Ardennes") = MsgBoxResult.Yes Then
                                                            ' The hex's current location index is taken before
                                                            ' RemoveLoc is called with it.
                                                            r2 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
                                                            ' The old location is already removed while the new
                                                            ' location's prompts run.
                                                            game.Data.RemoveLoc(r2)
                                                            ' A -1 return from a cancelled prompt does not undo
                                                            ' the RemoveLoc above.
                                                            r2 = EditorPlaceLocation()
                                                        End If
                                                    End If
                                                ElseIf game.EditObj.PencilType = 5 Then
                                                    ' Rivers use the same anchor and facing pair as
                                                    ' roads. As with roads, a facing above -1 means the
                                                    ' two hexes are adjacent.
                                                    r2 = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                    c2 = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)
                                                    If r2 > -1 Then
                                                        r2 -= 1
                                                        c2 -= 1
                                                        ' tempbool marks an interior-only river type. It is
                                                        ' decided from PencilData1 before the toggle and
                                                        ' applies to both setting and clearing.
                                                        tempbool = False
                                                        ' Interior-only river types are written on the
                                                        ' anchor hex only. The clicked hex's matching side
                                                        ' is left alone.
                                                        If game.Data.RiverTypeObj(game.EditObj.PencilData1).drawInteriorOnly = True Then
                                                            tempbool = True
                                                        End If
                                                        ' Toggle keyed on the anchor hex's side, unlike
                                                        ' roads, which use the clicked hex's side.
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(r2) = -1 Then
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(r2) = game.EditObj.PencilData1
                                                            If tempbool = False Then
                                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RiverType(c2) = game.EditObj.PencilData1
                                                            End If
                                                        Else
                                                            If tempbool = False Then
                                                                game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).RiverType(c2) = -1
                                                            End If
                                                            ' Clearing always writes -1 on the anchor side, and
                                                            ' on the clicked side only for types that are not
                                                            ' interior-only, matching what the set branch wrote.
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).RiverType(r2) = -1
                                                        End If
                                                        ' For rivers and bridges the anchor moves only after
                                                        ' an adjacent click, unlike roads.
                                                        game.EditObj.RightClickX = game.SelectX
                                                        game.EditObj.RightCLickY = game.SelectY
                                                    End If
                                                ElseIf game.EditObj.PencilType = 6 Then
                                                    ' Bridges use the same anchor and facing pair.
                                                    ' Unlike roads and rivers there is no type, only a
                                                    ' Boolean per side.
                                                    r2 = game.HandyFunctionsObj.HexFacing(game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                    c2 = game.HandyFunctionsObj.HexFacing(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.RightClickX, game.EditObj.RightCLickY, game.EditObj.MapSelected)

                                                    If r2 > -1 Then
                                                        r2 -= 1
                                                        c2 -= 1
                                                        ' Each side is flipped according to its own state,
                                                        ' so both ends agree only if they agreed before.
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(r2) = False Then
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(r2) = True
                                                        Else
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.RightClickX, game.EditObj.RightCLickY).Bridge(r2) = False
                                                        End If
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(c2) = False Then
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(c2) = True
                                                        Else
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Bridge(c2) = False
                                                        End If
                                                        game.EditObj.RightClickX = game.SelectX
                                                        game.EditObj.RightCLickY = game.SelectY
                                                    End If

                                                End If
                                                ' Without a pending order the editor click ends with
                                                ' the usual selection commands.
                                                If game.EditObj.OrderType = 0 Then
                                                    ' Commands 4,18, 4,20 and 4,44 are the set most
                                                    ' editor clicks end with. Orders 3, 4, 5, 20 and 21
                                                    ' send the same set, and any other order sends only
                                                    ' 4,12.
                                                    tempwindowreturn.AddCommand(4, 18)
                                                    tempwindowreturn.AddCommand(4, 20)
                                                    tempwindowreturn.AddCommand(4, 44)
                                                Else

                                                    ' EditorMovement gets the unit's current x, y and
                                                    ' map straight from UnitObj and moves it to the
                                                    ' clicked hex on MapSelected. This method makes no
                                                    ' move-cost or stack check for the editor move.
                                                    If game.EditObj.OrderType = 1 Then
                                                        ' The editor moves the unit with EditorMovement and
                                                        ' the order ends right away.
                                                        game.ProcessingObj.EditorMovement(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                        ' The order ends after one move, so the next click
                                                        ' acts as a plain selection again.
                                                        game.EditObj.OrderType = 0
                                                        ' The command set depends on RuleVar(839), as in the
                                                        ' play branches. This is the only editor order that
                                                        ' returns here; the others continue to the repaint
                                                        ' below.
                                                        If game.Data.RuleVar(839) = 0 Then
                                                            tempwindowreturn.AddCommand(4, 18)
                                                            tempwindowreturn.AddCommand(4, 20)
                                                            tempwindowreturn.AddCommand(4, 12)
                                                            tempwindowreturn.AddCommand(4, 66)
                                                            tempwindowreturn.AddCommand(4, 44)
                                                        Else
                                                            tempwindowreturn.AddCommand(4, 69)
                                                            tempwindowreturn.AddCommand(4, 12)
                                                            tempwindowreturn.AddCommand(4, 67)
                                                            tempwindowreturn.AddCommand(4, 68)
                                                            tempwindowreturn.AddCommand(4, 9)
                                                        End If
                                                        tempwindowreturn.SetFlag(True)
                                                        Return tempwindowreturn

                                                    ElseIf game.EditObj.OrderType = 3 Then
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 44)
                                                    ElseIf game.EditObj.OrderType = 4 Then
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 44)


                                                    ElseIf game.EditObj.OrderType = 5 Then
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 44)
                                                    ElseIf game.EditObj.OrderType = 20 Then
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 44)
                                                    ElseIf game.EditObj.OrderType = 21 Then
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 44)
                                                    Else
                                                        tempwindowreturn.AddCommand(4, 12)
                                                    End If
                                                End If
                                            End If

                                            ' Round is 0 in the editor, so an editor click skips
                                            ' this block and goes on to the repaint.
                                            If game.Data.Round > 0 Then
                                                ' The plain selection and order 26 both refresh the
                                                ' same way. RuleVar(839) chooses between the two
                                                ' command sets used throughout this method.
                                                If game.EditObj.OrderType = 0 Or game.EditObj.OrderType = 26 Then
                                                    ' Plain selection and order 26 change no game state
                                                    ' here. They only add commands and then fall through
                                                    ' to the repaint and the final command.
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 44)
                                                    Else
                                                        tempwindowreturn.AddCommand(4, 69)
                                                        tempwindowreturn.AddCommand(4, 68)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 43 Then
                                                    ' Order 43 opens the Form3 dialog (mode 41) only
                                                    ' where TempValue(0) is 0 at the clicked hex. Any
                                                    ' other hex leaves the order pending.
                                                    If game.EditObj.TempValue(0).Value(game.SelectX, game.SelectY) = 0 Then
                                                        ' The dialog is created with formref and initialised
                                                        ' in mode 41 with the game data. This method returns
                                                        ' right after initialising it.
                                                        Dim tempform As New Form3(formref)
                                                        tempform.Initialize(game.Data, 41, 0, 0, game)
                                                        ' The order ends and the coordinate list is emptied
                                                        ' before returning, so the repaint at the end of
                                                        ' this method does not run for this case.
                                                        game.EditObj.OrderType = 0
                                                        game.EditObj.TempCoordList = New CoordList
                                                        tempwindowreturn.AddCommand(4, 12)
                                                        tempwindowreturn.AddCommand(4, 29)
                                                        tempwindowreturn.SetFlag(True)
                                                        Return tempwindowreturn
                                                    End If
                                                ElseIf game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48 Then
                                                    'move unit 
                                                    Dim selection As New SimpleList
                                                    ' historicalnr is read from OrderUnit before the
                                                    ' loop below overwrites OrderUnit.
                                                    Dim historicalnr As Integer
                                                    Dim tempunit As Integer
                                                    ' Order 1 moves OrderUnit alone. Order 48 gathers
                                                    ' every unit of the current regime with the same
                                                    ' Historical value and PreDef = -1. OrderUnit is
                                                    ' then overwritten with each of them in turn.
                                                    If game.EditObj.OrderType = 1 Then
                                                        ' For order 1 the selection holds only OrderUnit,
                                                        ' and TempValue is used as it stands, with no new
                                                        ' prediction.
                                                        selection.Add(game.EditObj.OrderUnit)
                                                    Else
                                                        historicalnr = game.Data.UnitObj(game.EditObj.OrderUnit).Historical
                                                        ' The loop runs over every unit index, so OrderUnit
                                                        ' itself is included when it matches. Units of other
                                                        ' regimes, or with a PreDef other than -1, are left
                                                        ' out.
                                                        For tempunit = 0 To game.Data.UnitCounter
                                                            If game.Data.UnitObj(tempunit).Historical = historicalnr And game.Data.UnitObj(tempunit).Regime = game.Data.Turn And game.Data.UnitObj(tempunit).PreDef = -1 Then
                                                                selection.Add(tempunit)
                                                            End If
                                                        Next tempunit

                                                    End If

                                                    ' tempunit is 0 for the first unit handled. The move
                                                    ' sound and the damaged-location prompt test for
                                                    ' that, so each acts at most once per click.
                                                    For tempunit = 0 To selection.Counter
                                                        ' OrderUnit is overwritten for each member, so after
                                                        ' the loop it holds the last unit handled.
                                                        game.EditObj.OrderUnit = selection.Id(tempunit)

                                                        ' TempValue is the move prediction for one unit, so
                                                        ' it is rebuilt from each unit's own position before
                                                        ' that unit's reachability is tested.
                                                        If game.EditObj.OrderType = 48 Then game.HandyFunctionsObj.MakeMovePrediction(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, True)
                                                        ' Stack check on a hex that is own or unowned. On
                                                        ' refusal the previous selection is restored so the
                                                        ' map does not jump to the rejected hex.
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter > 14 And _
                                                            (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Or _
                                                            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1) Then
                                                            ' The stack test is repeated for each member of a
                                                            ' group. A refusal returns at once, so members after
                                                            ' it are not moved, while members before it keep
                                                            ' their moves.
                                                            game.EditObj.FeedBackString = "Already max ammount of 16 units in that hex."
                                                            If game.Data.RuleVar(839) = 0 Then
                                                                tempwindowreturn.AddCommand(4, 29)
                                                                tempwindowreturn.AddCommand(4, 66)
                                                            Else
                                                                tempwindowreturn.AddCommand(4, 12)
                                                                tempwindowreturn.AddCommand(4, 68)
                                                                tempwindowreturn.AddCommand(4, 69)
                                                                tempwindowreturn.AddCommand(4, 67)
                                                                tempwindowreturn.AddCommand(4, 9)
                                                            End If
                                                            ' The selection goes back to the hex before this
                                                            ' click. The old and new pair recorded in
                                                            ' TempCoordList is left as it was.
                                                            game.SelectX = oldSX
                                                            game.SelectY = oldSY

                                                            Return tempwindowreturn
                                                        End If
                                                        ' Excluded for order 48, so a group member already
                                                        ' on the target hex is not refused here.
                                                        If game.Data.UnitObj(game.EditObj.OrderUnit).X = game.SelectX And _
                                                            game.Data.UnitObj(game.EditObj.OrderUnit).Y = game.SelectY And _
                                                            game.Data.UnitObj(game.EditObj.OrderUnit).Map = game.EditObj.MapSelected And _
                                                            Not (game.EditObj.OrderType = 48) Then
                                                            game.EditObj.FeedBackString = "Unit is already in this hex."
                                                            If game.Data.RuleVar(839) = 0 Then
                                                                tempwindowreturn.AddCommand(4, 29)
                                                                tempwindowreturn.AddCommand(4, 66)
                                                            Else
                                                                tempwindowreturn.AddCommand(4, 12)
                                                                tempwindowreturn.AddCommand(4, 68)
                                                                tempwindowreturn.AddCommand(4, 69)
                                                                tempwindowreturn.AddCommand(4, 67)
                                                                tempwindowreturn.AddCommand(4, 9)
                                                            End If
                                                            game.SelectX = oldSX
                                                            game.SelectY = oldSY

                                                            ' This branch is entered only for order 1, so the
                                                            ' return is always taken.
                                                            If game.EditObj.OrderType = 1 Then
                                                                Return tempwindowreturn
                                                            End If
                                                        ElseIf game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.SelectX, game.SelectY) < 9999 Then
                                                            ' Only the first unit of the selection (tempunit =
                                                            ' 0) triggers this prompt, and only if it has an air
                                                            ' or navy subformation and the target location is
                                                            ' below its type's full StructuralPts. Answering No
                                                            ' leaves the Select via Exit Select. No unit of the
                                                            ' selection then moves, and the click ends with flag
                                                            ' False.
                                                            If (game.HandyFunctionsObj.HasUnitAirSF(game.EditObj.OrderUnit) Or game.HandyFunctionsObj.HasUnitNavySF(game.EditObj.OrderUnit)) AndAlso game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 AndAlso (tempunit = 0 And game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).StructuralPts < game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).Type).StructuralPts) Then
                                                                If MsgBox("Are you sure you want to move into a damaged location?", MsgBoxStyle.YesNo,
                                                                    "Decisive Campaigns : Ardennes") = MsgBoxResult.No Then
                                                                    Exit Select
                                                                End If
                                                            End If
                                                            ' Card and area state is cleared before
                                                            ' ExecuteMovement, so a DoCardSlot above -1
                                                            ' afterwards was set during this move.
                                                            game.EditObj.DoCardSlot = -1
                                                            game.EditObj.AreaX = -1
                                                            game.EditObj.AreaY = -1
                                                            game.EditObj.AreaMap = -1
                                                            ' ExecuteMovement gets the unit's current position
                                                            ' and the clicked hex. Its result is read in three
                                                            ' ways: BattleUnit for an enemy met on the way, OK
                                                            ' and CList for the path, and the DoCardSlot it may
                                                            ' have set in EditObj.
                                                            result = game.ProcessingObj.ExecuteMovement(game.EditObj.OrderUnit, game.Data.UnitObj(game.EditObj.OrderUnit).X, game.Data.UnitObj(game.EditObj.OrderUnit).Y, game.Data.UnitObj(game.EditObj.OrderUnit).Map, _
                                             game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                            ' TtNr and PtNr both come from GetLowestSpeed, the
                                                            ' second call with -1 and True. They choose the type
                                                            ' and the subformation whose move sound is used.
                                                            TtNr = game.HandyFunctionsObj.GetLowestSpeed(game.EditObj.OrderUnit)
                                                            PtNr = game.HandyFunctionsObj.GetLowestSpeed(game.EditObj.OrderUnit, -1, True)
                                                            ' The move sound plays for the first unit only. TtNr
                                                            ' indexes SFTypeObj and PtNr indexes SFObj; a
                                                            ' MoveType of -1 uses the unit type's MoveWAV, any
                                                            ' other MoveType uses TempString(900 + MoveType).
                                                            If TtNr > -1 And tempunit = 0 Then
                                                                If game.Data.SFObj(PtNr).MoveType = -1 Then
                                                                    If Len(game.Data.SFTypeObj(TtNr).MoveWAV) > 0 Then
                                                                        ' The sound step comes before the result is read, so
                                                                        ' the sound also plays when the move reports failure
                                                                        ' or runs into an enemy.
                                                                        PlayAWave(game.AppPath & "sound/" + game.Data.SFTypeObj(TtNr).MoveWAV, game.EditObj)
                                                                    End If

                                                                ElseIf Len(game.Data.TempString(900 + game.Data.SFObj(PtNr).MoveType)) > 0 Then

                                                                    PlayAWave(game.AppPath & "sound/" + game.Data.TempString(900 + game.Data.SFObj(PtNr).MoveType), game.EditObj)

                                                                End If
                                                            End If

                                                            ' BattleUnit -1 means the move met no enemy. Any
                                                            ' other value is the unit that the combat below is
                                                            ' built around.
                                                            If result.BattleUnit = -1 Then
                                                                ' A group move (48) keeps its order type so the loop
                                                                ' can carry on with the next unit. A single move
                                                                ' ends its order here.
                                                                If game.EditObj.OrderType = 48 Then
                                                                    'if we do prediction
                                                                Else
                                                                    game.EditObj.OrderType = 0
                                                                End If

                                                                ' The moved unit becomes the selected unit, so in a
                                                                ' group move the last member moved ends up selected.
                                                                game.EditObj.UnitSelected = game.EditObj.OrderUnit

                                                                If result.OK = True Then
                                                                    ' Only a successful move replaces TempCoordList with
                                                                    ' the move's CList. A failed one keeps the old and
                                                                    ' new selection pair.
                                                                    game.EditObj.TempCoordList = result.CList
                                                                End If

                                                                ' These commands are added for every member of a
                                                                ' group move that gets this far, so they repeat in
                                                                ' the returned list once per unit.
                                                                If game.Data.RuleVar(839) = 0 Then
                                                                    tempwindowreturn.AddCommand(4, 44)
                                                                    tempwindowreturn.AddCommand(4, 20)
                                                                    tempwindowreturn.AddCommand(4, 18)
                                                                    tempwindowreturn.AddCommand(4, 12)
                                                                    tempwindowreturn.AddCommand(4, 29)
                                                                    tempwindowreturn.AddCommand(4, 66)
                                                                Else
                                                                    tempwindowreturn.AddCommand(4, 12)
                                                                    tempwindowreturn.AddCommand(4, 68)
                                                                    tempwindowreturn.AddCommand(4, 69)
                                                                    tempwindowreturn.AddCommand(4, 67)
                                                                    tempwindowreturn.AddCommand(4, 9)
                                                                End If

                                                                ' The flag is set for every member that reaches this
                                                                ' point. A group move that finishes the loop returns
                                                                ' with it still set.
                                                                tempwindowreturn.SetFlag(True)
                                                                ' With the supply layer on, the move path just
                                                                ' stored is dropped and the supply layer is rebuilt
                                                                ' for the moved unit.
                                                                If game.EditObj.LayerSupplyOn = True Then
                                                                    game.EditObj.TempCoordList = New CoordList
                                                                    game.HandyFunctionsObj.MakeSupplyLayer(game.EditObj.OrderUnit)
                                                                End If
                                                                ' A card with an area slot opens the area popup
                                                                ' (PopupValue 1). A card that needs a unit opens
                                                                ' PopupValue 3. Both run PlayCardPreEvent first and
                                                                ' end the order. Other cards play straight away
                                                                ' below.
                                                                If game.EditObj.DoCardSlot > -1 Then
                                                                    ' DoCardSlot above -1 means the move triggered a
                                                                    ' card. The area slot is tested first, so a card
                                                                    ' that has both an area slot and UnitSelect opens
                                                                    ' the area popup.
                                                                    If game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot > -1 Then
                                                                        game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                                                                        ' AreaSlot and AreaValue are copied for the popup.
                                                                        ' PopUpRefresh sets them back to -1 when it runs.
                                                                        game.EditObj.AreaSlot = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaSlot
                                                                        game.EditObj.AreaValue = game.Data.ActionCardObj(game.EditObj.DoCardSlot).AreaValue
                                                                        game.EditObj.PopupValue = 1
                                                                        tempwindowreturn.AddCommand(5, 10)
                                                                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                        tempwindowreturn.SetFlag(True)
                                                                        ' The order ends before returning, so in a group
                                                                        ' move the members after this one are not moved.
                                                                        game.EditObj.OrderType = 0
                                                                        Return tempwindowreturn
                                                                    ElseIf game.Data.ActionCardObj(game.EditObj.DoCardSlot).UnitSelect = True Then
                                                                        game.ProcessingObj.PlayCardPreEvent(game.EditObj.DoCardSlot)
                                                                        game.EditObj.PopupValue = 3
                                                                        tempwindowreturn.AddCommand(5, 10)
                                                                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                        tempwindowreturn.SetFlag(True)
                                                                        game.EditObj.OrderType = 0
                                                                        Return tempwindowreturn
                                                                    End If
                                                                    ' Message count taken before PlayCard, so messages
                                                                    ' added by the card can be detected further down.
                                                                    tempLong = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                                                    ' PlayCard runs after the message count is saved and
                                                                    ' before the load and production checks, both of
                                                                    ' which look at what it changed.
                                                                    game.ProcessingObj.PlayCard(game.EditObj.DoCardSlot)

                                                                    ' A card can request a game load. It runs at once,
                                                                    ' and the form reference is saved and put back
                                                                    ' around LoadGameNow so this window keeps the live
                                                                    ' form.
                                                                    If Len(game.Data.LoadGame) > 0 Then
                                                                        ' The wait cursor is shown for the load and set back
                                                                        ' to the default afterwards.
                                                                        game.FormRef.Cursor = Cursors.WaitCursor
                                                                        Dim tempFormRef As Form1 = game.FormRef
                                                                        game.HandyFunctionsObj.LoadGameNow()
                                                                        game.FormRef = tempFormRef
                                                                        game.FormRef.Cursor = Cursors.Default
                                                                        ' Command 3,4 is added to the commands already
                                                                        ' collected for this unit. The order ends, and the
                                                                        ' production check below is skipped.
                                                                        tempwindowreturn.AddCommand(3, 4)
                                                                        game.EditObj.OrderType = 0
                                                                        Return tempwindowreturn
                                                                    End If


                                                                    ' After a card, production slots 0-3 of every
                                                                    ' location whose hex (on MapSelected) belongs to the
                                                                    ' current regime are checked again. An item that can
                                                                    ' no longer be produced is cleared together with its
                                                                    ' remainder and percent. PtNr and TtNr are reused as
                                                                    ' loop counters; their speed values are not needed
                                                                    ' past the sound step.
                                                                    removedProd = 0
                                                                    ' LocCounter is the highest location index, so every
                                                                    ' location is checked. Each location's hex is read
                                                                    ' on MapSelected using the location's X and Y.
                                                                    For PtNr = 0 To game.Data.LocCounter
                                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.Data.LocObj(PtNr).X, game.Data.LocObj(PtNr).Y).Regime = game.Data.Turn Then
                                                                            For TtNr = 0 To 3
                                                                                If game.Data.LocObj(PtNr).Production(TtNr) > -1 Then
                                                                                    ' CanProduceItem gets the location, the current
                                                                                    ' regime and the item, with -1 and True as further
                                                                                    ' arguments. Only its result field is read.
                                                                                    If game.HandyFunctionsObj.CanProduceItem(PtNr, game.Data.Turn, game.Data.LocObj(PtNr).Production(TtNr), -1, , True).result = False Then
                                                                                        removedProd += 1
                                                                                        game.Data.LocObj(PtNr).Production(TtNr) = -1
                                                                                        ' Remainder and percent are cleared together with
                                                                                        ' the item, so a later choice for this slot starts
                                                                                        ' from zero.
                                                                                        game.Data.LocObj(PtNr).ProdPointRemainder(TtNr) = 0
                                                                                        game.Data.LocObj(PtNr).ProdPercent(TtNr) = 0
                                                                                    End If
                                                                                End If
                                                                            Next TtNr
                                                                        End If
                                                                    Next PtNr
                                                                    ' New messages from the card open the message popup,
                                                                    ' starting at the current MessCounter.
                                                                    If game.Data.RegimeObj(game.Data.Turn).MessCounter > tempLong Then
                                                                        game.EditObj.PopupValue = 0
                                                                        game.EditObj.FromMessage = game.Data.RegimeObj(game.Data.Turn).MessCounter
                                                                        tempwindowreturn.AddCommand(5, 10)
                                                                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                        tempwindowreturn.SetFlag(True)
                                                                        Return tempwindowreturn
                                                                    End If
                                                                End If
                                                            Else
                                                                'enemy unit in the way
                                                                game.TempCombat = New CombatClass(game)
                                                                ' The move stopped at an enemy unit. A combat is set
                                                                ' up at the battle hex with a unit list holding
                                                                ' result.BattleUnit.
                                                                tempcoord = New Coordinate
                                                                ' The battle hex comes from the result and not from
                                                                ' the clicked hex, so the combat is fought where the
                                                                ' move was stopped.
                                                                tempcoord.x = result.BattleX
                                                                tempcoord.y = result.BattleY
                                                                tempcoord.map = result.BattleMap
                                                                ' A new list holds only the enemy unit reported by
                                                                ' the move, replacing whatever TempUnitList held
                                                                ' before.
                                                                game.EditObj.TempUnitList = New UnitList
                                                                game.EditObj.TempUnitList.add(result.BattleUnit)
                                                                ' Cleared so no card from this move is played once
                                                                ' the combat has been set up.
                                                                game.EditObj.DoCardSlot = -1
                                                                ' result is reused for the combat's outcome, so the
                                                                ' move's CList is not used after this point. The
                                                                ' pending OrderType, 1 or 48, is passed to Init.
                                                                result = game.TempCombat.Init(tempcoord, 1, game.EditObj.TempUnitList, game.EditObj.OrderType)
                                                                ' Same two outcomes as the battle timer in
                                                                ' handleTimer: a popup (PopupValue 7) with
                                                                ' PopUpRefresh as its delegate under RuleVar(839) =
                                                                ' 1, otherwise command 3,5.
                                                                If result.OK = True Then
                                                                    If game.Data.RuleVar(839) = 1 Then
                                                                        game.EditObj.PopupValue = 7
                                                                        tempwindowreturn.AddCommand(5, 10)
                                                                        game.EditObj.MyDelegate = New EditClass.AfterPopUpRefresh(AddressOf PopUpRefresh)
                                                                        tempwindowreturn.SetFlag(True)
                                                                        Return tempwindowreturn
                                                                    Else
                                                                        tempwindowreturn.AddCommand(3, 5)
                                                                        tempwindowreturn.SetFlag(True)
                                                                        Return tempwindowreturn
                                                                    End If
                                                                Else
                                                                    ' A failed Init ends the click with the refresh set
                                                                    ' and the flag set. OrderType is not reset on this
                                                                    ' path, so the order stays pending.
                                                                    If game.Data.RuleVar(839) = 0 Then
                                                                        tempwindowreturn.AddCommand(4, 44)
                                                                        tempwindowreturn.AddCommand(4, 20)
                                                                        tempwindowreturn.AddCommand(4, 18)
                                                                        tempwindowreturn.AddCommand(4, 12)
                                                                        tempwindowreturn.AddCommand(4, 29)
                                                                        tempwindowreturn.AddCommand(4, 66)
                                                                    Else

                                                                        tempwindowreturn.AddCommand(4, 68)
                                                                        tempwindowreturn.AddCommand(4, 69)
                                                                        tempwindowreturn.AddCommand(4, 12)
                                                                        tempwindowreturn.AddCommand(4, 67)
                                                                        tempwindowreturn.AddCommand(4, 9)
                                                                    End If
                                                                    tempwindowreturn.SetFlag(True)
                                                                    Return tempwindowreturn
                                                                End If

                                                            End If

                                                        Else
                                                            ' An unreachable hex ends the whole loop. In a group
                                                            ' move the units after this one are not tried.
                                                            If game.Data.RuleVar(839) = 0 Then
                                                                ' FeedBackString is set only under RuleVar(839) = 0.
                                                                ' Under the other setting only the commands are
                                                                ' sent.
                                                                game.EditObj.FeedBackString = "Cannot reach that hex"
                                                                tempwindowreturn.AddCommand(4, 29)
                                                                tempwindowreturn.AddCommand(4, 12)
                                                            Else

                                                                tempwindowreturn.AddCommand(4, 12)
                                                                tempwindowreturn.AddCommand(4, 67)
                                                                tempwindowreturn.AddCommand(4, 68)
                                                                tempwindowreturn.AddCommand(4, 9)
                                                            End If
                                                            tempwindowreturn.SetFlag(True)
                                                            Return tempwindowreturn
                                                        End If
                                                    Next tempunit
                                                    ' Reached only when every unit of a group move was
                                                    ' handled without an early return. The order then
                                                    ' ends.
                                                    game.EditObj.OrderType = 0
                                                    ' Commands from each member's iteration have built
                                                    ' up in this one return. No further command or flag
                                                    ' is added here.
                                                    Return tempwindowreturn

                                                ElseIf game.EditObj.OrderType = 25 Then
                                                    'construct roads
                                                    If game.EditObj.OrderSubType = 1 Then
                                                        ' Road building collects hexes one by one.
                                                        ' CanAddRoadToHex is given the list collected so
                                                        ' far, and an accepted hex is appended to it.
                                                        If game.HandyFunctionsObj.CanAddRoadToHex(game.SelectX, game.SelectY, game.EditObj.MapSelected, game.EditObj.OrderUnit, game.EditObj.TempCoordList) = True Then
                                                            ' Accepted hexes are added with MapSelected, unlike
                                                            ' the selection pair, which uses map 0. A refused
                                                            ' hex adds no command here, and the click goes on to
                                                            ' the repaint and the final command.
                                                            game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)
                                                            tempwindowreturn.AddCommand(4, 40)
                                                            tempwindowreturn.AddCommand(4, 12)
                                                            tempwindowreturn.AddCommand(4, 66)
                                                        End If
                                                    ElseIf game.EditObj.OrderSubType = 2 Then
                                                        ' Sub-types 2 to 5 send only command 4,40.
                                                        tempwindowreturn.AddCommand(4, 40)
                                                    ElseIf game.EditObj.OrderSubType = 3 Then
                                                        tempwindowreturn.AddCommand(4, 40)
                                                    ElseIf game.EditObj.OrderSubType = 4 Then
                                                        tempwindowreturn.AddCommand(4, 40)
                                                    ElseIf game.EditObj.OrderSubType = 5 Then
                                                        tempwindowreturn.AddCommand(4, 40)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 2 Then
                                                    ' Orders 2, 12, 11, 13, 14, 35, 36, 33, 40, 15 and 3
                                                    ' take no action of their own in this method. Each
                                                    ' sends one of the same two command sets chosen by
                                                    ' RuleVar(839) and then goes on to the repaint.
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        tempwindowreturn.AddCommand(4, 44)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 66)
                                                    Else
                                                        tempwindowreturn.AddCommand(4, 68)
                                                        tempwindowreturn.AddCommand(4, 69)
                                                        tempwindowreturn.AddCommand(4, 67)
                                                        tempwindowreturn.AddCommand(4, 9)
                                                    End If

                                                ElseIf game.EditObj.OrderType = 12 Then
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        tempwindowreturn.AddCommand(4, 44)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 66)
                                                    Else
                                                        tempwindowreturn.AddCommand(4, 68)
                                                        tempwindowreturn.AddCommand(4, 69)
                                                        tempwindowreturn.AddCommand(4, 67)
                                                        tempwindowreturn.AddCommand(4, 9)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 11 Then
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        tempwindowreturn.AddCommand(4, 44)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 66)
                                                    Else
                                                        tempwindowreturn.AddCommand(4, 68)
                                                        tempwindowreturn.AddCommand(4, 69)
                                                        tempwindowreturn.AddCommand(4, 67)
                                                        tempwindowreturn.AddCommand(4, 9)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 13 Then
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        tempwindowreturn.AddCommand(4, 44)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 66)
                                                    Else
                                                        tempwindowreturn.AddCommand(4, 68)
                                                        tempwindowreturn.AddCommand(4, 69)
                                                        tempwindowreturn.AddCommand(4, 67)
                                                        tempwindowreturn.AddCommand(4, 9)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 14 Then
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        tempwindowreturn.AddCommand(4, 44)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 66)
                                                    Else
                                                        tempwindowreturn.AddCommand(4, 68)
                                                        tempwindowreturn.AddCommand(4, 69)
                                                        tempwindowreturn.AddCommand(4, 67)
                                                        tempwindowreturn.AddCommand(4, 9)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 35 Then
                                                    'blow bridge
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        tempwindowreturn.AddCommand(4, 44)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 66)
                                                    Else
                                                        tempwindowreturn.AddCommand(4, 68)
                                                        tempwindowreturn.AddCommand(4, 69)
                                                        tempwindowreturn.AddCommand(4, 67)
                                                        tempwindowreturn.AddCommand(4, 9)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 36 Then
                                                    'build bridge
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        tempwindowreturn.AddCommand(4, 44)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 66)
                                                    Else
                                                        tempwindowreturn.AddCommand(4, 68)
                                                        tempwindowreturn.AddCommand(4, 69)
                                                        tempwindowreturn.AddCommand(4, 67)
                                                        tempwindowreturn.AddCommand(4, 9)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 33 Then
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        tempwindowreturn.AddCommand(4, 44)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 66)
                                                    Else
                                                        tempwindowreturn.AddCommand(4, 68)
                                                        tempwindowreturn.AddCommand(4, 69)
                                                        tempwindowreturn.AddCommand(4, 67)
                                                        tempwindowreturn.AddCommand(4, 9)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 40 Then
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        tempwindowreturn.AddCommand(4, 44)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 66)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                    Else
                                                        tempwindowreturn.AddCommand(4, 68)
                                                        tempwindowreturn.AddCommand(4, 69)
                                                        tempwindowreturn.AddCommand(4, 67)
                                                        tempwindowreturn.AddCommand(4, 9)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 15 Then
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        tempwindowreturn.AddCommand(4, 44)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 66)
                                                    Else
                                                        tempwindowreturn.AddCommand(4, 68)
                                                        tempwindowreturn.AddCommand(4, 69)
                                                        tempwindowreturn.AddCommand(4, 67)
                                                        tempwindowreturn.AddCommand(4, 9)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 3 Then
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        tempwindowreturn.AddCommand(4, 44)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 66)
                                                    Else
                                                        tempwindowreturn.AddCommand(4, 68)
                                                        tempwindowreturn.AddCommand(4, 69)
                                                        tempwindowreturn.AddCommand(4, 67)
                                                        tempwindowreturn.AddCommand(4, 9)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 9 Then
                                                    ' Order 9 also accepts units of another regime when
                                                    ' RuleVar(528) = 1 and the current regime's
                                                    ' RegimeRel toward that regime is 2.
                                                    If game.EditObj.UnitSelected > -1 _
                                                                  AndAlso game.EditObj.OrderTarget <> game.EditObj.UnitSelected _
                                                                  AndAlso game.EditObj.UnitSelected <> game.EditObj.OrderUnit _
                                                                  AndAlso (game.Data.Round > 0 _
                                                                  And (game.Data.UnitObj(game.EditObj.UnitSelected).Regime = game.Data.Turn Or (game.Data.RuleVar(528) = 1 And game.Data.RegimeObj(game.Data.Turn).RegimeRel(game.Data.UnitObj(game.EditObj.UnitSelected).Regime) = 2))) Then
                                                        ' The left-click accepts the same own-regime targets
                                                        ' as the right-click branch. Only here are units of
                                                        ' another regime also accepted under the
                                                        ' RuleVar(528) rule.
                                                        game.EditObj.OrderTarget = game.EditObj.UnitSelected

                                                        tempwindowreturn.AddCommand(4, 30)
                                                    End If
                                                    ' The refresh set is sent whether or not the target
                                                    ' changed.
                                                    If game.Data.RuleVar(839) = 0 Then
                                                        tempwindowreturn.AddCommand(4, 44)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 66)
                                                    Else
                                                        tempwindowreturn.AddCommand(4, 68)
                                                        tempwindowreturn.AddCommand(4, 69)
                                                        tempwindowreturn.AddCommand(4, 67)
                                                        tempwindowreturn.AddCommand(4, 9)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 6 Then
                                                    ' Production opens only for a location that can
                                                    ' produce (MaxProd > 0) on an own hex, or any hex in
                                                    ' the editor, and not while InsideSlotty is set.
                                                    If game.SelectX > -1 And game.SelectY > -1 AndAlso game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location > -1 AndAlso game.EditObj.InsideSlotty = False And (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = game.Data.Turn Or game.Data.Round = 0) AndAlso game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location).Type).MaxProd > 0 Then
                                                        ' OrderLoc becomes the location index stored on the
                                                        ' clicked hex. MaxProd is read last, behind AndAlso
                                                        ' and only once the hex has a location, so LocObj is
                                                        ' not indexed with -1.
                                                        game.EditObj.OrderLoc = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location
                                                        tempwindowreturn.AddCommand(4, 44)
                                                        tempwindowreturn.AddCommand(4, 25)
                                                        ' Command 4,18 is added only while ProdFlap is
                                                        ' False. Commands 4,44 and 4,25 are always sent when
                                                        ' a location is accepted.
                                                        If game.EditObj.ProdFlap = False Then tempwindowreturn.AddCommand(4, 18)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 45 Then
                                                    ' Only an HQ unit can be chosen for order 45.
                                                    If game.EditObj.UnitSelected > -1 AndAlso game.Data.UnitObj(game.EditObj.UnitSelected).IsHQ = True Then
                                                        ' For order 45 the clicked HQ becomes OrderUnit
                                                        ' itself, not a target. A click on a non-HQ adds
                                                        ' nothing here.
                                                        game.EditObj.OrderUnit = game.EditObj.UnitSelected
                                                        tempwindowreturn.AddCommand(4, 44)
                                                        tempwindowreturn.AddCommand(4, 61)
                                                        tempwindowreturn.AddCommand(4, 18)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 18 Or game.EditObj.OrderType = 49 Then
                                                    ' With both an order unit and a target set, the
                                                    ' clicked hex becomes the target hex. Otherwise the
                                                    ' click acts as a plain selection.
                                                    If game.EditObj.OrderUnit > -1 And game.EditObj.OrderTarget > -1 Then
                                                        ' The target hex is set on the current map.
                                                        ' TargetMap is not changed here.
                                                        game.EditObj.TargetX = game.SelectX
                                                        game.EditObj.TargetY = game.SelectY
                                                        ' Only command 4,35 is sent in this case.
                                                        tempwindowreturn.AddCommand(4, 35)
                                                    Else
                                                        tempwindowreturn.AddCommand(4, 44)
                                                        tempwindowreturn.AddCommand(4, 20)
                                                        tempwindowreturn.AddCommand(4, 18)
                                                        tempwindowreturn.AddCommand(4, 66)
                                                    End If
                                                ElseIf game.EditObj.OrderType = 34 Then
                                                    ' Order 34 sends 4,44, 4,20 and 4,66, but not 4,18.
                                                    tempwindowreturn.AddCommand(4, 44)
                                                    tempwindowreturn.AddCommand(4, 20)
                                                    tempwindowreturn.AddCommand(4, 66)
                                                ElseIf game.EditObj.OrderType = 19 Or game.EditObj.OrderType = 42 Then
                                                    tempwindowreturn.AddCommand(4, 44)
                                                    tempwindowreturn.AddCommand(4, 20)
                                                    tempwindowreturn.AddCommand(4, 18)
                                                    tempwindowreturn.AddCommand(4, 66)
                                                ElseIf game.EditObj.OrderType = 20 Then
                                                    tempwindowreturn.AddCommand(4, 44)
                                                    tempwindowreturn.AddCommand(4, 20)
                                                    tempwindowreturn.AddCommand(4, 18)
                                                    tempwindowreturn.AddCommand(4, 66)
                                                ElseIf game.EditObj.OrderType = 21 Then
                                                    tempwindowreturn.AddCommand(4, 44)
                                                    tempwindowreturn.AddCommand(4, 20)
                                                    tempwindowreturn.AddCommand(4, 18)
                                                    tempwindowreturn.AddCommand(4, 66)
                                                ElseIf game.EditObj.OrderType = 4 Then
                                                    tempwindowreturn.AddCommand(4, 44)
                                                    tempwindowreturn.AddCommand(4, 20)
                                                    tempwindowreturn.AddCommand(4, 18)
                                                    tempwindowreturn.AddCommand(4, 66)
                                                ElseIf game.EditObj.OrderType = 5 Then
                                                    ' Order 5 sends only 4,44 and 4,20. The final
                                                    ' command is added after the repaint.
                                                    tempwindowreturn.AddCommand(4, 44)
                                                    tempwindowreturn.AddCommand(4, 20)
                                                End If
                                            End If
                                        ElseIf game.EditObj.LayerSupplyOn = True Then
                                            'supply path
                                            If Not (game.EditObj.RightClickX = game.SelectX And game.EditObj.RightCLickY = game.SelectY And game.EditObj.RightClickMap = game.EditObj.MapSelected) Then
                                                ' This ElseIf belongs to the left-button test. It
                                                ' runs for any click that is not a left click and
                                                ' did not return earlier: an editor right-click
                                                ' outside the simple editor, or another button.
                                                game.EditObj.SupplyPath = New CoordList
                                                game.EditObj.RightClickX = game.SelectX
                                                game.EditObj.RightCLickY = game.SelectY
                                                game.EditObj.RightClickMap = game.EditObj.MapSelected
                                                tempx = game.EditObj.RightClickX
                                                tempy = game.EditObj.RightCLickY
                                                tempmap = game.EditObj.RightClickMap

                                                ' Same back-trace as the right-click branch. The
                                                ' path runs from the clicked hex along
                                                ' TempSupCameFrom until a link is off the map, and
                                                ' that chain must end in an off-map entry for the
                                                ' loop to stop.
                                                Do While game.EditObj.TempSupCameFrom(tempmap).Value(tempx, tempy).onmap = True
                                                    game.EditObj.SupplyPath.AddCoord(tempx, tempy, tempmap)
                                                    fx = game.EditObj.TempSupCameFrom(tempmap).Value(tempx, tempy).x
                                                    fy = game.EditObj.TempSupCameFrom(tempmap).Value(tempx, tempy).y
                                                    fm = game.EditObj.TempSupCameFrom(tempmap).Value(tempx, tempy).map

                                                    tempx = fx
                                                    tempy = fy
                                                    tempmap = fm

                                                Loop


                                            Else
                                                game.EditObj.RightClickX = -1
                                                game.EditObj.RightCLickY = -1
                                                game.EditObj.SupplyPath = Nothing
                                            End If
                                            ' The commands are sent whether the path was traced or
                                            ' cleared.
                                            tempwindowreturn.AddCommand(4, 18)
                                            tempwindowreturn.AddCommand(4, 20)
                                            tempwindowreturn.AddCommand(4, 44)
                                            tempwindowreturn.AddCommand(4, 12)
                                        ElseIf (game.EditObj.OrderType = 0 Or game.EditObj.OrderType = 26) AndAlso game.Data.RuleVar(839) = 0 Then
                                            ' Without the supply layer, a non-left click gets the
                                            ' selection commands only under RuleVar(839) = 0 with
                                            ' no order or order 26.
                                            tempwindowreturn.AddCommand(4, 18)
                                            tempwindowreturn.AddCommand(4, 20)
                                            tempwindowreturn.AddCommand(4, 44)
                                        End If
                                        ' With the permanent overlay in the editor the whole map
                                        ' is redrawn. Otherwise only the old and new selected
                                        ' hexes are repainted.
                                        If game.Data.PermanentOverlayUse = False Or (game.Data.PermanentOverlayUse = True And game.Data.Round > 0) Then
                                            ' The old hex is repainted on the map that was
                                            ' selected at the time of the click.
                                            SubPartList(CounterParts).PaintCoordinate(Nothing, oldSX, oldSY, c, 255)
                                            If game.Data.Round = 0 Then
                                                SubPartList(CounterParts).PaintCoordinate(Nothing, game.SelectX, game.SelectY, game.EditObj.MapSelected, 255)

                                                ' In the editor the six neighbours are repainted
                                                ' too, since heights, roads, rivers and bridges on
                                                ' the clicked hex also change how the neighbours
                                                ' look.
                                                For Index2 = 1 To 6
                                                    ' Neighbours are found on map 0 but painted with
                                                    ' MapSelected, the same split as in the height
                                                    ' clamp.
                                                    tempcoord = game.HandyFunctionsObj.HexNeighbour(game.SelectX, game.SelectY, 0, Index2)
                                                    If tempcoord.onmap = True Then
                                                        SubPartList(CounterParts).PaintCoordinate(Nothing, tempcoord.x, tempcoord.y, game.EditObj.MapSelected, 255)
                                                    End If
                                                Next
                                            Else
                                                SubPartList(CounterParts).PaintCoordinate(Nothing, game.SelectX, game.SelectY, game.EditObj.MapSelected, 255)
                                            End If
                                            ' The landscape pencil repaints the same-map
                                            ' neighbours again through HexNeighbourSameMap.
                                            If game.Data.Round = 0 And game.EditObj.PencilType = 1 Then 'redraw stuff
                                                ' Index1 runs from 1 to 6. The Do Until stops before
                                                ' 7 is used.
                                                Index1 = 1
                                                Do Until Index1 = 7
                                                    tempcoord = game.HandyFunctionsObj.HexNeighbourSameMap(game.SelectX, game.SelectY, game.EditObj.MapSelected, Index1)
                                                    If tempcoord.onmap = True Then
                                                        ' These repaints use the map returned with each
                                                        ' neighbour, not MapSelected.
                                                        SubPartList(CounterParts).PaintCoordinate(Nothing, tempcoord.x, tempcoord.y, tempcoord.map, 255)

                                                    End If
                                                    Index1 += 1
                                                Loop
                                            End If
                                        Else
                                            ' Full redraw. The coordinate list is emptied first.
                                            game.EditObj.TempCoordList = New CoordList
                                            ' SubPartFlag is set only on this full-paint path. The
                                            ' single-hex repaints above leave it as it is.
                                            SubPartList(CounterParts).Paint()
                                            SubPartFlag(CounterParts) = True
                                        End If
                                        ' Every click that reaches this point sets the flag,
                                        ' including editor clicks whose pencil changed nothing.
                                        tempwindowreturn.SetFlag(True)
                                        If game.Data.RuleVar(839) = 0 Then
                                            tempwindowreturn.AddCommand(4, 66)
                                        Else
                                            tempwindowreturn.AddCommand(4, 67)

                                            tempwindowreturn.AddCommand(4, 9)
                                        End If
                                        Return tempwindowreturn


                                    End If
                                End If
                        End Select
                    End If
                End If
            Next CounterParts
            ' The click was outside every sub-part or off the map: flag False.
            tempwindowreturn.SetFlag(False)
            ' Reached when no part contains the point, when ClickMap returns an off-map hex, or
            ' after Exit Select from the damaged-location prompt.
            Return tempwindowreturn
        End If

        ' No sub-parts exist yet.
        tempwindowreturn.SetFlag(False)
        Return tempwindowreturn

    End Function

    ''' <summary>
    ''' Builds the hover text in EditObj.CurrentDescript according to the active order. The returned
    ''' flag and overlay are always False; only commands signal a change.
    ''' </summary>
    Public Overrides Function HandleMouseMove(ByVal x As Integer, ByVal y As Integer) As WindowReturnClass
        Dim f1 As Integer
        ' f2 holds the facing from the order hex toward the hovered hex and, once reduced by 1,
        ' the side index. f1 holds the AP cost preview.
        Dim f2 As Integer
        Dim CounterParts As Integer
        Dim tempstring2 As String
        Dim tempstring5 As String
        Dim tempint1 As Integer
        Dim tempint2 As Integer
        Dim tempint4 As Integer
        Dim tempint5 As Integer

        Dim tempwindowreturn As New WindowReturnClass
        ' Description before this move. Under RuleVar(839) other than 0 the refresh command is
        ' sent only when the text changed.
        Dim tempstring3 As String = game.EditObj.CurrentDescript

        ' Same part test as the click handler: strict bounds, and only the MapId part is handled.
        If SubPartCounter > -1 Then
            For CounterParts = 0 To SubPartCounter
                If x > SubPartX(CounterParts) And x < SubPartX(CounterParts) + SubPartW(CounterParts) Then
                    If y > SubPartY(CounterParts) And y < SubPartY(CounterParts) + SubPartH(CounterParts) Then
                        Select Case SubPartID(CounterParts)
                            Case MapId
                                ' The hovered point is turned into a hex the same way as a click,
                                ' relative to the part's origin.
                                Dim m As Coordinate = SubPartList(CounterParts).ClickMap(x - SubPartX(CounterParts), y - SubPartY(CounterParts))
                                If m.onmap = True Then
                                    ' Hover position is stored for every order type. The move-cost
                                    ' text below reads it back.
                                    game.EditObj.MouseOverX = m.x
                                    ' The hover fields are written before the order tests, so they
                                    ' always hold the last on-map hex, even for orders that build
                                    ' no text.
                                    game.EditObj.MouseOverY = m.y
                                    ' No order: hex name, coordinates and regime, or supply
                                    ' figures when the supply layer is on.
                                    If game.EditObj.OrderType = 0 Then
                                        If game.EditObj.LayerSupplyOn = False Then
                                            tempstring2 = game.HandyFunctionsObj.GetHexName(m.x, m.y, m.map)
                                            ' Str puts a leading space before non-negative
                                            ' numbers, and Trim removes it. Example: x 12 and y 5
                                            ' append (12,5).
                                            tempstring2 &= "(" & Trim(Str(m.x)) & "," & Trim(Str(m.y)) & ")"
                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).Regime = -1 Then
                                                tempstring2 &= " - Unoccupied Territory"
                                            Else
                                                tempstring2 &= " - " & game.Data.RegimeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).Regime).Name
                                            End If
                                            ' Per-regime losses and battle counts are listed only
                                            ' in play and when HideAS is off. Zero values are left
                                            ' out.
                                            If game.EditObj.HideAS = False And game.Data.Round > 0 Then
                                                ' Each of these per-hex values is indexed by the
                                                ' current Turn, so only the counts stored for the
                                                ' current regime are shown.
                                                tempint1 = m.x
                                                tempint2 = m.y
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).SupplyLost(game.Data.Turn) > 0 Then
                                                    tempint4 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).SupplyLost(game.Data.Turn)
                                                    tempstring2 &= ", SupplyLost = " & Trim(Str(tempint4))
                                                End If
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).PowerPointsLost(game.Data.Turn) > 0 Then
                                                    tempint4 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).PowerPointsLost(game.Data.Turn)
                                                    tempstring2 &= ", PowerPtsLost = " & Trim(Str(tempint4))
                                                End If
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).SupplyKilled(game.Data.Turn) > 0 Then
                                                    tempint4 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).SupplyKilled(game.Data.Turn)
                                                    tempstring2 &= ", SupplyKilled = " & Trim(Str(tempint4))
                                                End If
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).PowerPointsKilled(game.Data.Turn) > 0 Then
                                                    tempint4 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).PowerPointsKilled(game.Data.Turn)
                                                    tempstring2 &= ", PowerPtsKilled = " & Trim(Str(tempint4))
                                                End If
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).BattleStack(game.Data.Turn) > 0 Then
                                                    tempint4 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).BattleStack(game.Data.Turn)
                                                    tempstring2 &= ", BattleStack = " & Trim(Str(tempint4))
                                                End If
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).BattleStackArt(game.Data.Turn) > 0 Then
                                                    tempint4 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).BattleStackArt(game.Data.Turn)
                                                    tempstring2 &= ", BattleStackArt = " & Trim(Str(tempint4))
                                                End If
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).BattleStackAir(game.Data.Turn) > 0 Then
                                                    tempint4 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).BattleStackAir(game.Data.Turn)
                                                    tempstring2 &= ", BattleStackAir = " & Trim(Str(tempint4))
                                                End If
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).BattlePenalty(game.Data.Turn) > 0 Then
                                                    tempint4 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).BattlePenalty(game.Data.Turn)
                                                    tempstring2 &= ", Battle AP Penalty = " & Trim(Str(tempint4))
                                                End If
                                            End If
                                            ' The text replaces CurrentDescript outright. The
                                            ' shroud test below may replace it again.
                                            game.EditObj.CurrentDescript = tempstring2
                                        Else

                                            ' Supply hover text is "cost ap/max". Later checks
                                            ' overwrite earlier ones, so with ascending
                                            ' RuleVar(51), (52), (53), (3) the highest threshold
                                            ' passed wins. Example: thresholds 10, 20, 30, 40 and
                                            ' a TempSup of 25 give "25ap/40, 50% supply penalty".
                                            tempstring2 = Trim(Str(game.EditObj.TempSup(m.map).Value(m.x, m.y))) & "ap/"
                                            ' RuleVar(3) is shown as the maximum, and it is also
                                            ' the last threshold, the one that gives No supply.
                                            tempstring2 &= Trim(Str(game.Data.RuleVar(3)))
                                            tempstring5 = ""
                                            If game.EditObj.TempSup(m.map).Value(m.x, m.y) > game.Data.RuleVar(51) Then tempstring5 = ", 25% supply penalty"
                                            If game.EditObj.TempSup(m.map).Value(m.x, m.y) > game.Data.RuleVar(52) Then tempstring5 = ", 50% supply penalty"
                                            If game.EditObj.TempSup(m.map).Value(m.x, m.y) > game.Data.RuleVar(53) Then tempstring5 = ", 75% supply penalty"
                                            If game.EditObj.TempSup(m.map).Value(m.x, m.y) > game.Data.RuleVar(3) Then tempstring5 = ", No supply"


                                            ' Sea hexes replace the whole supply text, including
                                            ' any penalty.
                                            If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).LandscapeType).IsSea Then
                                                tempstring2 = "Sea."
                                                tempstring5 = ""
                                            End If



                                            ' The penalty text is joined after the sea check, so a
                                            ' sea hex shows only Sea. before any loss figures.
                                            game.EditObj.CurrentDescript = tempstring2 & tempstring5

                                            tempint1 = m.x
                                            tempint2 = m.y
                                            ' In play the supply text also lists losses and a hint
                                            ' about the right-click path.
                                            If game.Data.Round > 0 Then

                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).SupplyLost(game.Data.Turn) > 0 Then
                                                    tempint4 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).SupplyLost(game.Data.Turn)
                                                    game.EditObj.CurrentDescript &= ", SupplyLost = " & Trim(Str(tempint4))
                                                End If
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).PowerPointsLost(game.Data.Turn) > 0 Then
                                                    tempint4 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).PowerPointsLost(game.Data.Turn)
                                                    game.EditObj.CurrentDescript &= ", PowerPtsLost = " & Trim(Str(tempint4))
                                                End If
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).SupplyKilled(game.Data.Turn) > 0 Then
                                                    tempint4 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).SupplyKilled(game.Data.Turn)
                                                    game.EditObj.CurrentDescript &= ", SupplyKilled = " & Trim(Str(tempint4))
                                                End If
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).PowerPointsKilled(game.Data.Turn) > 0 Then
                                                    tempint4 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(tempint1, tempint2).PowerPointsKilled(game.Data.Turn)
                                                    game.EditObj.CurrentDescript &= ", PowerPtsKilled = " & Trim(Str(tempint4))
                                                End If
                                                ' The hint is added only in play, after any loss
                                                ' figures.
                                                game.EditObj.CurrentDescript &= ", Right click a hex to see supply path"

                                            End If
                                        End If

                                        ' An unseen hex under shroud overrides whatever
                                        ' description was built above. This applies only while no
                                        ' order is active.
                                        If game.Data.Round > 0 AndAlso game.Data.ShrowdOn = True And game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).SeenBy(game.Data.Turn) < 1 Then
                                            game.EditObj.CurrentDescript = "Shrouded..."
                                        End If

                                    ElseIf (game.EditObj.OrderType = 1 Or game.EditObj.OrderType = 48) And game.Data.Round > 0 Then
                                        If game.EditObj.MouseOverX > -1 And game.EditObj.MouseOverY > -1 Then
                                            ' The hover bound is 999, the click bound is 9999. The
                                            ' fuel estimate is added only for a single-unit move
                                            ' (order 1).
                                            If game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) < 999 Then
                                                ' Str adds a leading space, so a cost of 12 reads as
                                                ' Move Cost =  12, with two spaces.
                                                game.EditObj.CurrentDescript = "Move Cost = " & Str(game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY))
                                                If game.EditObj.OrderType = 1 Then
                                                    ' The fuel estimate uses the same move cost that is
                                                    ' shown. An estimate of 0 or less adds nothing.
                                                    tempint5 = game.HandyFunctionsObj.UnitFuelPrognosis(game.EditObj.OrderUnit, game.EditObj.TempValue(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY))
                                                    If tempint5 > 0 Then

                                                        game.EditObj.CurrentDescript &= " , Fuel Cost = " & Str(tempint5)
                                                    End If
                                                End If
                                            Else
                                                ' An unreachable hex with a positive TempValue2
                                                ' still shows that value as the move cost. Without
                                                ' one, only the refusal text is shown.
                                                If game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY) > 0 Then
                                                    ' TempValue2 supplies a cost for hexes whose
                                                    ' TempValue is 999 or more.
                                                    game.EditObj.CurrentDescript = "Impossible to move here. Move Cost = " & Str(game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY))
                                                    If game.EditObj.OrderType = 1 Then
                                                        tempint5 = game.HandyFunctionsObj.UnitFuelPrognosis(game.EditObj.OrderUnit, game.EditObj.TempValue2(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY))
                                                        If tempint5 > 0 Then

                                                            game.EditObj.CurrentDescript &= " , Fuel Cost = " & Str(tempint5)
                                                        End If
                                                    End If

                                                Else
                                                    game.EditObj.CurrentDescript = "Impossible to move here"
                                                End If

                                            End If
                                            ' A non-empty per-hex TempString replaces every cost
                                            ' text above.
                                            If Len(game.EditObj.TempString(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)) > 0 Then
                                                game.EditObj.CurrentDescript = game.EditObj.TempString(game.EditObj.MapSelected).Value(game.EditObj.MouseOverX, game.EditObj.MouseOverY)
                                            End If

                                        End If
                                    Else
                                        If game.EditObj.OrderType = 35 Then
                                            'show blow info!
                                            tempstring2 = "To far away."
                                            ' The hovered hex must be next to the order hex. The
                                            ' facing minus 1 is the side index into RiverType and
                                            ' Bridge of the order hex.
                                            f2 = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, m.x, m.y, m.map)
                                            ' Only a facing above 0 counts as adjacent here.
                                            ' Otherwise the text stays To far away.
                                            If f2 > 0 Then
                                                f2 -= 1
                                                tempstring2 = "No river."
                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f2) > -1 Then
                                                    If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(f2) Then
                                                        ' Int truncates the blow points in the same way as
                                                        ' the threshold below.
                                                        tempint4 = Int(game.HandyFunctionsObj.GetBlowBridgePts(game.EditObj.OrderUnit))
                                                        ' Shown as "points : threshold". The threshold is
                                                        ' RuleVar(7) * BridgeCostModifier, truncated by Int.
                                                        ' Example: 50 * 1.25 = 62.5 shows as 62.
                                                        tempint5 = Int(game.Data.RuleVar(7) * game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f2)).BridgeCostModifier)

                                                        tempstring2 = "Unit has a chance of " & Str(tempint4) & " : " & Str(tempint5) & " to demolish this bridge. "


                                                    Else
                                                        tempstring2 = "No bridge."
                                                    End If
                                                End If

                                            End If
                                            game.EditObj.CurrentDescript = tempstring2
                                            ' This order's commands: 4,29 under RuleVar(839) = 0,
                                            ' otherwise 4,44. They are sent on every move over a
                                            ' map hex, whether or not the text changed.
                                            If game.Data.RuleVar(839) = 0 Then
                                                tempwindowreturn.AddCommand(4, 29)
                                            Else
                                                tempwindowreturn.AddCommand(4, 44)
                                            End If
                                            ' Returns early with flag and overlay off, so the
                                            ' final command step at the end of this method is
                                            ' skipped for this order.
                                            tempwindowreturn.SetFlag(False)
                                            tempwindowreturn.SetOverlay(False)
                                            Return tempwindowreturn

                                        ElseIf game.EditObj.OrderType = 26 Then
                                            ' Order 26 only sets a fixed text and then goes on to
                                            ' the command step at the end.
                                            game.EditObj.CurrentDescript = "The history map"

                                        ElseIf game.EditObj.OrderType = 36 Then
                                            'show build bridge

                                            tempstring2 = "To far away."
                                            ' Build bridge or road: the hovered hex must be next
                                            ' to the order hex. The AP check below uses the order
                                            ' hex and the hovered hex.
                                            f2 = game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, m.x, m.y, m.map)
                                            ' Here any facing above -1 counts as adjacent.
                                            If f2 > -1 Then
                                                ' AP needed for the order unit to move from its
                                                ' position via the order hex to the hovered hex.
                                                ' Only the x field of the returned coordinate
                                                ' carries the cost.
                                                f1 = game.HandyFunctionsObj.MoveApCostPreview(game.EditObj.OrderUnit, _
                                                                       game.Data.UnitObj(game.EditObj.OrderUnit).X, _
                                                                       game.Data.UnitObj(game.EditObj.OrderUnit).Y, _
                                                                       game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, _
                                                                       m.x, m.y, m.map).x
                                                'and you have ap
                                                If f1 <= game.HandyFunctionsObj.GetLowestAp(game.EditObj.OrderUnit) Then
                                                    ' The facing becomes the side index only after the
                                                    ' AP test. The not-enough-AP text uses no side.
                                                    f2 = f2 - 1

                                                    ' With RuleVar(32) = -1 only bridges are offered.
                                                    ' Otherwise a road of type RuleVar(32) can also be
                                                    ' built where there is no river or bridge.
                                                    If game.Data.RuleVar(32) = -1 Then
                                                        ' VB's And evaluates both sides, so
                                                        ' CanConstructBridge is called even when there is no
                                                        ' river on that side.
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f2) > -1 And
                                                            game.HandyFunctionsObj.CanConstructBridge(game.EditObj.OrderUnit, game.EditObj.OrderX, game.EditObj.OrderY, game.EditObj.OrderMap, f2) Then
                                                            ' VB's Or evaluates both sides, so RegimeSlot is
                                                            ' indexed even when RuleVar(822) is -1. Math.Max
                                                            ' keeps that index at 0 in that case. The required
                                                            ' amount is RuleVar(823) + BridgeCostModifier *
                                                            ' RuleVar(825). Example: 2 + 2 * 3 = 8 units in slot
                                                            ' RuleVar(822).
                                                            If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(823) + game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f2)).BridgeCostModifier * game.Data.RuleVar(825) Then
                                                                ' The EP cost is BridgeCostModifier *
                                                                ' BridgeObj(0).EPCost * the hovered hex's
                                                                ' RoadCostModifier. Example: 2 * 10 * 1.5 = 30 EP,
                                                                ' compared with GetUnitEP of the order unit.
                                                                If game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f2)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                    ' The same product is used for the test and for the
                                                                    ' text, so the EP cost shown is exactly the value
                                                                    ' compared with GetUnitEP.
                                                                    tempstring2 = "Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f2)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).LandscapeType).RoadCostModifier) & " EP"
                                                                Else
                                                                    tempstring2 = "Not enough EP. Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f2)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).LandscapeType).RoadCostModifier) & " EP"
                                                                End If
                                                            Else
                                                                ' The required count is shown only when a resource
                                                                ' slot is set, that is when RuleVar(822) is above
                                                                ' -1.
                                                                tempstring2 = "Not enough resources to build bridge."
                                                                If game.Data.RuleVar(822) > -1 Then
                                                                    tempstring2 &= ". " & Str(game.Data.RuleVar(823) + game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f2)).BridgeCostModifier * game.Data.RuleVar(825)) & "x " & game.Data.RegimeSlotName(Math.Max(0, game.Data.RuleVar(822)))
                                                                End If

                                                            End If
                                                        Else
                                                            tempstring2 = "Not a suitable location for a bridge."

                                                        End If

                                                    Else
                                                        ' When a road type is set, a river side without a
                                                        ' bridge is offered a bridge first. Roads are
                                                        ' considered only where that test fails.
                                                        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f2) > -1 And
                                                           Not game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(f2) Then
                                                            If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(823) + game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f2)).BridgeCostModifier * game.Data.RuleVar(825) Then
                                                                If game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f2)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                    tempstring2 = "Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f2)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).LandscapeType).RoadCostModifier) & " EP"
                                                                    If game.Data.RuleVar(822) > -1 Then
                                                                        tempstring2 &= ". " & Str(game.Data.RuleVar(823) + game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f2)).BridgeCostModifier * game.Data.RuleVar(825)) & "x " & game.Data.RegimeSlotName(Math.Max(0, game.Data.RuleVar(822)))
                                                                    End If

                                                                Else
                                                                    tempstring2 = "Not enough EP. Bridge Cost: " & Str(game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f2)).BridgeCostModifier * game.Data.BridgeObj(0).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).LandscapeType).RoadCostModifier) & " EP"
                                                                End If
                                                            Else
                                                                tempstring2 = "Not enough resources to build bridge."
                                                                If game.Data.RuleVar(822) > -1 Then
                                                                    tempstring2 &= ". " & Str(game.Data.RuleVar(823) + game.Data.RiverTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RiverType(f2)).BridgeCostModifier * game.Data.RuleVar(825)) & "x " & game.Data.RegimeSlotName(Math.Max(0, game.Data.RuleVar(822)))
                                                                End If

                                                            End If
                                                        ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).LandscapeType).CanBuildRoad = False Then
                                                            ' The landscape test uses the hovered hex, the same
                                                            ' hex whose RoadCostModifier scales the road cost.
                                                            tempstring2 = "You are not allowed to build roads on this landscape type"
                                                        Else
                                                            ' A side with no road costs
                                                            ' RoadTypeObj(RuleVar(32)).EPCost times the hovered
                                                            ' hex's RoadCostModifier. The resource threshold is
                                                            ' RuleVar(823) from slot RuleVar(822).
                                                            If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(f2) = -1 Then
                                                                ' A new road needs RuleVar(823) units, an upgrade
                                                                ' needs RuleVar(824), and a bridge needs
                                                                ' RuleVar(823) plus the scaled extra.
                                                                If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(823) Then
                                                                    If game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                        tempstring2 = "Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).LandscapeType).RoadCostModifier) & " EP"
                                                                        If game.Data.RuleVar(822) > -1 Then
                                                                            tempstring2 &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(Math.Max(0, game.Data.RuleVar(822)))
                                                                        End If

                                                                    Else
                                                                        tempstring2 = "Not enough EP. Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(32)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).LandscapeType).RoadCostModifier) & " EP"
                                                                    End If
                                                                Else
                                                                    tempstring2 = "Not enough resources to construct road."
                                                                    If game.Data.RuleVar(822) > -1 Then
                                                                        tempstring2 &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(Math.Max(0, game.Data.RuleVar(822)))
                                                                    End If
                                                                End If
                                                            ElseIf game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(f2) = game.Data.RuleVar(821) Then
                                                                'upgrade cost
                                                                If game.Data.RuleVar(822) = -1 Or game.Data.RegimeObj(game.Data.Turn).RegimeSlot(Math.Max(0, game.Data.RuleVar(822))) >= game.Data.RuleVar(824) Then
                                                                    ' A road of type RuleVar(821) already on this side
                                                                    ' is costed as an upgrade, using
                                                                    ' RoadTypeObj(RuleVar(821)).EPCost.
                                                                    If game.Data.RoadTypeObj(game.Data.RuleVar(821)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).LandscapeType).RoadCostModifier <= game.HandyFunctionsObj.GetUnitEP(game.EditObj.OrderUnit) Then
                                                                        tempstring2 = "Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(821)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).LandscapeType).RoadCostModifier) & " EP"
                                                                        If game.Data.RuleVar(822) > -1 Then
                                                                            tempstring2 &= ". " & Str(game.Data.RuleVar(824)) & "x " & game.Data.RegimeSlotName(Math.Max(0, game.Data.RuleVar(822)))
                                                                        End If

                                                                    Else
                                                                        tempstring2 = "Not enough EP. Road Cost: " & Str(game.Data.RoadTypeObj(game.Data.RuleVar(821)).EPCost * game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(m.x, m.y).LandscapeType).RoadCostModifier) & " EP"
                                                                    End If
                                                                Else
                                                                    tempstring2 = "Not enough resources to construct road."
                                                                    If game.Data.RuleVar(822) > -1 Then
                                                                        tempstring2 &= ". " & Str(game.Data.RuleVar(824)) & "x " & game.Data.RegimeSlotName(Math.Max(0, game.Data.RuleVar(822)))
                                                                    End If
                                                                End If
                                                            Else
                                                                ' Any other road type already on the side reports
                                                                ' Already road/bridge here.
                                                                If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(f2) > -1 _
                                                                    And Not (game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).RoadType(f2) = game.Data.RuleVar(821) And game.Data.RuleVar(820) > -1) Then
                                                                    tempstring2 = "Already road/bridge here."
                                                                Else
                                                                    tempstring2 = "Not enough resources to construct road."
                                                                    If game.Data.RuleVar(822) > -1 Then
                                                                        tempstring2 &= ". " & Str(game.Data.RuleVar(823)) & "x " & game.Data.RegimeSlotName(Math.Max(0, game.Data.RuleVar(822)))
                                                                    End If
                                                                End If

                                                            End If
                                                        End If
                                                    End If
                                                    ' The AP cost is appended to every outcome reached
                                                    ' with enough AP.
                                                    tempstring2 &= " AP Cost = " & f1.ToString
                                                Else
                                                    ' Not enough AP replaces every other build text.
                                                    tempstring2 = "Not enough AP. "
                                                End If
                                            End If
                                            ' The build text replaces CurrentDescript even for a
                                            ' hex that is not adjacent, which then reads To far
                                            ' away.
                                            game.EditObj.CurrentDescript = tempstring2
                                        End If
                                    End If

                                    ' Under RuleVar(839) = 0 command 29 is sent on every move over
                                    ' a hex. Otherwise command 68 is sent only when the text
                                    ' changed.
                                    If game.Data.RuleVar(839) = 0 Then
                                        tempwindowreturn.AddCommand(4, 29)
                                    Else
                                        If tempstring3 <> game.EditObj.CurrentDescript Then
                                            tempwindowreturn.AddCommand(4, 68)
                                        End If
                                    End If

                                    tempwindowreturn.SetFlag(False)
                                    tempwindowreturn.SetOverlay(False)
                                    Return tempwindowreturn
                                End If '.onmap = true  
                        End Select
                    End If
                End If
            Next CounterParts
            tempwindowreturn.SetFlag(False)
            tempwindowreturn.SetOverlay(False)
            Return tempwindowreturn
        End If


        tempwindowreturn.SetFlag(False)
        tempwindowreturn.SetOverlay(False)
        Return tempwindowreturn
    End Function

    ''' <summary>
    ''' Places a location of type PencilData1 on the selected hex. Returns -1 when a prompt is
    ''' cancelled or the people number is rejected, in which case nothing on the map has changed.
    ''' </summary>
    Function EditorPlaceLocation()
        ' reg holds the hex's regime, read after the prompts and before the location is added.
        Dim reg As Integer
        Dim pe As Integer
        Dim tstring As String
        Dim subtstring As String

        ' A people number is asked for only on a hex without a regime. With a single people entry
        ' (PeopleCounter 0) people 0 is used without asking.
        If game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime = -1 Then
            ' PeopleCounter is the highest people index, so a value above 0 means there are at
            ' least two entries to choose from.
            If game.Data.PeopleCounter > 0 Then
                subtstring = vbCrLf
                For pe = 0 To game.Data.PeopleCounter
                    ' The prompt lists each people entry on its own line as its index, a
                    ' parenthesis and its name.
                    subtstring = subtstring & pe.ToString & ") " & game.Data.PeopleObj(pe).Name & vbCrLf
                Next pe
                ' Cancelling this prompt gives an empty answer; Val turns non-numeric input into
                ' people 0.
                tstring = InputBox("Give People # for town..." & subtstring, "Decisive Campaigns : Ardennes")
                If tstring = "" Then
                    Return -1
                End If
                ' Val reads leading digits, so 2abc gives 2. A decimal entry such as 1.7 is
                ' rounded when it is assigned to the Integer, giving 2.
                pe = Val(tstring)
                ' Negative numbers and numbers above PeopleCounter are refused.
                If pe < 0 Or pe > game.Data.PeopleCounter Then
                    ' A refused number returns before the name prompt, so the hex is left
                    ' untouched.
                    MsgBox("Invalid people#", MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                    Return -1
                End If
            Else
                pe = 0
            End If

        End If
        ' subtstring is reused as the default answer for the name prompt.
        subtstring = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Name
        ' Defaults to the hex's own name. An empty answer ends before any map change.
        tstring = InputBox("Give Name for this location...", "Decisive Campaigns : Ardennes", subtstring)
        If tstring = "" Then

            Return -1
        End If
        ' The regime is read before any hex field changes. The landscape overwrite below does not
        ' touch it.
        reg = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime
        ' A location type can force its own landscape and sprite onto the hex.
        If game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawLTNr > -1 Then

            ' This happens only when OverdrawLTNr is above -1. No RandomizeHex runs here, unlike
            ' with the landscape pencil.
            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawLTNr
            game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr = game.Data.LocTypeObj(game.EditObj.PencilData1).OverdrawSpriteNr
        End If

        ' The new location is taken to be the last entry, LocCounter, right after AddLoc.
        game.Data.AddLoc(game.SelectX, game.SelectY, game.EditObj.MapSelected)
        ' The hex is pointed at LocCounter, the index the rest of this method writes to as well.
        game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Location = game.Data.LocCounter


        ' A location on a regime hex gets the regime's people; otherwise the chosen number.
        If reg > -1 Then
            game.Data.LocObj(game.Data.LocCounter).People = game.Data.RegimeObj(reg).People
        Else
            game.Data.LocObj(game.Data.LocCounter).People = pe
        End If

        ' All four production slots start empty (-1).
        game.Data.LocObj(game.Data.LocCounter).Production(0) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(1) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(2) = -1
        game.Data.LocObj(game.Data.LocCounter).Production(3) = -1
        ' Starts at its type's full StructuralPts and without an HQ (-1).
        game.Data.LocObj(game.Data.LocCounter).StructuralPts = game.Data.LocTypeObj(game.EditObj.PencilData1).StructuralPts
        game.Data.LocObj(game.Data.LocCounter).HQ = -1

        ' Type is set from the same PencilData1 used above for StructuralPts and for the landscape
        ' overwrite.
        game.Data.LocObj(game.Data.LocCounter).Type = game.EditObj.PencilData1

        ' The name is the prompt's answer, which may differ from the hex's own name that was
        ' offered as the default.
        game.Data.LocObj(game.Data.LocCounter).Name = tstring

    End Function

    ''' <summary>
    ''' Flood fill from the selected hex over connected hexes with the same regime and the same
    ''' sea/land kind. It writes newreg (-1 for no regime).
    ''' </summary>
    Function regimeFill(ByVal newreg As Integer)

        ' Flood-fill bookkeeping: each cell holds the pass number at which that hex was reached.
        ' Unset cells are Nothing, which compares equal to 0 and so means unvisited. The bounds
        ' are inclusive in VB, so the array covers 0..MapWidth by 0..MapHeight, the same range the
        ' scans below walk.
        Dim fillers(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim x2 As Integer
        Dim fillStep As Integer
        Dim hexX As Integer
        Dim hexY As Integer
        Dim changing As Integer
        Dim oldRegime As Integer
        Dim sea As Boolean

        ' The start hex gets mark 1, the first pass number, so it is the only hex handled in the
        ' first pass.
        fillers(game.SelectX, game.SelectY) = 1

        ' Both test values come from the start hex before anything is written.
        oldRegime = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).Regime
        sea = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea


        changing = 1
        ' Each pass scans the whole map, handles the hexes marked with the current pass number and
        ' marks matching unvisited neighbours for the next pass. The loop stops after a pass that
        ' handled nothing. Example: a straight run of 10 matching hexes starting at the clicked
        ' end takes 10 marking passes plus one empty pass, each a full MapWidth x MapHeight scan.
        Do While changing = 1
            changing = 0
            ' fillStep starts at 0, so the first pass handles mark 1.
            fillStep += 1
            For hexX = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For hexY = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    ' A hex is marked only while its cell is still 0, so it is handled in exactly
                    ' one pass and written once.
                    If fillers(hexX, hexY) = fillStep Then
                        changing = 1
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexX, hexY).Regime = newreg
                        For x2 = 1 To 6

                            ' Neighbours from HexNeighbourSameMap are indexed into fillers by
                            ' their x and y alone.
                            Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbourSameMap(hexX, hexY, game.EditObj.MapSelected, x2)
                            If c.onmap Then
                                If fillers(c.x, c.y) = 0 Then
                                    ' Neighbours are compared against the start hex's regime
                                    ' captured before any change. Hexes already rewritten are
                                    ' excluded by their fillers mark, so the fill ends even when
                                    ' newreg equals the old regime.
                                    If game.Data.MapObj(c.map).HexObj(c.x, c.y).Regime = oldRegime Then
                                        ' The fill never crosses between sea and land. It stays on
                                        ' the same side as the clicked hex.
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(c.map).HexObj(c.x, c.y).LandscapeType).IsSea = sea Then
                                            ' The neighbour is marked for the next pass, not
                                            ' handled now. A neighbour reached from two hexes in
                                            ' the same pass is marked once, because the second
                                            ' finds its cell non-zero.
                                            fillers(c.x, c.y) = (fillStep + 1)
                                        End If
                                    End If

                                End If
                            End If
                        Next x2

                    End If

                Next hexY
            Next hexX
        Loop

    End Function

    ''' <summary>
    ''' Flood fill of one AreaCode slot: connected hexes whose slot matches the start hex's value
    ''' and whose sea/land kind matches get the new code.
    ''' </summary>
    Function areacodeFill(ByVal slot As Integer, ByVal code As Integer)

        ' The same pass-numbered bookkeeping as in regimeFill, sized from MapSelected.
        Dim fillers(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim x2 As Integer
        Dim fillStep As Integer
        Dim hexX As Integer
        Dim hexY As Integer
        Dim changing As Integer
        Dim sea As Boolean
        Dim areacode1 As Integer

        fillers(game.SelectX, game.SelectY) = 1

        ' The value the fill spreads over is the start hex's slot value before it changes.
        areacode1 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).AreaCode(slot)
        sea = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea


        changing = 1
        Do While changing = 1
            changing = 0
            fillStep += 1
            For hexX = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For hexY = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    If fillers(hexX, hexY) = fillStep Then
                        changing = 1
                        ' Only the chosen slot is written; the other slots keep their values.
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexX, hexY).AreaCode(slot) = code
                        For x2 = 1 To 6

                            Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbourSameMap(hexX, hexY, game.EditObj.MapSelected, x2)
                            If c.onmap Then
                                If fillers(c.x, c.y) = 0 Then
                                    ' Compared with the start hex's value captured before any
                                    ' change. Hexes already rewritten are excluded by their
                                    ' fillers mark.
                                    If game.Data.MapObj(c.map).HexObj(c.x, c.y).AreaCode(slot) = areacode1 Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(c.map).HexObj(c.x, c.y).LandscapeType).IsSea = sea Then
                                            fillers(c.x, c.y) = (fillStep + 1)
                                        End If
                                    End If

                                End If
                            End If
                        Next x2

                    End If

                Next hexY
            Next hexX
        Loop

    End Function

    ''' <summary>
    ''' Flood fill of one hex library variable slot. Same rules as areacodeFill: the start value is
    ''' captured first and the fill does not cross sea/land.
    ''' </summary>
    Function hexLibVarFill(ByVal slot As Integer, ByVal code As Integer)

        Dim fillers(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim x2 As Integer
        Dim fillStep As Integer
        Dim hexX As Integer
        Dim hexY As Integer
        Dim changing As Integer
        Dim sea As Boolean
        Dim value1 As Integer

        fillers(game.SelectX, game.SelectY) = 1

        ' The start value is read through GetHexLibVarValue, and the same getter tests each
        ' neighbour.
        value1 = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(slot)
        sea = game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType).IsSea


        changing = 1
        Do While changing = 1
            changing = 0
            fillStep += 1
            For hexX = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapWidth
                For hexY = 0 To game.Data.MapObj(game.EditObj.MapSelected).MapHeight
                    If fillers(hexX, hexY) = fillStep Then
                        changing = 1
                        ' SetHexLibVarValue writes the slot on each handled hex, as the single-hex
                        ' pencil does.
                        game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexX, hexY).SetHexLibVarValue(slot, code)
                        For x2 = 1 To 6

                            Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbourSameMap(hexX, hexY, game.EditObj.MapSelected, x2)
                            If c.onmap Then
                                If fillers(c.x, c.y) = 0 Then
                                    If game.Data.MapObj(c.map).HexObj(c.x, c.y).GetHexLibVarValue(slot) = value1 Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(c.map).HexObj(c.x, c.y).LandscapeType).IsSea = sea Then
                                            fillers(c.x, c.y) = (fillStep + 1)
                                        End If
                                    End If

                                End If
                            End If
                        Next x2

                    End If

                Next hexY
            Next hexX
        Loop

    End Function

    ''' <summary>
    ''' Flood fill of landscape type and sprite over connected hexes that match both the start hex's
    ''' old landscape and its old sprite.
    ''' </summary>
    Function landscapeFill(ByVal newland As Integer, ByVal newspr As Integer)
        Dim fillers(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim fillStep As Integer
        Dim mapNr As Integer
        Dim hexX As Integer
        Dim hexY As Integer
        Dim neighbourNr As Integer
        Dim changing As Integer
        Dim oldLandscape As Integer
        Dim oldSprite As Integer

        fillers(game.SelectX, game.SelectY) = 1
        ' Neighbours must match both the old landscape and the old sprite, so a hex with the same
        ' landscape but another sprite stops the fill.
        oldLandscape = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
        oldSprite = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
        changing = 1
        Do While changing = 1
            changing = 0
            fillStep += 1
            ' mapNr is reassigned from MapSelected at the start of every pass.
            mapNr = game.EditObj.MapSelected
            For hexX = 0 To (game.Data.MapObj(mapNr).MapWidth)
                For hexY = 0 To (game.Data.MapObj(mapNr).MapHeight)
                    If fillers(hexX, hexY) = fillStep Then
                        changing = 1
                        game.Data.MapObj(mapNr).HexObj(hexX, hexY).LandscapeType = newland
                        game.Data.MapObj(mapNr).HexObj(hexX, hexY).SpriteNr = newspr
                        ' Each filled hex is randomised like a single pencil hex, and a sea
                        ' landscape clears its regime.
                        game.HandyFunctionsObj.RandomizeHex(hexX, hexY, mapNr)
                        ' The test uses the new landscape, so filling with sea clears the regime
                        ' of every filled hex.
                        If game.Data.LandscapeTypeObj(newland).IsSea = True Then game.Data.MapObj(mapNr).HexObj(hexX, hexY).Regime = -1

                        For neighbourNr = 1 To 6
                            Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbourSameMap(hexX, hexY, mapNr, neighbourNr)
                            If c.onmap Then
                                If fillers(c.x, c.y) = 0 Then
                                    If game.Data.MapObj(mapNr).HexObj(c.x, c.y).LandscapeType = oldLandscape And _
                                        game.Data.MapObj(mapNr).HexObj(c.x, c.y).SpriteNr = oldSprite Then
                                        ' Hexes with a location stop the fill. The clicked hex
                                        ' itself is changed even if it has a location, since fill
                                        ' mode asks no question.
                                        If game.Data.MapObj(mapNr).HexObj(c.x, c.y).Location = -1 Then
                                            fillers(c.x, c.y) = fillStep + 1
                                        End If
                                    End If

                                End If
                            End If
                        Next neighbourNr

                    End If

                Next hexY
            Next hexX
        Loop

    End Function

    ''' <summary>
    ''' Height fill over connected hexes on the same side of the sea/land divide as the start hex,
    ''' followed by a neighbour clamp of the filled hexes.
    ''' </summary>
    Function heightLevelFill(ByVal newHeight As Integer)
        Dim fillers(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim fillStep As Integer
        Dim mapNr As Integer
        Dim hexX As Integer
        Dim hexY As Integer
        Dim neighbourNr As Integer
        Dim minint As Integer
        Dim maxint As Integer
        Dim changing As Integer
        Dim oldHeight As Integer
        Dim oldLandscape As Integer
        Dim oldSprite As Integer

        fillers(game.SelectX, game.SelectY) = 1
        oldLandscape = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).LandscapeType
        oldSprite = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpriteNr
        ' Neighbours join the fill when they have the start hex's old height and lie on the same
        ' side of the sea/land divide.
        oldHeight = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).HeightLevel
        changing = 1
        Dim tempcoord As Coordinate
        Dim neigh2 As Integer

        Do While changing = 1
            changing = 0
            fillStep += 1
            mapNr = game.EditObj.MapSelected
            For hexX = 0 To (game.Data.MapObj(mapNr).MapWidth)
                For hexY = 0 To (game.Data.MapObj(mapNr).MapHeight)
                    If fillers(hexX, hexY) = fillStep Then
                        changing = 1
                        ' Each handled hex is set to newHeight with no clamp. The clamp runs only
                        ' after all passes have finished.
                        game.Data.MapObj(mapNr).HexObj(hexX, hexY).HeightLevel = newHeight
                        For neighbourNr = 1 To 6
                            tempcoord = game.HandyFunctionsObj.HexNeighbourSameMap(hexX, hexY, mapNr, neighbourNr)
                            If tempcoord.onmap Then
                                ' The fill never crosses between sea and land, judged by the start
                                ' hex's old landscape.
                                If fillers(tempcoord.x, tempcoord.y) = 0 AndAlso _
                                    game.Data.LandscapeTypeObj(game.Data.MapObj(mapNr).HexObj(tempcoord.x, tempcoord.y).LandscapeType).IsSea = game.Data.LandscapeTypeObj(oldLandscape).IsSea Then

                                    ' Example: starting from a hex at 4, a connected band of hexes
                                    ' at 4 is filled. A hex at 5 beside it is not filled and
                                    ' becomes a border.
                                    If game.Data.MapObj(mapNr).HexObj(tempcoord.x, tempcoord.y).HeightLevel = oldHeight Then
                                        fillers(tempcoord.x, tempcoord.y) = fillStep + 1
                                    End If
                                End If
                            End If
                        Next neighbourNr

                    End If

                Next hexY
            Next hexX
        Loop
        ' Second pass over the filled hexes only. A hex is touched only if
        ' some neighbour lies more than 3 away from newHeight. It is then set to the nearest
        ' bound, e.g. newHeight 5 beside a neighbour at 10 gives 7. The hex's own current height
        ' is not part of the comparison.
        For hexX = 0 To (game.Data.MapObj(0).MapWidth)
            ' The scan covers map 0's width and height and reads neighbours on map 0. Filled hexes
            ' are recognised by a non-zero fillers mark.
            For hexY = 0 To (game.Data.MapObj(0).MapHeight)
                ' maxint collects the highest neighbour minus 3 and minint the lowest neighbour
                ' plus 3, both starting from newHeight. Example: newHeight 5 with neighbours at 10
                ' and 1 gives maxint 7 and minint 4, and the raise to 7 wins.
                maxint = newHeight
                minint = newHeight
                For neigh2 = 1 To 6
                    tempcoord = game.HandyFunctionsObj.HexNeighbour(hexX, hexY, 0, neigh2)
                    If tempcoord.onmap Then
                        If game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).HeightLevel + 3 < minint Then minint = game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).HeightLevel + 3
                        If game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).HeightLevel - 3 > maxint Then maxint = game.Data.MapObj(0).HexObj(tempcoord.x, tempcoord.y).HeightLevel - 3

                    End If
                Next neigh2
                ' The raise is tested first, so when neighbours pull both ways the hex takes the
                ' higher bound.
                If fillers(hexX, hexY) > 0 AndAlso maxint > newHeight Then
                    ' The result is written on MapSelected, even though the bounds were read from
                    ' map 0.
                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexX, hexY).HeightLevel = maxint

                ElseIf fillers(hexX, hexY) > 0 AndAlso minint < newHeight Then
                    game.Data.MapObj(game.EditObj.MapSelected).HexObj(hexX, hexY).HeightLevel = minint
                End If


            Next hexY
        Next hexX
    End Function

    ''' <summary>
    ''' Flood fill of special type and sprite over connected hexes matching the start hex's old
    ''' pair. There is no sea/land or location limit.
    ''' </summary>
    Function specialFill(ByVal newland As Integer, ByVal newspr As Integer)
        Dim fillers(game.Data.MapObj(game.EditObj.MapSelected).MapWidth, game.Data.MapObj(game.EditObj.MapSelected).MapHeight) As Object
        Dim fillStep As Integer
        Dim mapNr As Integer
        Dim hexX As Integer
        Dim hexY As Integer
        Dim neighbourNr As Integer
        Dim changing As Integer
        Dim oldType As Integer
        Dim oldSprite As Integer

        fillers(game.SelectX, game.SelectY) = 1
        ' The fill spreads over the old type and sprite pair taken from the start hex.
        oldType = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialType
        oldSprite = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).SpecialSprite
        changing = 1
        Do While changing = 1
            changing = 0
            fillStep += 1
            mapNr = game.EditObj.MapSelected
            For hexX = 0 To (game.Data.MapObj(mapNr).MapWidth)
                For hexY = 0 To (game.Data.MapObj(mapNr).MapHeight)
                    If fillers(hexX, hexY) = fillStep Then
                        changing = 1
                        ' newland goes to SpecialType and newspr to SpecialSprite.
                        game.Data.MapObj(mapNr).HexObj(hexX, hexY).SpecialType = newland
                        game.Data.MapObj(mapNr).HexObj(hexX, hexY).SpecialSprite = newspr
                        For neighbourNr = 1 To 6
                            Dim c As Coordinate = game.HandyFunctionsObj.HexNeighbourSameMap(hexX, hexY, mapNr, neighbourNr)
                            If c.onmap Then
                                If fillers(c.x, c.y) = 0 Then
                                    ' Neighbours must match both old values. There is no sea, land
                                    ' or location test here.
                                    If game.Data.MapObj(mapNr).HexObj(c.x, c.y).SpecialType = oldType And _
                                        game.Data.MapObj(mapNr).HexObj(c.x, c.y).SpecialSprite = oldSprite Then
                                        fillers(c.x, c.y) = fillStep + 1
                                    End If

                                End If
                            End If
                        Next neighbourNr

                    End If

                Next hexY
            Next hexX
        Loop

    End Function

    ''' <summary>
    ''' Set as the delegate for popups opened from this window. It clears the area-selection state
    ''' used by card popups, then repaints the map.
    ''' </summary>
    Sub PopUpRefresh()
        ' All five area fields are reset before the repaint, so the card area state ends with the
        ' popup.
        game.EditObj.AreaSlot = -1
        game.EditObj.AreaX = -1
        game.EditObj.AreaY = -1
        game.EditObj.AreaMap = -1
        game.EditObj.AreaValue = -1
        ' The map is then repainted in full through DoRefresh.
        DoRefresh()
    End Sub

End Class
