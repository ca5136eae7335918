' Prepares the current regime's AI turn and the shared grids its later steps read. InitAI decides
' whether this regime should run at all, then calls a fixed chain of stages (setup, combat matrix,
' area and distance matrices, groups, strategy search, supply, implementation, HQ and transfer
' handling). When FullLog is set it writes a named log after each stage. InitialCalculations must
' run first because it allocates the map-sized arrays and CombatMatrix that later stages fill. The
' supply routines run move predictions, whose output lands in the shared TempValue/TempCameFrom
' slot 0, and copy or min-merge it into grids where 9999 means unreached.
Option Explicit

Partial Public Class NewAIClass

    ''' <summary>
    ''' When True, InitAI calls WriteLog after each stage with a numbered stage name, and the stage
    ''' methods receive it as their tlog flag; InitAI sets it True on every run.
    ''' </summary>
    Public FullLog As Boolean
    ''' <summary>
    ''' Gates the Screenshot calls in the supply matrix routines; InitAI leaves it False on every
    ''' path through its opening lines.
    ''' </summary>
    Public ScreenyLog As Boolean

    ''' <summary>
    ''' Set to 1 after the strategy search and before the best strategy is scored again for the log.
    ''' </summary>
    Public CurrentAreaGroup As Integer

    ''' <summary>
    ''' Each entry's Id encodes its kind, as StrategyLog decodes it: below 99000 the Id is a group
    ''' index with five area steps in Data1..Data5; from 99000 to 198999 it is group+99000 with a
    ''' stance in Data1; from 199000 up it is group+199000 with a target group in Data1, where -1
    ''' means none.
    ''' </summary>
    Public BestStrategy As SimpleList

    ''' <summary>
    ''' Regime whose turn last started a full InitAI run, or -1 once cleared; InitAI uses it to skip
    ''' coalition members after their superior or a sibling has run.
    ''' </summary>
    Public LastRegime As Integer

    ''' <summary>
    ''' Runs the whole preparation pipeline for game.Data.Turn; every exit path sets game.AIRunning
    ''' to False, and the stage order matters because each stage reads arrays built by earlier ones.
    ''' </summary>
    Public Sub InitAI()
        FullLog = True
        ScreenyLog = False
        If Not game.Data.DontShowAIMove = True Then
            ScreenyLog = False
        End If

        ' The progress text and counters on game.EditObj are reset to 0 of 100 before each
        ' labelled stage.
        game.EditObj.TempAIString = "Preparing AI Initialization"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100

        ' LogCounter is reset before the first stage and again after every stage's WriteLog, so
        ' each stage's log count starts from -1.
        LogCounter = -1
        LogCounter2 = -1

        ' The same regime running twice in a row clears the marker and proceeds. A regime whose
        ' UberRegime equals the last runner stops here, and LastRegime is not updated, so e.g.
        ' after regime 2 runs, regimes 5 and 6 with UberRegime 2 both skip.
        If LastRegime = game.Data.Turn Then
            LastRegime = -1
        ElseIf LastRegime > -1 And game.Data.RegimeObj(game.Data.Turn).UberRegime = LastRegime Then
            game.AIRunning = False
            Exit Sub
        End If
        If LastRegime > -1 Then
            ' Also stops when this regime and the last runner share the same non-negative
            ' UberRegime, i.e. a fellow subordinate already ran.
            If game.Data.RegimeObj(game.Data.Turn).UberRegime > -1 And game.Data.RegimeObj(game.Data.Turn).UberRegime = game.Data.RegimeObj(LastRegime).UberRegime Then 'we are in a coalition and our superior has been at the start of the new process
                game.AIRunning = False
                Exit Sub
            End If
        End If
        ' Only reached when the run goes ahead, so the skips above keep comparing against the
        ' regime that actually ran.
        LastRegime = game.Data.Turn

        ' Must come before MakeCombatMatrix and the area steps, since it ReDims CombatMatrix, the
        ' area matrices and the move and enemy grids they write into.
        InitialCalculations(FullLog)
        If FullLog = True Then WriteLog("01_InitialCalculations")
        LogCounter = -1

        MakeCombatMatrix(FullLog)
        If FullLog = True Then WriteLog("02_MakeCombatMatrix")
        LogCounter = -1

        MakeTempMovementTypes(FullLog)
        If FullLog = True Then WriteLog("03_MakeTempMovementTypes")
        LogCounter = -1

        MakeTempCategories(FullLog)
        If FullLog = True Then WriteLog("04_MakeTempCategories")
        LogCounter = -1

        MakeAreaMatrix(FullLog)
        If FullLog = True Then WriteLog("05_MakeAreaMatrix")
        LogCounter = -1

        ResetExtraAreaMemory(FullLog)
        If FullLog = True Then WriteLog("06_ResetExtraAreaMemory")
        LogCounter = -1

        MakeDistanceEnemyToArea(FullLog)
        If FullLog = True Then WriteLog("07_MakeDistanceEnemyToArea")
        LogCounter = -1

        MakeGroups(FullLog)
        If FullLog = True Then WriteLog("08_MakeGroups")
        LogCounter = -1

        ' No groups were formed, so there is nothing to plan; the run ends before event checks and
        ' the strategy search.
        If GroupCounter < 0 Then
            game.AIRunning = False
            Exit Sub
        End If

        game.EventRelatedObj.DoCheckEvents(6)

        MakeCorpsAndAreaAssesment(FullLog)
        If FullLog = True Then WriteLog("09_MakeCorpsAndAreaAssesment")
        LogCounter = -1

        ' The search result is kept in BestStrategy; it is then scored once more and listed by
        ' StrategyLog so the log for stage 10 shows the chosen plan.
        FindBestStrategy(FullLog, False)
        CurrentAreaGroup = 1
        LogCounter = -1

        GetStrategyScore(BestStrategy, True, 1.0F)
        If FullLog = True Then WriteLog("10_FindBestStrategy_04_the_best_strategy_score")
        LogCounter = -1

        StrategyLog()
        If FullLog = True Then WriteLog("10_FindBestStrategy_05_the_best_strategy_moves")
        LogCounter = -1

        game.EditObj.TempAIString = "Make Supply Matrix"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ' Supply is computed before the strategy is implemented, and again further down with
        ' logging off after HQ changes and transfers.
        MakeSupplyMatrix(FullLog, False)
        If FullLog = True Then WriteLog("11_MakeSupplyMatrix")
        LogCounter = -1

        game.EditObj.TempAIString = "Implement Best Strategy"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ImplementBestStrategy(FullLog)
        If FullLog = True Then WriteLog("12_ImplementBestStrategy")
        LogCounter = -1

        game.EditObj.TempAIString = "Re-order Groups"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ReOrderGroups(FullLog)
        If FullLog = True Then WriteLog("13_ReOrderGroups")
        LogCounter = -1

        game.EditObj.TempAIString = "Changing HQs"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        ChangingHQs(FullLog)
        If FullLog = True Then WriteLog("14_ChangingHQs")
        LogCounter = -1

        game.EditObj.TempAIString = "Init Strategic Transfers"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100
        InitStrategicTransfers(FullLog)
        If FullLog = True Then WriteLog("15_InitStrategicTransfers")
        LogCounter = -1

        InitSetAirIntercept(FullLog)
        If FullLog = True Then WriteLog("16_InitSetAirIntercept")
        LogCounter = -1

        MakeSupplyMatrix(False, False)

        Dim k As Integer
        ' Builds a per-unit text of its group name and fallback, defend, attack and follow-up
        ' areas plus stance, for own units assigned to a group.
        For k = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(k).Regime = game.Data.Turn And game.Data.UnitObj(k).AIGroup > -1 Then
                game.Data.UnitObj(k).TempAIString = GroupName(game.Data.UnitObj(k).AIGroup) & vbCrLf & "... Fallback = " & GetAreaName(game.Data.UnitObj(k).AIFallback, True) _
                    & vbCrLf & ", Defend = " & GetAreaName(game.Data.UnitObj(k).AIDefend, True) & vbCrLf & ", Attack= " & GetAreaName(game.Data.UnitObj(k).AIAttack, True) _
                    & vbCrLf & ", Followup = " & GetAreaName(game.Data.UnitObj(k).AIFollowup, True) & vbCrLf & ", Stance = " & Str(game.Data.UnitObj(k).AIAttackStyle)
            End If
        Next k

        ' ReDim bounds are inclusive, so GroupCounter 3 gives slots 0..3; ReDim without Preserve
        ' discards the regime's previous group data before it is refilled from this run.
        Dim Counter As Integer = GroupCounter

        game.Data.RegimeObj(game.Data.Turn).AIGroupCounter = Counter
        ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupType(Counter)
        ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupName(Counter)
        ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupHis(Counter)
        ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupLastAttack(Counter)
        ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupLastDefend(Counter)
        ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupLastFollowUp(Counter)
        ReDim game.Data.RegimeObj(game.Data.Turn).AIGroupLastFallBack(Counter)
        ReDim game.Data.RegimeObj(game.Data.Turn).AICorpsTopGroup(Counter)

        ' Copies this run's per-group results onto the regime object so they are kept there after
        ' InitAI returns.
        For Counter = 0 To GroupCounter
            game.Data.RegimeObj(game.Data.Turn).AIGroupType(Counter) = GroupType(Counter)
            game.Data.RegimeObj(game.Data.Turn).AIGroupName(Counter) = GroupName(Counter)
            game.Data.RegimeObj(game.Data.Turn).AIGroupHis(Counter) = GroupHis(Counter)
            game.Data.RegimeObj(game.Data.Turn).AIGroupLastAttack(Counter) = GroupAttack(Counter)
            game.Data.RegimeObj(game.Data.Turn).AIGroupLastDefend(Counter) = GroupDefend(Counter)
            game.Data.RegimeObj(game.Data.Turn).AIGroupLastFollowUp(Counter) = GroupFollowUp(Counter)
            game.Data.RegimeObj(game.Data.Turn).AIGroupLastFallBack(Counter) = GroupFallBack(Counter)
            game.Data.RegimeObj(game.Data.Turn).AICorpsTopGroup(Counter) = CorpsTopGroup(Counter)

        Next Counter

        game.EditObj.TempAIString = "Preparing AI execution"
        game.EditObj.AIProgressNow = 0
        game.EditObj.AIProgressMax = 100

        ' Final WriteLog with no name, after the per-stage logs.
        WriteLog()

        game.AIRunning = False
    End Sub

    ''' <summary>
    ''' Writes the chosen strategy through AddLog, decoding each Id range as described for
    ''' BestStrategy. For example Id 99003 logs group 3's stance, and Id 199001 with Data1 4 logs
    ''' group 1 with group 4's name; air entries with Data1 -1 are not logged.
    ''' </summary>
    Public Sub StrategyLog()
        AddLog("BEST STRATEGY")
        If IsNothing(BestStrategy) = False Then
            Dim j As Integer
            For j = 0 To BestStrategy.Counter
                If BestStrategy.Id(j) < 99000 Then
                    Dim k As Integer
                    k = BestStrategy.Id(j)
                        AddLog(GroupName(k) & ", STEP1=" & GetAreaName(BestStrategy.Data1(j), True) & ", STEP2=" & GetAreaName(BestStrategy.Data2(j), True) & ", STEP3=" & GetAreaName(BestStrategy.Data3(j), True) & ", STEP4=" & GetAreaName(BestStrategy.Data4(j), True) & ", STEP5=" & GetAreaName(BestStrategy.Data5(j), True))
                ElseIf BestStrategy.Id(j) < 199000 Then
                    Dim k As Integer
                    k = BestStrategy.Id(j) - 99000
                        AddLog(GroupName(k) & ", STANCE=" & Str(BestStrategy.Data1(j)))
                Else
                    Dim k As Integer
                    k = BestStrategy.Id(j) - 199000
                    If BestStrategy.Data1(j) > -1 Then
                            AddLog(GroupName(k) & ", AIRFORCE TOO=" & GroupName(BestStrategy.Data1(j)))
                    End If
                End If
            Next j
        End If
    End Sub
    
    ''' <summary>
    ''' Allocates the working grids, snapshots unit positions and power, and sets the difficulty and
    ''' attack threshold values read by later stages.
    ''' </summary>
    Public Sub InitialCalculations(ByVal tlog As Boolean)
        If tlog = True Then AddLog("INITIALCALCULATIONS()")
        ' A collection is forced just before several large arrays are reallocated.
        GC.Collect()
        ' Map dimensions are inclusive bounds, so these grids have 91 layers of (MapWidth+1) x
        ' (MapHeight+1) cells.
        ReDim EnemyMatrix(90, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim EnemyMatrixCameFrom(90, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ReDim tArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ReDim MoveMatrix(90, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim MoveMatrixCameFrom(90, game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ReDim TempOwner(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim TempCounterOwner(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)


        Dim j As Integer
        ' Every unit's FinalX/FinalY is cleared to -1 and its current position is saved as
        ' OldX/OldY, giving a starting point for this turn's planning.
        For j = 0 To game.Data.UnitCounter
            game.Data.UnitObj(j).FinalX = -1
            game.Data.UnitObj(j).FinalY = -1
            game.Data.UnitObj(j).OldX = game.Data.UnitObj(j).X
            game.Data.UnitObj(j).OldY = game.Data.UnitObj(j).Y
        Next j
        If tlog = True Then AddLog("")


        If tlog = True Then AddLog("SET UNIT VALUES")
        Dim i As Integer
        For i = 0 To game.Data.UnitCounter
            ' Power and combat improvement are only computed for units on the map (X > -1) with
            ' PreDef -1; other units keep whatever TempUnitPower they had.
            If game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).PreDef = -1 Then
                game.Data.UnitObj(i).TempUnitPower = GetUnitPower(i, False, -1, -1, -1, -1, False, 5.0F, False, False, False)
                game.Data.UnitObj(i).TempCombatImprovePercent = game.HandyFunctionsObj.GetCombatImprovePercent(i)
                If tlog = True Then AddLog(Trim(Str(i)) & ": " & game.Data.UnitObj(i).Name & ", TempUnitPower = " & Trim(Str(game.Data.UnitObj(i).TempUnitPower)) & ", CombatImprovePercent = " & Trim(Str(game.Data.UnitObj(i).TempCombatImprovePercent)))
            End If
        Next i


        ReDim AreaMatrixNarrow(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim AreaMatrixWide(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ReDim CombatMatrix(game.Data.SFTypeCounter, game.Data.SFTypeCounter)

        ' Search effort grows with the regime's ProdBonus: 250 and up gives 6800 strategy and 500
        ' tactical moves, 100 to 249 gives 4000 and 350, below 100 gives 2000 and 200.
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 250 Then
            DIFFICULTY_LEVEL_STRATEGY_MOVES = 6800
            DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE = 500
        ElseIf game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then
            DIFFICULTY_LEVEL_STRATEGY_MOVES = 4000
            DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE = 350
        Else
            DIFFICULTY_LEVEL_STRATEGY_MOVES = 2000
            DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE = 200
        End If

        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("SET DIFFICULTY SETTING")
        If tlog = True Then AddLog("Prod Bonus for regime was set to " & Trim(Str(game.Data.RegimeObj(game.Data.Turn).ProdBonus)))
        If tlog = True Then AddLog("Strategy Moves = " & Trim(Str(DIFFICULTY_LEVEL_STRATEGY_MOVES)))
        If tlog = True Then AddLog("Tactical Moves = " & Trim(Str(DIFFICULTY_LEVEL_MOVES_FOR_BEST_MOVE)))
        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("SET ATTACK_MINIMUM_ACTUAL_ATTACK")

        ' RuleVar(358) overrides the default of 62 only when it is positive.
        If game.Data.RuleVar(358) <= 0 Then
            ATTACK_MINIMUM_ACTUAL_ATTACK = 62
        Else
            ATTACK_MINIMUM_ACTUAL_ATTACK = CInt(game.Data.RuleVar(358))
        End If

        If tlog = True Then AddLog("set to: " & Trim(Str(ATTACK_MINIMUM_ACTUAL_ATTACK)))

        ' With RuleVar(813) 0 or 2 the threshold is scaled by the regime's AIConservative factor;
        ' e.g. 62 × 1.2 = 74.4, which CInt rounds to 74.
        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then
            ATTACK_MINIMUM_ACTUAL_ATTACK = CInt(ATTACK_MINIMUM_ACTUAL_ATTACK * game.Data.RegimeObj(game.Data.Turn).AIConservative)
            If tlog = True Then AddLog("after modification with AIConservative setting: " & Trim(Str(ATTACK_MINIMUM_ACTUAL_ATTACK)))
        End If

    End Sub

    ''' <summary>
    ''' Fills two cost grids outward from OpGroup's HQ unit, a real one and a prognosis one, each
    ''' with a matching came-from grid.
    ''' </summary>
    Public Sub MakeOpHQSupplyMatrix(ByVal tlog As Boolean)
        ReDim SupplyMatrixOpHQPrognosis(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixOpHQReal(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ReDim SupplyMatrixOpHQPrognosisCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixOpHQRealCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        Dim p As Integer
        p = GetGroupHQ(OpGroup)
        If p > -1 Then
            If tlog = True Then AddLog("MakeOPHQSupplyMatrix for " & game.Data.UnitObj(p).Name)
        Else
            If tlog = True Then AddLog("MakeOPHQSupplyMatrix. But not HQ unit found.")
        End If
        If tlog = True Then AddLog("")

        Dim X As Integer
        Dim Y As Integer

        ' Cells start at 9999, so if no HQ is found the grids are returned as all 9999.
        For X = 0 To game.Data.MapObj(0).MapWidth
            For Y = 0 To game.Data.MapObj(0).MapHeight
                SupplyMatrixOpHQReal(X, Y) = 9999
                SupplyMatrixOpHQPrognosis(X, Y) = 9999
            Next Y
        Next X

        If p < 0 Then Exit Sub

        'REAL
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(p).X, game.Data.UnitObj(p).Y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)

        For X = 0 To game.Data.MapObj(0).MapWidth
            For Y = 0 To game.Data.MapObj(0).MapHeight
                ' Results are copied out of TempValue(0) and TempCameFrom(0) right away because
                ' the prognosis prediction below writes its results to the same slot.
                SupplyMatrixOpHQReal(X, Y) = game.EditObj.TempValue(0).Value(X, Y)
                SupplyMatrixOpHQRealCameFrom(X, Y) = game.EditObj.TempCameFrom(0).Value(X, Y)
            Next Y
        Next X

        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made of SupplyMatrixOPHQReal")
            Screenshot(1, "SUPPLYMATRIXOPHQREAL_" & GroupName(OpGroup), SupplyMatrixOpHQReal)
        End If

        'PROGNOSIS
       game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.UnitObj(p).X, game.Data.UnitObj(p).Y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)

        For X = 0 To game.Data.MapObj(0).MapWidth
            For Y = 0 To game.Data.MapObj(0).MapHeight
                SupplyMatrixOpHQPrognosis(X, Y) = game.EditObj.TempValue(0).Value(X, Y)
                SupplyMatrixOpHQPrognosisCameFrom(X, Y) = game.EditObj.TempCameFrom(0).Value(X, Y)
            Next Y
        Next X
        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made of SupplyMatrixOPHQPrognosis")
            Screenshot(1, "SUPPLYMATRIXOPHQPROGNOSIS_" & GroupName(OpGroup), SupplyMatrixOpHQPrognosis)
        End If
    End Sub

    ''' <summary>
    ''' Builds the lowest cost grid over every other regime's supply sources, again as real and
    ''' prognosis versions with came-from grids.
    ''' </summary>
    Public Sub MakeEnemySupplyMatrix(ByVal tlog As Boolean)
        Dim x As Integer
        Dim y As Integer
        Dim CurSlot As Integer
        Dim z As Integer
        Dim CurRegime As Integer
        Dim CurArea As Integer
        Dim MovementType As Integer = game.Data.RuleVar(99)

        ' A positive RuleVar(890) replaces the default movement type from RuleVar(99) for these
        ' predictions.
        If game.Data.RuleVar(890) > 0 Then
            MovementType = game.Data.RuleVar(890)
        End If

        ReDim SupplyMatrixEnemyPrognosis(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixEnemyReal(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ReDim SupplyMatrixEnemyPrognosisCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim SupplyMatrixEnemyRealCameFrom(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        If tlog = True Then AddLog("MakeEnemySupplyMatrix")
        If tlog = True Then AddLog("")

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                SupplyMatrixEnemyReal(x, y) = 9999
                SupplyMatrixEnemyPrognosis(x, y) = 9999
            Next y
        Next x

        ' The current regime is skipped; every other regime contributes its sources to the same
        ' shared grids.
        For z = 0 To game.Data.RegimeCounter
            CurRegime = GetRegime(z)
            If CurRegime <> GetGameDataTurn() Then
                ' With RuleVar(335) positive, sources come from four blocks of four RegimeSlot
                ' values starting at that index: offset 0 is x, 1 is y, and offset 3 must be
                ' positive for the block to be used. E.g. base 10, slot 2 reads x at 18, y at 19,
                ' the flag at 21.
                If game.Data.RuleVar(335) > 0 Then
                    For CurSlot = 0 To 3
                        If game.Data.RegimeObj(CurRegime).RegimeSlot(game.Data.RuleVar(335) + 3 + CurSlot * 4) > 0 Then

                            game.HandyFunctionsObj.MakeMovePrediction2(CurRegime, MovementType, 99, game.Data.RuleVar(3), game.Data.RegimeObj(z).RegimeSlot(game.Data.RuleVar(335) + 0 + CurSlot * 4), game.Data.RegimeObj(z).RegimeSlot(game.Data.RuleVar(335) + 1 + CurSlot * 4), 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)

                            For x = 0 To game.Data.MapObj(0).MapWidth
                                For y = 0 To game.Data.MapObj(0).MapHeight
                                    ' Min-merge: a cell keeps the lowest cost seen from any
                                    ' source, and its came-from is taken from the same prediction,
                                    ' so the two grids stay consistent.
                                    If SupplyMatrixEnemyReal(x, y) > game.EditObj.TempValue(0).Value(x, y) Then
                                        SupplyMatrixEnemyReal(x, y) = game.EditObj.TempValue(0).Value(x, y)
                                        SupplyMatrixEnemyRealCameFrom(x, y) = game.EditObj.TempCameFrom(0).Value(x, y)
                                    End If
                                Next y
                            Next x

                            game.HandyFunctionsObj.MakeMovePrediction2(CurRegime, MovementType, 99, game.Data.RuleVar(3), game.Data.RegimeObj(z).RegimeSlot(game.Data.RuleVar(335) + 0 + CurSlot * 4), game.Data.RegimeObj(z).RegimeSlot(game.Data.RuleVar(335) + 1 + CurSlot * 4), 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
                            For x = 0 To game.Data.MapObj(0).MapWidth
                                For y = 0 To game.Data.MapObj(0).MapHeight
                                    If SupplyMatrixEnemyPrognosis(x, y) > game.EditObj.TempValue(0).Value(x, y) Then
                                        SupplyMatrixEnemyPrognosis(x, y) = game.EditObj.TempValue(0).Value(x, y)
                                        SupplyMatrixEnemyPrognosisCameFrom(x, y) = game.EditObj.TempCameFrom(0).Value(x, y)
                                    End If
                                Next y
                            Next x
                        End If
                    Next CurSlot

                Else
                    ' Without slot sources, each area flagged as a supply source for this regime
                    ' is used, starting from its AreaCenter; the loop includes AreaCount itself.
                    For CurArea = 0 To AreaCount
                        If IsAreaSupplySource(CurArea, z) = True Then

                            game.HandyFunctionsObj.MakeMovePrediction2(CurRegime, MovementType, 99, game.Data.RuleVar(3), AreaCenter(CurArea).x, AreaCenter(CurArea).y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)

                            For x = 0 To game.Data.MapObj(0).MapWidth
                                For y = 0 To game.Data.MapObj(0).MapHeight
                                    If SupplyMatrixEnemyReal(x, y) > game.EditObj.TempValue(0).Value(x, y) Then
                                        SupplyMatrixEnemyReal(x, y) = game.EditObj.TempValue(0).Value(x, y)
                                        SupplyMatrixEnemyRealCameFrom(x, y) = game.EditObj.TempCameFrom(0).Value(x, y)
                                    End If
                                Next y
                            Next x

                            ' Second prediction from the same source differs from the first only
                            ' in two boolean flags, giving the prognosis version.
                            game.HandyFunctionsObj.MakeMovePrediction2(CurRegime, MovementType, 99, game.Data.RuleVar(3), AreaCenter(CurArea).x, AreaCenter(CurArea).y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, True, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)

                            For x = 0 To game.Data.MapObj(0).MapWidth
                                For y = 0 To game.Data.MapObj(0).MapHeight
                                    If SupplyMatrixEnemyPrognosis(x, y) > game.EditObj.TempValue(0).Value(x, y) Then
                                        SupplyMatrixEnemyPrognosis(x, y) = game.EditObj.TempValue(0).Value(x, y)
                                        SupplyMatrixEnemyPrognosisCameFrom(x, y) = game.EditObj.TempCameFrom(0).Value(x, y)
                                    End If
                                Next y
                            Next x
                        End If
                    Next CurArea
                End If
            End If
        Next z

        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made of SupplyMatrixEnemyReal")
            Screenshot(1, "SUPPLYMATRIXENEMYREAL_" & GroupName(OpGroup), SupplyMatrixEnemyReal)
        End If
        If ScreenyLog = True Then
            If tlog = True Then AddLog("Screenshot has been made of SupplyMatrixEnemyPrognosis")
            Screenshot(1, "SUPPLYMATRIXENEMYPROGNOSIS_" & GroupName(OpGroup), SupplyMatrixEnemyPrognosis)
        End If

    End Sub

    ''' <summary>
    ''' Scores every subformation type as attacker (x1) against every type as defender (y1) into
    ''' CombatMatrix, where values above 1 favour the attacker.
    ''' </summary>
    Public Sub MakeCombatMatrix(ByVal tlog As Boolean)
        Dim x1 As Integer
        Dim y1 As Integer

        If tlog = True Then AddLog("COMBATMATRIX")
        If tlog = True Then AddLog("")

        For x1 = 0 To game.Data.SFTypeCounter
            If tlog = True Then AddLog("********* " & game.Data.SFTypeObj(x1).Name & " VERSUS: ")
            For y1 = 0 To game.Data.SFTypeCounter

                Dim ap1 As Integer
                ' Attack power is looked up by the opposing type's UnitGroup and multiplied by the
                ' number of attacks; the defender side uses its defensive attack and hit point
                ' tables.
                ap1 = game.Data.SFTypeObj(x1).AttackPower(game.Data.SFTypeObj(y1).UnitGroup)
                ap1 = ap1 * game.Data.SFTypeObj(x1).Attacks

                Dim ap2 As Integer
                ap2 = game.Data.SFTypeObj(y1).AttackPowerDef(game.Data.SFTypeObj(x1).UnitGroup)
                ap2 = ap2 * game.Data.SFTypeObj(y1).Attacks

                Dim hp1 As Integer
                hp1 = game.Data.SFTypeObj(x1).HitPoints(game.Data.SFTypeObj(y1).UnitGroup)

                Dim hp2 As Integer
                hp2 = game.Data.SFTypeObj(y1).HitPointsDef(game.Data.SFTypeObj(x1).UnitGroup)

                Dim pp1 As Integer
                pp1 = game.Data.SFTypeObj(x1).PowerPts

                Dim pp2 As Integer
                pp2 = game.Data.SFTypeObj(y1).PowerPts

                Dim Att_Mod As Single
                Dim Def_Mod As Single

                ' Zero power points are treated as 1 so the ratios below cannot divide by zero.
                If pp2 = 0 Then pp2 = 1
                If pp1 = 0 Then pp1 = 1

                Att_Mod = 1
                Def_Mod = 1

                ' Puts both sides on equal power-point cost: if the attacker costs twice as much,
                ' the defender's damage and hit points are doubled, as if two defenders faced it,
                ' and Def_Mod records that factor.
                If pp1 > pp2 Then
                    ap2 = CInt(ap2 * ((pp1) / (pp2)))
                    hp2 = CInt(hp2 * ((pp1) / (pp2)))
                    Def_Mod *= (pp1) / (pp2)
                ElseIf pp2 > pp1 Then
                    ap1 = CInt(ap1 * ((pp2) / (pp1)))
                    hp1 = CInt(hp1 * ((pp2) / (pp1)))
                    Att_Mod *= (pp2) / (pp1)
                End If

                'now try to take in the effect of having lots of attacks or damages:
                If Att_Mod * game.Data.SFTypeObj(x1).Attacks > Def_Mod * game.Data.SFTypeObj(y1).MaxAttacked Then
                    'enemy unit can only be attacked certain number of times, reduce additional damage
                    ap1 = CInt(ap1 * (Def_Mod * game.Data.SFTypeObj(y1).MaxAttacked / (Att_Mod * game.Data.SFTypeObj(x1).Attacks)))
                End If
                ' Caps each side's damage by how often the other side can be attacked. E.g.
                ' Def_Mod 2 with one defender attack gives 2; against an attacker MaxAttacked of
                ' 1, ap2 is halved.
                If Def_Mod * game.Data.SFTypeObj(y1).Attacks > Att_Mod * game.Data.SFTypeObj(x1).MaxAttacked Then
                    'own unit only can be attacked a certain number of times, reduce enemy damage 
                    ap2 = CInt(ap2 * (Att_Mod * game.Data.SFTypeObj(x1).MaxAttacked / (Def_Mod * game.Data.SFTypeObj(y1).Attacks)))
                End If

                ' d1 and d2 are each side's damage relative to the other's hit points; their ratio
                ' is the score. For example ap1 20, hp2 40, ap2 5, hp1 10 gives 0.5 / 0.5 = 1.
                Dim d1 As Single
                d1 = CSng(ap1 / hp2)
                Dim d2 As Single
                d2 = CSng(ap2 / hp1)
                Dim combatvalue As Single
                ' If the defender does no damage the score is set to 25, which the cap below turns
                ' into about 9.58.
                If d2 > 0 Then
                    combatvalue = CSng(d1 / d2)
                Else
                    combatvalue = 25
                End If
                ' Values above 5 are compressed as 5 + sqrt(v - 4), so 13 becomes 8; values below
                ' 0.2 are raised to 0.2.
                If combatvalue > 5 Then combatvalue = 5 + CSng(Math.Sqrt(combatvalue - 4))
                If combatvalue < 0.2 Then combatvalue = 0.2F

                ' Theater 0 attacking theater 2 is always scored 10, overriding the calculation.
                If game.Data.SFTypeObj(x1).Theater = 0 And game.Data.SFTypeObj(y1).Theater = 2 Then combatvalue = 10

                CombatMatrix(x1, y1) = combatvalue

                ' Only pairs in the same theater, or where the attacker does damage, are logged;
                ' every pair is still stored.
                If game.Data.SFTypeObj(x1).Theater = game.Data.SFTypeObj(y1).Theater Or d1 > 0 Then
                    If tlog = True Then AddLog(game.Data.SFTypeObj(y1).Name & " = " & Str(combatvalue))
                End If
            Next y1
        Next x1
    End Sub

End Class
