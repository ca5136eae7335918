''' <summary>
''' A history replay window that rebuilds a regime's map, step by step, from its recorded start
''' snapshot and change records. StartSit copies the regime's stored per-hex layers into the EditObj
''' arrays. Forward(n) then applies the next n record groups on top and moves the selection and view
''' to follow them. dostuff rebuilds every sub-part (slider, buttons, loss tables, captions) from
''' that EditObj state. The click, key and timer handlers move Curstep and call these three in that
''' order. Stepping back always means StartSit followed by Forward, since replay only runs forward.
''' When a single human is watching the AI, the timer also polls the AI thread, plays its new steps
''' live and leaves the window once the AI is idle.
''' </summary>
Public Class HistoryWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Ids returned by AddSubPart for the parts dostuff creates. A value above zero means the part
    ''' currently exists, and dostuff removes it before building it again.
    ''' </summary>
    Private Info1Id, info2id, info3id, mapid, info4id, info5id, info6id As Integer
    Private ExitId As Integer
    ''' <summary>
    ''' Rebuilt on every dostuff with the names of the maps the player may see. Each item's data is
    ''' the map index, which the map list click returns.
    ''' </summary>
    Dim MapListObj As ListClass


    Private ViewAntiCapId As Integer
    Private ViewAntiCapTextId As Integer

    Private ViewAntiCap2Id As Integer
    Private ViewAntiCapText2Id As Integer

    Private ViewAntiCap3Id As Integer
    Private ViewAntiCapText3Id As Integer

    Private ViewHistoryId As Integer
    Private ViewHistoryTextId As Integer

    Private ViewSupplyId As Integer
    Private ViewSupplyTextId As Integer

    Private Slider1Id As Integer
    ''' <summary>
    ''' StartStep stays -1 while the replayed regime has no history, which hides the slider. EndStep
    ''' is the total number of steps and Curstep the number applied so far. RealStepNr is the StepNr
    ''' just below the next record group Forward will apply.
    ''' </summary>
    Private StartStep, EndStep, TotStep, Curstep, RealStepNr As Integer

    ''' <summary>
    ''' Time of the last autoplay advance or timed refresh. handleTimer measures its pacing
    ''' intervals from this value.
    ''' </summary>
    Dim showtime As Date

    Private OptionsListId As Integer
    Private OptionsListObj As ATListClass
    Private OptionsList2Id As Integer
    Private OptionsList2Obj As ATListClass
    Private MiniMapId As Integer

    Dim AutoPlayID As Integer
    ''' <summary>
    ''' While true, handleTimer applies one step per interval. The P key and the Play/Stop button
    ''' toggle it.
    ''' </summary>
    Dim AutoPlay As Boolean

    Private SpecialId, SpecialTextId As Integer

    Private detail1, detail2 As Integer

    ''' <summary>
    ''' -1 for a plain history view. Otherwise it holds the index of the sole human regime, whose
    ''' history is replayed live while the AI moves.
    ''' </summary>
    Dim HumanPlayer As Integer
    ''' <summary>
    ''' Regime whose HistoryForce, HistoryStep and related arrays are replayed. It starts as the
    ''' current turn and becomes HumanPlayer in watch mode.
    ''' </summary>
    Dim Turny As Integer
    Dim detailnr As Integer
    Dim SkipId As Integer
    ''' <summary>
    ''' Regime of the last record Forward applied. The Next Regime button compares against it to
    ''' find where another regime's actions begin.
    ''' </summary>
    Dim lastregime As Integer
    Dim lastendstep As Integer

    ''' <summary>
    ''' True while dostuff or dostuffonlyslider is rebuilding parts. handleTimer skips an autoplay
    ''' step while it is set.
    ''' </summary>
    Dim writing As Boolean

    Public Sub New(ByRef tGame As GameClass, Optional screenbitmap As Bitmap = Nothing, Optional sx As Integer = -1, Optional sy As Integer = -1)
        ' The window spans the screen width at a fixed height of 250, the same size dostuff clears
        ' its background to.
        MyBase.New(tGame, tGame.ScreenWidth, 250, 99, -1, False, 0, True, "", True, screenbitmap, sx, sy)
        ' A first build runs while the fields below still hold their defaults. The call at the end
        ' of the constructor rebuilds the parts with the real state.
        dostuff()
        StartStep = -1
        EndStep = 0
        lastendstep = 0
        TotStep = -1
        Curstep = 0
        HumanPlayer = -1


        detailnr = game.EditObj.MapSelected
        Turny = game.Data.Turn
        ' Replaces the minimap bitmap with a 1x1 placeholder for the opening of the window.
        game.EditObj.MiniMap = New Bitmap(1, 1)

        ' Watch mode needs exactly one human and TempAIWatch set. The first awake non-AI regime
        ' becomes both the replayed regime and HumanPlayer, and autoplay starts. If no regime
        ' qualifies, the window stays a plain history view.
        If game.HandyFunctionsObj.GetHumanPlayers = 1 And game.EditObj.TempAIWatch = True Then
            For t = 0 To game.Data.RegimeCounter
                If game.Data.RegimeObj(t).AI = False And game.Data.RegimeObj(t).Sleep = False Then
                    HumanPlayer = t
                    Turny = t
                    AutoPlay = True
                    game.EditObj.AIMoving = True
                    Exit For
                End If
            Next
        End If
        ' Cleared so watch mode is only entered on the opening that requested it.
        game.EditObj.TempAIWatch = False
        game.EditObj.HumanPlayer = HumanPlayer

        ' Same OrderType value that a click on ViewHistoryId sets. It is put back to 0 whenever
        ' the window is left.
        game.EditObj.OrderType = 26


        showtime = Now
        game.EditObj.HisInfoString = ""
        ' -1 marks "no losses to show", so dostuff skips the attacker and defender tables.
        game.EditObj.HisLossCounter = -1

        ' A HistoryStepCounter of -1 means the regime recorded nothing. StartStep then stays -1
        ' and no slider is shown.
        If game.Data.RegimeObj(Turny).HistoryStepCounter > -1 Then
            StartStep = 1
            EndStep = game.HandyFunctionsObj.GetRegimeHistoryTotSteps(Turny)
        End If

        ' StartSit must run before any Forward, because it allocates the EditObj layer arrays that
        ' Forward writes into.
        StartSit()
        ' handleTimer stores Curstep here when it leaves watch mode. Replaying that many steps
        ' reopens the window at the same point. For example, a stored 12 runs Forward(12) and sets
        ' Curstep to 12. The value is then reset to -1 so it is used once.
        If game.EditObj.LastHistoryStep > 0 Then
            Forward(game.EditObj.LastHistoryStep)
            Curstep = game.EditObj.LastHistoryStep
            game.EditObj.LastHistoryStep = -1
        End If
        dostuff()

    End Sub

    ''' <summary>
    ''' Puts the replay back at step 0 and clears all battle display state.
    ''' </summary>
    Public Sub StartSit()
        ' Each array holds one entry per map, indexed 0 to MapCounter, so records can address it
        ' directly by their Map value.
        ReDim game.EditObj.HisForce(game.Data.MapCounter)
        ReDim game.EditObj.HisSFType(game.Data.MapCounter)
        ReDim game.EditObj.HisOwner(game.Data.MapCounter)
        ReDim game.EditObj.HisHis(game.Data.MapCounter)
        ReDim game.EditObj.HisDepth(game.Data.MapCounter)


        For m = 0 To game.Data.MapCounter

            ' Each layer is taken via Clone of the regime's History arrays. Forward then writes
            ' only into these EditObj copies.
            game.EditObj.HisForce(m) = game.Data.RegimeObj(Turny).HistoryForce(m).Clone
            game.EditObj.HisSFType(m) = game.Data.RegimeObj(Turny).HistorySFType(m).Clone
            game.EditObj.HisOwner(m) = game.Data.RegimeObj(Turny).HistoryOwner(m).Clone
            game.EditObj.HisHis(m) = game.Data.RegimeObj(Turny).HistoryHis(m).Clone
            game.EditObj.HisDepth(m) = game.Data.RegimeObj(Turny).HistoryDepth(m).Clone
        Next
        ' Setting RealStepNr one below the first record's StepNr makes Forward treat that record's
        ' group as the next one. For example, a first StepNr of 5 gives RealStepNr 4, so records
        ' numbered 5 and up qualify.
        If game.Data.RegimeObj(Turny).HistoryStepCounter > -1 Then
            RealStepNr = game.Data.RegimeObj(Turny).HistoryStep(0).StepNr - 1
        End If
        game.EditObj.HisHotX = -1
        game.EditObj.HisHotY = -1
        game.EditObj.HisHotMap = -1
        game.EditObj.HisLossCounter = -1
        ' Loss arrays shrink to one element, and the counter of -1 tells dostuff there is nothing
        ' in them.
        ReDim game.EditObj.HisLossAttacker(0)
        ReDim game.EditObj.HisLossDEAD(0)
        ReDim game.EditObj.HisLossOK(0)
        ReDim game.EditObj.HisLossSFType(0)
        game.EditObj.HisRegimeWon = -1
        game.EditObj.HisAttackType = -1
        ' A fresh, empty list of highlighted hexes.
        game.EditObj.TempCoordList = New CoordList
    End Sub

    ''' <summary>
    ''' Applies the next `steps` groups of records, where a group is the consecutive records sharing
    ''' one StepNr. The scan starts at record 0 on every call and skips groups already applied. When
    ''' the group after the limit is reached, RealStepNr is set so the next call resumes there. For
    ''' example, with RealStepNr 4, records numbered 5,5,6,7 and steps=2, it applies 5,5,6 and then
    ''' sets RealStepNr to 6 at record 7. If the records run out first, RealStepNr is left
    ''' unchanged.
    ''' </summary>
    Public Sub Forward(ByVal steps As Integer)
        Dim LastStepNr, mapnew, ValidCount As Integer
        Dim neigh As Coordinate
        LastStepNr = -1
        ValidCount = 0

        ' Per-call display state is cleared, so only what the applied groups set remains
        ' afterwards.
        game.EditObj.HisHotX = -1
        game.EditObj.HisHotY = -1
        game.EditObj.HisHotMap = -1
        ReDim game.EditObj.HisLossAttacker(0)
        ReDim game.EditObj.HisLossDEAD(0)
        ReDim game.EditObj.HisLossOK(0)
        ReDim game.EditObj.HisLossSFType(0)
        game.EditObj.HisLossCounter = -1
        game.EditObj.HisRegimeWon = -1
        game.EditObj.HisLossDefReg = -1
        game.EditObj.HisLossAttReg = -1
        game.EditObj.HisInfoString = ""
        game.EditObj.HisAttackType = -1

        ' The selection from before the call is highlighted along with the hexes this call
        ' touches.
        game.EditObj.TempCoordList.AddCoord(game.SelectX, game.SelectY, game.EditObj.MapSelected)

        mapnew = 0
        For st = 0 To game.Data.RegimeObj(Turny).HistoryStepCounter
            With game.Data.RegimeObj(Turny).HistoryStep(st)
                ' Records at or below RealStepNr belong to groups applied by earlier calls.
                If .StepNr > RealStepNr Then


                    ' First record of a new group. Counting it against `steps` before applying it
                    ' is what stops the loop at a group boundary.
                    If .StepNr <> LastStepNr Then
                        ValidCount += 1
                        LastStepNr = .StepNr
                        If ValidCount > steps Then
                            RealStepNr = .StepNr - 1
                            Exit For
                        End If

                        ' Loss, winner, regime, text and attack data are reset at each group, so
                        ' afterwards they describe only the last group applied. The hot hex is
                        ' reset only at the start of the call, so it can come from an earlier
                        ' group in the same call.
                        game.EditObj.HisLossCounter = -1
                        game.EditObj.HisRegimeWon = -1
                        game.EditObj.HisLossDefReg = -1
                        game.EditObj.HisLossAttReg = -1
                        game.EditObj.HisInfoString = ""
                        game.EditObj.HisAttackType = -1
                    ElseIf ValidCount > steps Then
                        RealStepNr = .StepNr - 1
                        Exit For
                    End If
                    lastregime = .Regime

                    ' The record's recorded values overwrite its hex in all five layers.
                    game.EditObj.HisForce(.Map).Value(.X, .Y) = .Force
                    game.EditObj.HisSFType(.Map).Value(.X, .Y) = .SFType
                    game.EditObj.HisOwner(.Map).Value(.X, .Y) = .Ownership
                    game.EditObj.HisHis(.Map).Value(.X, .Y) = .His
                    game.EditObj.HisDepth(.Map).Value(.X, .Y) = .Depth
                    ' The changed hex and each of its six neighbours that lies on the map are
                    ' highlighted.
                    game.EditObj.TempCoordList.AddCoord(.X, .Y, .Map)

                    For n = 1 To 6
                        neigh = game.HandyFunctionsObj.HexNeighbour(.X, .Y, .Map, n)
                        If neigh.onmap Then
                            game.EditObj.TempCoordList.AddCoord(neigh.x, neigh.y, neigh.map)
                        End If
                    Next
                    game.SelectX = .X
                    game.SelectY = .Y

                    ' Crossing to another map resets the view corner. mapnew then makes the
                    ' highlight list be dropped after the loop, because its coordinates belong to
                    ' the old map.
                    If game.EditObj.MapSelected <> .Map Then
                        game.EditObj.MapSelected = .Map
                        game.CornerX = 0
                        game.CornerY = 0
                        mapnew = 1
                    End If
                    ' The last non-empty InfoString within the applied groups wins.
                    If Len(.InfoString) > 0 Then
                        game.EditObj.HisInfoString = .InfoString
                    End If
                    ' An AttackOtherType above -1 marks a battle record. Its hex becomes the hot
                    ' hex, and the six attack directions are copied for the map display.
                    ' HisAttackType is the value the Next Battle button waits for.
                    If .AttackOtherType > -1 Then
                        game.EditObj.HisHotX = .X
                        game.EditObj.HisHotY = .Y
                        game.EditObj.HisHotMap = .Map
                        game.EditObj.HisNeighbour = New Neighbours
                        For b = 0 To 5
                            game.EditObj.HisNeighbour.data(b) = .AttackDirection(b)
                        Next
                        game.EditObj.HisAttackType = .AttackOtherType
                    End If
                    ' The loss arrays are resized to LossCounter+1 entries and filled from the
                    ' record. Each entry's LossAttacker flag later places it in the attacker or
                    ' defender table.
                    If .LossCounter > -1 Then

                        ReDim game.EditObj.HisLossAttacker(.LossCounter)
                        ReDim game.EditObj.HisLossDEAD(.LossCounter)
                        ReDim game.EditObj.HisLossOK(.LossCounter)
                        ReDim game.EditObj.HisLossSFType(.LossCounter)
                        game.EditObj.HisLossCounter = .LossCounter
                        For b = 0 To .LossCounter
                            game.EditObj.HisLossAttacker(b) = .LossAttacker(b)
                            game.EditObj.HisLossDEAD(b) = .LossDEAD(b)
                            game.EditObj.HisLossOK(b) = .LossOK(b)
                            game.EditObj.HisLossSFType(b) = .LossSFType(b)
                        Next
                        game.EditObj.HisRegimeWon = .LossRegimeWin
                        game.EditObj.HisLossAttReg = .LossAttReg
                        game.EditObj.HisLossDefReg = .LossDefReg
                    End If
                End If
            End With
        Next
        ' A battle hex takes over the selection from the last record applied, so the view centres
        ' on the fight.
        If game.EditObj.HisHotX > -1 And game.EditObj.HisHotY > -1 Then
            game.SelectX = game.EditObj.HisHotX
            game.SelectY = game.EditObj.HisHotY
            game.EditObj.MapSelected = game.EditObj.HisHotMap
        End If
        Dim w, h As Integer

        ' Estimates how many hexes fit on screen, at 53 pixels per column and 48 per row below a
        ' 200 pixel band. For example, a 1280x1024 screen gives 1280/53 ≈ 24 columns and 824/48 ≈
        ' 17 rows, rounded on assignment.
        w = game.ScreenWidth / 53
        h = (game.ScreenHeight - 200) / 48
        Dim resetmap As Integer
        resetmap = 0
        ' The view is recentred when the selection lies within 1 hex of the left or top edge, or
        ' within 2 hexes of the right or bottom edge. For example, with CornerX 10 and w 24, this
        ' happens when SelectX ≤ 11 or ≥ 32.
        If game.SelectX <= game.CornerX + 1 Then resetmap = 1
        If game.SelectY <= game.CornerY + 1 Then resetmap = 1
        If game.SelectX >= game.CornerX + w - 2 Then resetmap = 1
        If game.SelectY >= game.CornerY + h - 2 Then resetmap = 1

        If mapnew = 1 Then
            game.EditObj.TempCoordList = New CoordList
        End If
        If resetmap = 1 Then
            game.EditObj.TempCoordList = New CoordList

            ' The target corner puts the selection in the middle. For example, SelectX 40 with w
            ' 24 gives 28.
            w = game.SelectX - w / 2
            h = game.SelectY - h / 2

            If 0 > w Then
                w = 0
            End If
            If 0 > h Then
                h = 0
            End If


            ' The corner only moves when the target is more than 3 hexes away, which avoids small
            ' jitters between steps. A target of 0 is always taken, just below.
            If Math.Abs(game.CornerX - w) > 3 Then
                game.CornerX = w
            End If

            If Math.Abs(game.CornerY - h) > 3 Then
                game.CornerY = h
            End If

            If w = 0 And game.CornerX > 0 Then
                game.CornerX = 0
            End If

            If h = 0 And game.CornerY > 0 Then
                game.CornerY = 0
            End If

            ' Height reserved for screen furniture, 100 more when Round is 0. It is used only to
            ' clamp the view to the map's bottom edge.
            Dim boxtotat As Integer
            boxtotat = 265
            If game.Data.Round = 0 Then
                boxtotat += 100
            End If

            Dim tWidth, tHeight, maxCornerX, maxCornerY As Integer

            tWidth = (game.ScreenWidth - 0) / 53
            tHeight = (game.ScreenHeight - boxtotat) / 48

            ' If the visible area would run past the map's right or bottom edge, the corner is
            ' pulled back. For example, MapWidth 50, CornerX 30 and tWidth 24 give maxCornerX 20 <
            ' 24, so CornerX becomes 50-24+2 = 28.
            maxCornerX = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - game.CornerX
            maxCornerY = game.Data.MapObj(game.EditObj.MapSelected).MapHeight - game.CornerY
            If tWidth > maxCornerX Then
                game.CornerX = game.Data.MapObj(game.EditObj.MapSelected).MapWidth - tWidth + 2
            End If
            If tHeight > maxCornerY Then
                game.CornerY = game.Data.MapObj(game.EditObj.MapSelected).MapHeight - tHeight + 1
            End If
            ' Maps smaller than the screen would give a negative corner, so it is clamped to 0.
            If game.CornerX < 0 Then
                game.CornerX = 0
            End If
            If game.CornerY < 0 Then
                game.CornerY = 0
            End If
        End If
    End Sub

    Public Overrides Sub DoRefresh()
        dostuff()
    End Sub

    ''' <summary>
    ''' Rebuilds only the slider and the exit button, using positions that differ from dostuff's.
    ''' The exit button goes at gapx+5 instead of 3,3, and the slider is 340 wide instead of 365.
    ''' </summary>
    Public Sub dostuffonlyslider()
        Dim gapx, gapy As Integer
        writing = True
        ' gapx centres a 1024 pixel wide layout and becomes negative on narrower screens.
        gapx = (game.ScreenWidth - 1024) / 2
        gapy = 5
        If Slider1Id > 0 Then
            RemoveSubPart(Slider1Id)
        End If


        If ExitId > 0 Then
            RemoveSubPart(ExitId)
        End If

        If StartStep > -1 Then
            ' The slider runs from 0 to EndStep at Curstep. Using the larger of Curstep and
            ' EndStep in the label means its total never reads below the current step.
            Slider1Id = AddSubPart(New NumberSliderSubPartClass2(game, "Step", " of " & Str(Math.Max(Curstep, EndStep)), 340, 0, EndStep, Curstep, False, 1, OwnBitmap, gapx + 5, gapy + 50), gapx + 5, gapy + 50, 340, 40, 0)
        End If

        ' While watching live, the exit button is hidden as long as the AI thread is still
        ' running.
        If HumanPlayer = -1 Or game.AIThreadRunning = False Then
            ExitId = AddSubPart(New LorvezaButtonPartClass(game.BACKBUTTON, 0, "", OwnBitmap, gapx + 5, gapy + 10), gapx + 5, gapy + 10, 35, 35, 1)
        End If
        writing = False
    End Sub

    ''' <summary>
    ''' Removes every part this window may have added, clears the background and adds the parts
    ''' again to match the current replay state. It runs after every change of step, map or mode.
    ''' </summary>
    Public Sub dostuff()
        Dim gapx, gapy As Integer
        writing = True
        If Info1Id > 0 Then
            RemoveSubPart(Info1Id)
        End If
        If info2id > 0 Then
            RemoveSubPart(info2id)
        End If
        If info3id > 0 Then
            RemoveSubPart(info3id)
        End If
        If info4id > 0 Then
            RemoveSubPart(info4id)
        End If
        If info5id > 0 Then
            RemoveSubPart(info5id)
        End If
        If info6id > 0 Then
            RemoveSubPart(info6id)
        End If
        If SpecialId > 0 Then
            RemoveSubPart(SpecialId)
        End If
        If SpecialTextId > 0 Then
            RemoveSubPart(SpecialTextId)
        End If

        If Slider1Id > 0 Then
            RemoveSubPart(Slider1Id)
        End If

        If ExitId > 0 Then
            RemoveSubPart(ExitId)
        End If


        If ViewAntiCapId > 0 Then
            RemoveSubPart(ViewAntiCapId)
        End If
        If ViewAntiCapTextId > 0 Then
            RemoveSubPart(ViewAntiCapTextId)
        End If
        If ViewHistoryId > 0 Then
            RemoveSubPart(ViewHistoryId)
        End If
        If ViewHistoryTextId > 0 Then
            RemoveSubPart(ViewHistoryTextId)
        End If

        If ViewAntiCap2Id > 0 Then
            RemoveSubPart(ViewAntiCap2Id)
        End If
        If ViewAntiCapText2Id > 0 Then
            RemoveSubPart(ViewAntiCapText2Id)
        End If

        If ViewAntiCap3Id > 0 Then
            RemoveSubPart(ViewAntiCap3Id)
        End If
        If ViewAntiCapText3Id > 0 Then
            RemoveSubPart(ViewAntiCapText3Id)
        End If

        If OptionsListId > 0 Then
            RemoveSubPart(OptionsListId)
        End If
        If OptionsList2Id > 0 Then
            RemoveSubPart(OptionsList2Id)
        End If

        If ViewSupplyId > 0 Then
            RemoveSubPart(ViewSupplyId)
        End If
        If ViewSupplyTextId > 0 Then
            RemoveSubPart(ViewSupplyTextId)
        End If
        If MiniMapId > 0 Then
            RemoveSubPart(MiniMapId)
        End If
        If AutoPlayID > 0 Then
            RemoveSubPart(AutoPlayID)
        End If
        If SkipId > 0 Then
            RemoveSubPart(SkipId)
        End If
        If mapid > 0 Then
            RemoveSubPart(mapid)
        End If

        ' Clears the 250 pixel high strip. The header bands and outline drawn below go onto the
        ' new background.
        NewBackGroundAndClearAll(game.ScreenWidth, 250)
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        gapx = (game.ScreenWidth - 1024) / 2
        gapy = 5
        ' Header: a 40 pixel band, a 10 pixel band below it and a 1 pixel line at y=50.
        DrawBlock(g, 0, 0, game.ScreenWidth, 40, game.VicColor5.R, game.VicColor5.G, game.VicColor5.B, game.VicColor5.A)
        DrawBlock(g, 0, 40, game.ScreenWidth, 10, game.VicColor4.R, game.VicColor4.G, game.VicColor4.B, game.VicColor4.A)
        drawLine(g, 0, 50, game.ScreenWidth, 50, game.VicColor3.R, game.VicColor3.G, game.VicColor3.B, game.VicColor3.A, 1)


        ' HumanPlayer is pushed again on each rebuild so the minimap and map view use the watching
        ' regime.
        game.EditObj.HumanPlayer = HumanPlayer


        ' A 200x130 minimap, with a 1 pixel frame drawn just outside it.
        MiniMapId = AddSubPart(New MiniMapPartClass(game, True, 200, 130, False, False, -1, -1, 0, HumanPlayer, False, -1, False, False), gapx + 5, gapy + 102, 200, 130, 0)
        DrawRectangle(g, gapx + 4, gapy + 101, 201, 131, TGame.VicColor3.R, TGame.VicColor3.G, TGame.VicColor3.B, TGame.VicColor3.A, 1)


        Dim w, mapselcounter, mapshowcounter, a, SF, startx, endx As Integer
        Dim n, s, c As String

        ' The map list is only built when there is more than one map.
        If game.Data.MapCounter > 0 Then
            'Map
            mapselcounter = -1
            mapshowcounter = -1
            MapListObj = New ListClass


            ' A map is listed when Round is 0, when the map can be seen, or when the shroud is
            ' off. mapselcounter is the selected map's position in the shown list, or -1 if that
            ' map is hidden.
            For Map As Integer = 0 To game.Data.MapCounter
                w = 0
                If game.Data.Round = 0 Then
                    w = 1

                ElseIf game.Data.MapObj(Map).CanSee = True Then
                    w = 1

                End If
                If game.Data.ShrowdOn = False Then w = 1


                If w = 1 Then
                    mapshowcounter += 1
                    n = game.Data.MapObj(Map).Name
                    MapListObj.add(n, Map)
                    If game.EditObj.MapSelected = Map Then
                        mapselcounter = mapshowcounter
                    End If
                End If
            Next

            mapid = AddSubPart(New ListSubPartClass(MapListObj, 6, 180, mapselcounter, game, False, "Maps", True, True, 0, False, 50, True, OwnBitmap, 220, 95,,, 16), 220, 95, 120, 12 * 12, 0)
        End If

        If HumanPlayer = -1 Or game.AIThreadRunning = False Then
            ExitId = AddSubPart(New LorvezaButtonPartClass(game.BACKBUTTON, 0, "", OwnBitmap, 3, 3), 3, 3, 35, 35, 1)
        End If

        ' Caption priority: while the AI runs it names the regime whose turn it is. After the AI
        ' is done but AIMoving is still set, it reports the turn finished. Otherwise it shows the
        ' plain title.
        If game.AIRunning = True Or game.AIThreadRunning = True Then
            info2id = AddSubPart(New ATTextPartClass("AI " & game.Data.RegimeObj(game.Data.Turn).Name & " is thinking and moving", game.VicFont1, 350, 27, True, -1, "", False, True, -1, False), gapx + 350, 6, 325, 27, 0)
        ElseIf game.AIRunning = False And game.AIThreadRunning = False And game.EditObj.AIMoving = True Then
            info2id = AddSubPart(New ATTextPartClass("AI has finished its turn", game.VicFont1, 350, 27, True, -1, "", False, True, -1, False), gapx + 350, 6, 325, 27, 0)
        Else
            info2id = AddSubPart(New ATTextPartClass("History Screen", game.VicFont1, 350, 27, True, -1, "", False, False, -1, False), gapx + 350, 6, 325, 27, 0)
        End If




        If StartStep > -1 Then
            Slider1Id = AddSubPart(New NumberSliderSubPartClass2(game, "Step", " of " & Str(Math.Max(Curstep, EndStep)), 365, 0, EndStep, Curstep, False, 1, OwnBitmap, gapx + 5, gapy + 50), gapx + 5, gapy + 50, 365, 40, 0)
        End If

        ' The hint only shows at step 0. It uses the same area as the battle and info texts.
        If Curstep = 0 Then
            info3id = AddSubPart(New ATTextPartClass("Viewing History, Use Slider to view", game.VicFont2, 600, 192, True, -1, "", True, False, -1, False), gapx + 400, gapy + 49, 600, 192, 0)
        End If

        ' The Play, Back, Next Battle and Next Regime buttons stack in one column at gapx+220, 32
        ' pixels apart, from y=100 down.
        Info1Id = AddSubPart(New TextButtonPartClass("Back", 150, "Click to start history again at step 0", OwnBitmap, gapx + 220, gapy + 132, False, False, 30), gapx + 220, gapy + 132, 150, 30, 1)
        SpecialId = AddSubPart(New TextButtonPartClass("Next Battle", 150, "Click to forward to the next step in history where a battle is reported", OwnBitmap, gapx + 220, gapy + 164, False, False, 30), gapx + 220, gapy + 164, 150, 30, 1)
        SkipId = AddSubPart(New TextButtonPartClass("Next Regime", 150, "Click to forward to the next step in history caused by another regime", OwnBitmap, gapx + 220, gapy + 196, False, False, 30), gapx + 220, gapy + 196, 150, 30, 1)


        If AutoPlay = False Then
            AutoPlayID = AddSubPart(New TextButtonPartClass("Play", 150, "Click to start Autoplay [shortkey P]", OwnBitmap, gapx + 220, gapy + 100, False, False, 30), gapx + 220, gapy + 100, 150, 30, 1)
        Else
            AutoPlayID = AddSubPart(New TextButtonPartClass("Stop", 150, "Click to pause Autoplay [shortkey P]", OwnBitmap, gapx + 220, gapy + 100, False, False, 30), gapx + 220, gapy + 100, 150, 30, 1)
        End If



        ' Loss tables are built only when the last applied group reported losses. START is OK+DEAD
        ' and LOSS is DEAD, both multiplied by the type's Ratio when it is above 0. For example,
        ' OK 8, DEAD 2 and Ratio 3 give START 30 and LOSS 6.
        If game.EditObj.HisLossCounter > -1 Then

            ' An exception while building this table skips only the table, and the rest of the
            ' rebuild carries on.
            Try

                OptionsListObj = New ATListClass
                OptionsListObj.add("TYPE", -1, "START", "LOSS")
                For a = 0 To game.EditObj.HisLossCounter
                    ' Entries flagged 1 go to the attacker table and entries flagged 0 to the
                    ' defender table below.
                    If game.EditObj.HisLossAttacker(a) = 1 Then
                        SF = game.EditObj.HisLossSFType(a)
                        startx = game.EditObj.HisLossOK(a) + game.EditObj.HisLossDEAD(a)

                        If game.Data.SFTypeObj(SF).Ratio > 0 Then startx *= game.Data.SFTypeObj(SF).Ratio

                        endx = game.EditObj.HisLossDEAD(a)
                        If game.Data.SFTypeObj(SF).Ratio > 0 Then endx *= game.Data.SFTypeObj(SF).Ratio

                        n = game.Data.SFTypeObj(SF).Name
                        s = Trim(Str(startx))
                        c = Trim(Str(endx))
                        OptionsListObj.add(n, ,
                                           s,
                                           c)
                    End If
                Next
                OptionsListId = AddSubPart(New ATListSubPartClass(OptionsListObj, 7, 290, -1, game, True, "ATTACKER: " & UCase(game.Data.RegimeObj(game.EditObj.HisLossAttReg).Name), True, True, 0, True, 140, True, OwnBitmap, gapx + 400, gapy + 90), gapx + 400, gapy + 90, 290, 160, 0)
            Catch

            End Try

            ' Built the same way as the attacker table, from entries flagged 0. It has its own
            ' Try, so one table failing does not stop the other.
            Try
                OptionsList2Obj = New ATListClass
                OptionsList2Obj.add("TYPE", -1, "START", "LOSS")

                For a = 0 To game.EditObj.HisLossCounter
                    If game.EditObj.HisLossAttacker(a) = 0 Then
                        SF = game.EditObj.HisLossSFType(a)
                        startx = game.EditObj.HisLossOK(a) + game.EditObj.HisLossDEAD(a)
                        endx = game.EditObj.HisLossDEAD(a)
                        If game.Data.SFTypeObj(SF).Ratio > 0 Then startx *= game.Data.SFTypeObj(SF).Ratio
                        If game.Data.SFTypeObj(SF).Ratio > 0 Then endx *= game.Data.SFTypeObj(SF).Ratio

                        n = game.Data.SFTypeObj(SF).Name
                        s = Trim(Str(startx))
                        c = Trim(Str(endx))
                        OptionsList2Obj.add(n, , s, c)
                    End If
                Next

                ' A negative defender regime gets a fixed title instead of a regime name lookup.
                If game.EditObj.HisLossDefReg < 0 Then
                    OptionsList2Id = AddSubPart(New ATListSubPartClass(OptionsList2Obj, 7, 290, -1, game, True, "DEFENDER: NEUTRAL?", True, True, 0, True, 140, True, OwnBitmap, gapx + 710, gapy + 90), gapx + 710, gapy + 90, 290, 160, 0)
                Else
                    OptionsList2Id = AddSubPart(New ATListSubPartClass(OptionsList2Obj, 7, 290, -1, game, True, "DEFENDER: " & UCase(game.Data.RegimeObj(game.EditObj.HisLossDefReg).Name), True, True, 0, True, 140, True, OwnBitmap, gapx + 710, gapy + 90), gapx + 710, gapy + 90, 290, 160, 0)
                End If
            Catch

            End Try


            ' Known attack type codes replace the default caption, and any other code keeps "AN
            ' ATTACK".
            n = "AN ATTACK"
            If game.EditObj.HisAttackType = 2 Then n = "LAND ATTACK"
            If game.EditObj.HisAttackType = 12 Then n = "SEA ATTACK"
            If game.EditObj.HisAttackType = 11 Then n = "LAND ARTILLERY"
            If game.EditObj.HisAttackType = 13 Then n = "SEA ARTILLERY"
            If game.EditObj.HisAttackType = 14 Then n = "AIRSTRIKE"
            If game.EditObj.HisAttackType = 15 Then n = "BOMBING RUN"
            If game.EditObj.HisAttackType = 21 Then n = "AMPHIBIOUS ATTACK"
            If game.EditObj.HisAttackType = 19 Then n = "PARADROP ATTACK"
            If game.EditObj.HisAttackType = 42 Then n = "AIRLIFT"
            If game.EditObj.HisAttackType = 17 Then n = "ANTICAP DOGFIGHT"
            If game.EditObj.HisAttackType = 31 Then n = "ATTACK"
            ' With no recorded winner only the attack type is shown. Otherwise the winner is
            ' compared with the defending regime to choose the result caption.
            If game.EditObj.HisRegimeWon = -1 Then
                info5id = AddSubPart(New ATTextPartClass(n, game.VicFont1, 600, 27, True, -1, "", True, False, -1, False), gapx + 400, gapy + 49, 600, 27, 0)
                If Len(game.EditObj.HisInfoString) > 0 Then
                    info6id = AddSubPart(New ATTextPartClass(game.EditObj.HisInfoString, game.VicFont3, 600, 12, True, -1, "", True, False, -1, False), gapx + 400, gapy + 75, 600, 12, 0)
                End If
            Else
                If game.EditObj.HisRegimeWon = game.EditObj.HisLossDefReg Then
                    s = n & ": DEFENDER STOOD FIRM"
                Else
                    s = n & " ATTACKER WAS VICTORIOUS"
                End If
                info5id = AddSubPart(New ATTextPartClass(s, game.VicFont1, 600, 27, True, -1, "", True, False, -1, False), gapx + 400, gapy + 49, 600, 27, 0)
                If Len(game.EditObj.HisInfoString) > 0 Then
                    info6id = AddSubPart(New ATTextPartClass(game.EditObj.HisInfoString, game.VicFont3, 600, 12, True, -1, "", True, False, -1, False), gapx + 400, gapy + 75, 600, 12, 0)
                End If
            End If
        Else
            ' Without losses, any info text fills the whole right hand area in the large font.
            If Len(game.EditObj.HisInfoString) > 0 Then
                info5id = AddSubPart(New ATTextPartClass(game.EditObj.HisInfoString, game.VicFont1, 600, 192, True, -1, "", True, False, -1, False), gapx + 400, gapy + 49, 600, 192, 0)
            End If
        End If

        ' The Graphics object was only needed for the header drawing, so it is released here.
        If Not IsNothing(g) Then
            g.Dispose()
            g = Nothing
        End If

        writing = False
    End Sub

    ''' <summary>
    ''' Key 80, the P shortcut named in the Play tooltip, toggles autoplay even during an AI turn.
    ''' All other keys are ignored while the regime whose turn it is is AI-controlled.
    ''' </summary>
    Public Overrides Function HandleKeyPress(nr As Integer, Optional fromTimer As Boolean = False) As Global.WindowsApplication1.WindowReturnClass
        Dim ret As New WindowReturnClass

        If nr = 80 Then
            AutoPlay = Not AutoPlay


            ret.SetFlag(True)
            dostuff()
            Return ret
        Else

            If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                Return ret
            End If

            Try
                ' Key 27 (Escape) leaves the window the same way the exit button does outside
                ' watch mode. RuleVar(839) selects which of the two commands is returned.
                If nr = 27 Then
                    game.EditObj.TempCoordList = New CoordList

                    If game.Data.RuleVar(839) = 0 Then
                        ret.AddCommand(3, 3)
                    Else
                        ret.AddCommand(3, 11)
                    End If
                    game.EditObj.OrderType = 0
                    ret.SetFlag(True)
                    Return ret
                End If
            Catch

            End Try
            Return ret
        End If


    End Function

    ''' <summary>
    ''' Runs on each tick: it tidies up a finished AI thread, decides whether to leave watch mode,
    ''' and paces autoplay and timed refreshes.
    ''' </summary>
    Public Overrides Function handleTimer() As Global.WindowsApplication1.WindowReturnClass
        Dim ret As New WindowReturnClass
        Dim doupdate As Boolean

        ' A stopped thread, or one still flagged running after AIRunning went false, has its flags
        ' cleared and is aborted and joined. A thread still at work only sets the redraw flag.
        If IsNothing(game.AIThread) = False Then
            If game.AIThread.ThreadState = System.Threading.ThreadState.Stopped Then
                game.AIThreadRunning = False
                game.AIRunning = False

                game.AIThread.Abort()
                game.AIThread.Join()
            ElseIf game.AIRunning = False And game.AIThreadRunning = True Then
                game.AIThreadRunning = False
                game.AIThread.Abort()
                game.AIThread.Join()
            Else
                ret.SetFlag(True)
            End If
        End If

        ' Finds the next awake regime after the current turn, wrapping past RegimeCounter, and
        ' notes whether it is AI. Once the scan has wrapped twice it stops with aiplayer False,
        ' even if every regime sleeps. For example, with RegimeCounter 3, Turn 2 and regime 3
        ' asleep, it ends on regime 0.
        Dim i As Integer
        i = 1

        Dim temp As Integer
        Dim cyclecount As Integer
        temp = game.Data.Turn
        cyclecount = 0
        Dim aiplayer As Boolean
        aiplayer = False
        Do Until i = 0


            temp += 1
            If temp > game.Data.RegimeCounter Then
                temp = 0
                cyclecount += 1
            End If
            If cyclecount > 1 Then
                i = 0
            End If
            If game.Data.RegimeObj(temp).Sleep = False Then
                aiplayer = game.Data.RegimeObj(temp).AI
                i = 0
            End If
        Loop

        ' Reset on every tick. It keeps a value only when the window is left just below, letting
        ' the constructor resume there.
        game.EditObj.LastHistoryStep = -1
        ' EndStep is refreshed because the AI keeps adding steps to the watched regime's history.
        If HumanPlayer > -1 Then EndStep = game.HandyFunctionsObj.GetRegimeHistoryTotSteps(HumanPlayer)
        ' Watch mode ends once the next awake regime is AI or the replay has caught up. It waits
        ' until the AI is idle, then stores Curstep, closes whichever AI UseAI selects and returns
        ' the command that leaves the window.
        If HumanPlayer > -1 And (aiplayer = True Or Curstep >= EndStep) Then

            If game.AIRunning = False And game.AIThreadRunning = False Then
                game.EditObj.AIMoving = False

                game.EditObj.LastHistoryStep = Curstep
                If game.Data.UseAI = 0 Then
                    game.AIObj.CloseAI()
                End If
                If game.Data.UseAI = 1 Then
                    game.NewAIObj.CloseAI()
                End If
                ret.SetFlag(True)

                ret.AddCommand(3, 4)
                Return ret
            End If


        End If

        ' TimeSpan ticks are 100 ns, and And binds tighter than Or. A step is taken after 0.1 s
        ' when no loss table is showing, and after 2 s in any case, so battle results stay on
        ' screen longer.
        If AutoPlay = True And EndStep > 0 Then
            Dim nowTime As Date
            Dim diffTime As TimeSpan
            nowTime = Now
            diffTime = nowTime.Subtract(showtime)
            If diffTime.Ticks > 1000000 And game.EditObj.HisLossCounter = -1 Or diffTime.Ticks > 20000000 Then
                If HumanPlayer > -1 Then
                    EndStep = game.HandyFunctionsObj.GetRegimeHistoryTotSteps(HumanPlayer)
                End If
                showtime = Now
                ' A step is taken when behind, when EndStep is -1, or when watching, caught up and
                ' the AI is idle. In the last case the step happens before the exit check below.
                If Curstep < EndStep Or EndStep = -1 Or game.EditObj.AIMoving = True And game.AIRunning = False And game.AIThreadRunning = False And Curstep >= EndStep Then
                    ' A rebuild in progress makes this tick do nothing, and the step is retried on
                    ' a later tick.
                    If writing = False Then


                        ' The highlights are cleared first so only this step's hexes are marked.
                        game.EditObj.TempCoordList = New CoordList


                        Forward(1)
                        Curstep += 1
                        ' StartStep is set so the slider appears even if the history was empty
                        ' when the window opened.
                        StartStep = 1


                        ' In a plain view autoplay stops at the last step, but in watch mode it
                        ' keeps going to follow new AI steps.
                        If Curstep = EndStep And HumanPlayer = -1 Then
                            AutoPlay = False
                        End If


                        If HumanPlayer > -1 And (Curstep >= EndStep Or EndStep = -1) Then


                            If game.AIRunning = False And game.AIThreadRunning = False Then
                                game.EditObj.AIMoving = False

                                If game.Data.UseAI = 0 Then
                                    game.AIObj.CloseAI()
                                End If
                                If game.Data.UseAI = 1 Then
                                    game.NewAIObj.CloseAI()
                                End If
                                ret.SetFlag(True)

                                ret.AddCommand(3, 4)
                                Return ret
                            End If
                        End If
                        ' The same command every handler returns after the shown map changes.
                        ret.AddCommand(4, 12)
                        ret.SetFlag(True)

                        dostuff()
                        doupdate = False
                    End If
                Else
                    ' Nothing to play yet while the AI runs, so only the caption and parts are
                    ' refreshed.
                    If game.AIRunning = True Then

                        ret.SetFlag(True)
                        dostuff()
                        doupdate = False
                    End If
                End If

            ElseIf diffTime.Ticks > 2500000 And game.AIRunning = True Then

                ret.SetFlag(True)
                dostuff()
                doupdate = False
            End If
        Else
            Dim nowTime As Date
            Dim diffTime As TimeSpan
            nowTime = Now
            diffTime = nowTime.Subtract(showtime)


            ' Every 0.25 s while the AI runs, EndStep is refreshed and a rebuild is requested.
            ' When the AI is idle the interval is 1 s.
            If diffTime.Ticks > 2500000 And game.AIRunning = True Then
                EndStep = game.HandyFunctionsObj.GetRegimeHistoryTotSteps(HumanPlayer)
                ret.SetFlag(True)
                showtime = Now
                doupdate = True
            ElseIf diffTime.Ticks > 10000000 And game.AIRunning = False And (HumanPlayer = -1 Or game.AIThreadRunning = False) Then
                ret.SetFlag(True)
                showtime = Now
                doupdate = True

            End If

        End If
        lastendstep = EndStep
        ' The rebuild requested above is dropped unless autoplay is on or the AI is running,
        ' though the return flag stays set.
        If AutoPlay = False And game.AIRunning = False And doupdate = True Then
            doupdate = False
        End If
        If doupdate = True Then
            ret.Flag = True
            dostuff()

        End If

        Return ret
    End Function

    ''' <summary>
    ''' Hit tests each part with strict bounds and handles only the first part containing the point,
    ''' dispatching on its id.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ret As New WindowReturnClass
        Dim a As Integer
        If SubPartCounter = -1 Then
            ret.SetFlag(False)
            Return ret
        End If
        For a = 0 To SubPartCounter
            If x > SubPartX(a) And x < SubPartX(a) + SubPartW(a) Then
                If y > SubPartY(a) And y < SubPartY(a) + SubPartH(a) Then
                    Select Case SubPartID(a)

                        Case mapid
                            Dim done As Integer
                            ' The list returns the chosen map index, or -1 when no item was hit.
                            done = SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), 1)
                            ' Switching maps resets the view corner, the selection, the selected
                            ' unit and the highlights, then remakes the minimap bitmap at 200x150.
                            If done > -1 Then
                                detailnr = done
                                game.EditObj.MapSelected = done
                                game.CornerX = 0
                                game.CornerY = 0
                                game.SelectX = 0
                                game.SelectY = 0
                                game.EditObj.UnitSelected = -1
                                game.EditObj.TempCoordList = New CoordList

                                game.CustomBitmapObj.MakeMiniMap(game.EditObj.MiniMap, 200, 150, False, False, True)
                                ret.AddCommand(4, 12)

                                dostuff()
                                ret.SetFlag(True)
                            End If
                            Return ret
                        Case SkipId
                            Dim lastreg As Integer
                            ' At step 0 one step is applied first so lastregime comes from a real
                            ' record.
                            If Curstep = 0 And Curstep < EndStep Then
                                Forward(1)
                                Curstep += 1
                            End If
                            ' Steps forward until a step's regime differs from the one at the
                            ' start, then names the new regime in a message box. It also stops
                            ' when EndStep is reached.
                            If lastregime > -1 Then
                                lastreg = lastregime
                                Dim doit As Integer
                                doit = 1
                                Do Until doit = 0
                                    doit = 0
                                    If Curstep < EndStep Then
                                        Forward(1)
                                        Curstep += 1
                                        doit = 1
                                        Select Case lastregime
                                            Case -1

                                            Case lastreg

                                            Case Else
                                                MsgBox("History from " & game.Data.RegimeObj(lastregime).Name, vbOKOnly, "Decisive Campaigns : Ardennes")
                                                doit = 0

                                        End Select

                                    End If
                                Loop


                                ret.AddCommand(4, 12)
                                dostuff()
                                SubPartFlag(a) = True
                                ret.SetFlag(True)
                            End If

                        ' Moving forward applies only the difference. Moving back must restart
                        ' from the snapshot and replay, because records only apply forward. For
                        ' example, going from step 10 to 4 runs StartSit and then Forward(4). An
                        ' unchanged value does nothing.
                        Case Slider1Id
                            Dim newval As Integer
                            newval = SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), b)
                            If newval > Curstep Then
                                game.EditObj.TempCoordList = New CoordList
                                Forward(newval - Curstep)

                                ret.AddCommand(4, 12)
                                Curstep = newval
                                dostuff()
                            ElseIf newval < Curstep Then
                                StartSit()
                                Forward(newval)
                                game.EditObj.TempCoordList = New CoordList

                                ret.AddCommand(4, 12)
                                Curstep = newval
                                dostuff()
                            End If

                            ret.SetFlag(True)

                        ' Back: restores the start snapshot and sets the slider to 0.
                        Case Info1Id
                            StartSit()
                            game.EditObj.TempCoordList = New CoordList

                            Curstep = 0
                            ret.AddCommand(4, 12)
                            dostuff()
                            ret.SetFlag(True)

                        ' Forward clears HisAttackType on every call, so the loop stops at the
                        ' first step containing a battle record, or at EndStep.
                        Case SpecialId
                            If Curstep < EndStep Then
                                Do
                                    Forward(1)
                                    game.EditObj.TempCoordList = New CoordList
                                    Curstep += 1
                                Loop Until game.EditObj.HisAttackType <> -1 Or Curstep >= EndStep


                            End If
                            ret.AddCommand(4, 12)
                            dostuff()
                            ret.SetFlag(True)

                        Case ExitId
                            ' In watch mode, exit closes the active AI and returns the same leave
                            ' command the timer uses. The plain view leaves the same way Escape
                            ' does.
                            If HumanPlayer > -1 Then
                                If game.Data.UseAI = 0 Then
                                    game.AIObj.CloseAI()
                                End If
                                If game.Data.UseAI = 1 Then
                                    game.NewAIObj.CloseAI()
                                End If
                                ret.SetFlag(True)
                                game.EditObj.AIMoving = False
                                ret.AddCommand(3, 4)
                                game.EditObj.OrderType = 0
                                game.EditObj.TempCoordList = New CoordList
                                Return ret
                            End If
                            game.EditObj.TempCoordList = New CoordList
                            If game.Data.RuleVar(839) = 0 Then
                                ret.AddCommand(3, 3)
                            Else
                                ret.AddCommand(3, 11)
                            End If
                            game.EditObj.OrderType = 0
                            ret.SetFlag(True)

                        Case ViewAntiCapId
                            game.EditObj.OrderType = 27
                            ret.AddCommand(4, 12)
                            dostuff()
                            ret.SetFlag(True)

                        Case ViewAntiCap2Id
                            game.EditObj.OrderType = 28
                            ret.AddCommand(4, 12)
                            dostuff()
                            ret.SetFlag(True)

                        Case ViewAntiCap3Id
                            game.EditObj.OrderType = 29
                            ret.AddCommand(4, 12)
                            dostuff()
                            ret.SetFlag(True)

                        ' Besides changing OrderType, this resets the replay to the start
                        ' snapshot, while Curstep is left as it was.
                        Case ViewSupplyId
                            game.EditObj.OrderType = 38
                            StartSit()
                            ret.AddCommand(4, 12)
                            dostuff()
                            ret.SetFlag(True)

                        Case ViewHistoryId
                            game.EditObj.OrderType = 26
                            ret.AddCommand(4, 12)
                            dostuff()
                            ret.SetFlag(True)


                        ' The click goes to the loss table part, and the part is flagged for
                        ' redraw. The window's own state does not change.
                        Case OptionsListId
                            Dim done As Integer
                            done = SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), 1)

                            SubPartFlag(a) = True
                            ret.SetFlag(True)

                        Case OptionsList2Id

                            Dim done As Integer
                            done = SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), 1)

                            SubPartFlag(a) = True
                            ret.SetFlag(True)

                        ' Turning autoplay on at or past the last step restarts the replay from
                        ' step 0.
                        Case AutoPlayID
                            AutoPlay = Not AutoPlay
                            If AutoPlay = True And Curstep >= EndStep Then
                                StartSit()
                                Curstep = 0
                            End If
                            dostuff()
                            ret.SetFlag(True)

                        ' The click goes to the minimap part, then the window is rebuilt and the
                        ' map-change command is returned.
                        Case MiniMapId
                            SubPartList(a).Click(x - SubPartX(a), y - SubPartY(a), 1)
                            dostuff()
                            ret.AddCommand(4, 12)
                            ret.SetFlag(True)


                    End Select
                    ' A click inside any part ends the handling here, even when its case did
                    ' nothing.
                    Return ret
                End If
            End If
        Next
        ' A click outside every part reports false.
        ret.SetFlag(False)
        Return ret
    End Function

End Class
