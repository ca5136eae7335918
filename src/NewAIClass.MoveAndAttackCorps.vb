' Runs one corps-level AI operation for the operational group OpGroup as repeated move-and-attack
' rounds, with progress text shown to the player. Each round rebuilds the supply, axis,
' target-score, move and enemy matrices. It may add virtual units for a defending group, then
' fills the marker lists, picks and executes a best move and tries attack markers before removing
' the virtual units again. The group HQ must exist at the start of every round, and whether
' another round runs depends on the regime's ProdBonus, the round number and whether that round
' moved or attacked.
Option Strict Off
Option Explicit On

Partial Public Class NewAIClass
    ''' <summary>
    ''' True only in a first round that limits moves to units outside the core defensive area; it is
    ''' cleared at the end of every round and, while set, stops the group-type check from ending the
    ''' loop.
    ''' </summary>
    Public MovingIn As Boolean

    Public Const ROLECARGOSHIP As Integer = 17
    Public Const ROLESEASUPRIORITY As Integer = 18
    Public Const ROLERAIDER As Integer = 19

    ''' <summary>
    ''' Read with Meeting to decide whether virtual units may be added; neither flag is assigned in
    ''' this routine.
    ''' </summary>
    Public Attacker As Boolean
    Public Meeting As Boolean
    ''' <summary>
    ''' Cleared at the start of every round and read at the round end; a True value, together with
    ''' an executed attack, lets another round run.
    ''' </summary>
    Public MadeMove As Boolean
    ''' <summary>
    ''' Holds the chosen move list checked right after FindBestMove; Data1 indexes MoveMatrixUnit
    ''' and Data2 indexes the marker list that matches the unit's TempCategory.
    ''' </summary>
    Public BestMove As SimpleList
    Public Sub MoveAndAttackCorps()
        MoveAndAttackRound = 0
        ' Grows the array so OpGroup is a valid index; Preserve keeps the HQ entries already
        ' stored for other groups.
        If OpGroup > TempGroupHQ.GetUpperBound(0) Then ReDim Preserve TempGroupHQ(OpGroup)
        TempGroupHQ(OpGroup) = GetGroupHQ(OpGroup)
        ' LogCounter is reset to -1 before each logged phase so that each WriteLog dump starts a
        ' fresh log.
        LogCounter = -1
        MakeOpHQSupplyMatrix(FullLog)
        If FullLog Then WriteLog("30_" & GroupName(OpGroup) & "_01_MakeOPHQSupplyMatrix")
        LogCounter = -1
        MakeEnemySupplyMatrix(FullLog)
        If FullLog Then WriteLog("30_" & GroupName(OpGroup) & "_02_MakeOPHQSupplyMatrix")
        LogCounter = -1
        Dim T As Integer
        ' Each pass is one round, and the round counter goes up only after the HQ check.
        Do
            LogCounter = -1
            TempGroupHQ(OpGroup) = GetGroupHQ(OpGroup)
            ' An HQ lost between rounds ends the whole routine, not just the loop.
            If TempGroupHQ(OpGroup) = -1 Then Exit Sub

            MoveAndAttackRound = MoveAndAttackRound + 1
            game.EditObj.AIProgressMax = 4
            game.EditObj.AIProgressNow = 0
            ' The percentage is Now/Max*100, so 0/4 shows 0%, 1/4 shows 25% and 2/4 shows 50%.
            game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100))) & "% completed."
            Dim AttackExecuted As Boolean = False
            MadeMove = False
            If FullLog Then AddLog("")
            If FullLog Then AddLog("Move And Attack Round #" & Str(MoveAndAttackRound))

            ' Rebuilds the supply matrix when its first dimension is smaller than the map width.
            If SupplyMatrix.GetUpperBound(0) < game.Data.MapObj(0).MapWidth Then
                MakeSupplyMatrix(False, False)
            End If
            MakeAdvanceAxisMatrix()
            SetTArea()
            MakeTScoreMatrix()
            game.EditObj.AIProgressMax = 4
            game.EditObj.AIProgressNow = 1
            game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Pre-processing round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100))) & "% completed."
            MovingIn = False
            ' Needs a defend area in 0..AreaCount and an attack area no higher than AreaCount;
            ' otherwise the loop stops and the rest of the round, virtual-unit removal included,
            ' is skipped.
            If game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend > -1 And game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend <= AreaCount And game.Data.UnitObj(TempGroupHQ(OpGroup)).AIAttack <= AreaCount Then
                ' In round 1, with attack style 1 and the defend area's center held by the regime
                ' whose turn it is, only units outside the core area move.
                If MoveAndAttackRound = 1 And game.Data.UnitObj(TempGroupHQ(OpGroup)).AIAttackStyle = 1 And
                        GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend).X, AreaCenter(game.Data.UnitObj(TempGroupHQ(OpGroup)).AIDefend).Y).Regime) = GetGameDataTurn Then

                    'only move units OUTSIDE THE CORE DEFENSIVE AREA. 
                    'Do Not PUT VIRTUAL UNITS IN.
                    If FullLog Then AddLog("ONLY MOVE UNITS OUTSIDE THE CORE DEFENSIVE AREA. DO NOT PUT VIRTUAL UNITS IN.")
                    MakeMoveMatrix(True, False)
                    ' Forcing MadeMove here makes this round count as a move in the continuation
                    ' rules at the round end.
                    MadeMove = True
                    MovingIn = True
                ElseIf game.Data.UnitObj(TempGroupHQ(OpGroup)).AIAttackStyle = 1 Then 'put units IN
                    If FullLog Then AddLog("PUT VIRTUAL UNITS IN.")
                    MakeMoveMatrix(False, True)
                Else
                    If FullLog Then AddLog("NO VIRTUAL UNITS / NO LIMITATIONS")
                    MakeMoveMatrix(False, False)
                End If
            Else
                Exit Do
            End If

            game.EditObj.AIProgressMax = 4
            game.EditObj.AIProgressNow = 2
            game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100))) & "% completed."
            Application.DoEvents()
            MarkerList = New SimpleList
            AirMarkerList = New SimpleList
            ArtMarkerList = New SimpleList
            EngineerMarkerList = New SimpleList
            Dim Counter6 As Integer
            Dim k As Integer
            Dim OpHQ As Integer
            Dim TempPower As Integer
            ' When the first clause holds, the second one reduces to Not (round = 1), so meeting
            ' or non-attacking groups get virtual units only from round 2 on.
            If (Meeting Or Not Attacker) AndAlso Not (MoveAndAttackRound = 1 And (Meeting Or Attacker = False)) Then '33  
                If GetGroupHQ(OpGroup) > -1 Then
                    k = game.Data.UnitObj(GetGroupHQ(OpGroup)).AIDefend
                    ' Applies only to a group with a defend area and no attack area (AIAttack =
                    ' -1).
                    If k > -1 And game.Data.UnitObj(GetGroupHQ(OpGroup)).AIAttack = -1 Then
                        ' Needs a counter step of 3 or more, or a step of at least 1 with no first
                        ' direction.
                        If AreaCounterStep(k) >= 3 Or (AreaCounterStep(k) >= 1 And AreaCounterDirections(k, 1) = 0) Then
                            ' Stays 1 only if every listed direction area with a valid regime has
                            ' its center held by the regime whose turn it is.
                            Dim RegimeCheck As Integer = 1
                            If FullLog Then AddLog("AreaCounterPower: " & Str(AreaCounterPower(k)) & ", AreaCounterStep: " & Str(AreaCounterStep(k)))
                            For Counter6 = 1 To 9
                                If AreaCounterDirections(k, Counter6) > 0 AndAlso AreaCounterRegime(k, Counter6) > -1 Then
                                    If FullLog Then AddLog("Direction " & Str(Counter6) & " = " & GetAreaName(AreaCounterDirections(k, Counter6), True) & ", " & game.Data.RegimeObj(AreaCounterRegime(k, Counter6)).Name)
                                    If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(AreaCounterDirections(k, Counter6)).X, AreaCenter(AreaCounterDirections(k, Counter6)).Y).Regime) <> GetGameDataTurn() Then
                                        RegimeCheck = 0
                                    End If
                                End If
                            Next Counter6
                            ' Virtual units are added only for positive power; removevirtualUnits
                            ' at the round end undoes this each round.
                            TempPower = AreaCounterPower(k)
                            If TempPower > 0 And RegimeCheck = 1 Then
                                AddVirtualUnits(k, TempPower, FullLog)
                            End If
                        End If
                    End If
                End If
            End If

            ' Fills EnemyMatrixUnit, which the loop below reads 1-based up to EnemyMatrixCounter.
            MakeEnemyMoveMatrix() 'check enemy

            game.EditObj.AIProgressMax = 4
            game.EditObj.AIProgressNow = 4
            game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100))) & "% completed."

            Dim TempString As String
            If FullLog Then AddLog("Enemy Move Matrix")
            TempString = "Units: "
            For Counter6 = 1 To EnemyMatrixCounter
                TempString = TempString & game.Data.UnitObj(EnemyMatrixUnit(Counter6)).Name & ", "
                TempPower = TempPower + game.HandyFunctionsObj.GetPowerPtsAbsolute(EnemyMatrixUnit(Counter6), False, True)
            Next Counter6
            If FullLog Then AddLog(TempString)

            ' Called a second time because virtual units may have been added since the first call.
            SetTArea()
            ' The bounds are inclusive, so the matrix has MapWidth+1 by MapHeight+1 cells,
            ' matching the loops below.
            Dim CostMatrix(,) As Integer = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
            For x As Integer = 0 To game.Data.MapObj(0).MapWidth
                For y As Integer = 0 To game.Data.MapObj(0).MapHeight
                    CostMatrix(x, y) = GetTscore(x, y, -1, False, False)
                Next
            Next
            ' Builds the bottleneck data and then fills the four marker lists that were recreated
            ' earlier this round.
            MakeBottleNeckMatrix()
            AddMarkers()

            game.EditObj.AIProgressMax = 4
            game.EditObj.AIProgressNow = 3
            game.EditObj.TempAIString = game.Data.UnitObj(TempGroupHQ(OpGroup)).Name & ". Round " & Str(MoveAndAttackRound) & ". " & Trim(Str(CInt(game.EditObj.AIProgressNow / game.EditObj.AIProgressMax * 100))) & "% completed."
            Application.DoEvents()

            If FullLog Then
                AddLog("Normal Markers")
                ' Marker lists are 0-based up to Counter; a Counter of -1 skips the loop.
                For Counter6 = 0 To MarkerList.Counter
                    AddLog("Marker [[" & Str(Counter6) & ") Type=" & Str(MarkerList.Weight(Counter6)) & "," & Str(MarkerList.Data1(Counter6)) & "," & Str(MarkerList.Data2(Counter6)) & "," & Str(MarkerList.Data3(Counter6)) & "," & Str(MarkerList.Data4(Counter6)) & ", score= " & Str(MarkerList.Data5(Counter6)) & " ]] ...  ")
                    ' The result is discarded; this call runs with its final flag True only while
                    ' full logging is on.
                    GetTscore(MarkerList.Data1(Counter6), MarkerList.Data2(Counter6), -1, False, True)
                    If MarkerList.Data3(Counter6) > -1 Then GetTscore(MarkerList.Data3(Counter6), MarkerList.Data4(Counter6), -1, False, True)
                Next Counter6
                AddLog("Artillery Markers")
                For Counter6 = 0 To ArtMarkerList.Counter
                    AddLog("Marker [[" & Str(Counter6) & ") Type=" & Str(ArtMarkerList.Weight(Counter6)) & "," & Str(ArtMarkerList.Data1(Counter6)) & "," & Str(ArtMarkerList.Data2(Counter6)) & "," & Str(ArtMarkerList.Data3(Counter6)) & "," & Str(ArtMarkerList.Data4(Counter6)) & ", score= " & Str(ArtMarkerList.Data5(Counter6)) & " ]]")
                Next Counter6
                AddLog("Air Markers")
                For Counter6 = 0 To AirMarkerList.Counter
                    AddLog("Marker [[" & Str(Counter6) & ") Type=" & Str(AirMarkerList.Weight(Counter6)) & "," & Str(AirMarkerList.Data1(Counter6)) & "," & Str(AirMarkerList.Data2(Counter6)) & "," & Str(AirMarkerList.Data3(Counter6)) & "," & Str(AirMarkerList.Data4(Counter6)) & ", score= " & Str(AirMarkerList.Data5(Counter6)) & " ]]")
                Next Counter6
                AddLog("Engineer Markers")
                For Counter6 = 0 To EngineerMarkerList.Counter
                    AddLog("Eng Marker [[" & Str(Counter6) & ") Type=" & Str(EngineerMarkerList.Weight(Counter6)) & "," & Str(EngineerMarkerList.Data1(Counter6)) & "," & Str(EngineerMarkerList.Data2(Counter6)) & "," & Str(EngineerMarkerList.Data3(Counter6)) & "," & Str(EngineerMarkerList.Data4(Counter6)) & ", score= " & Str(EngineerMarkerList.Data5(Counter6)) & " ]]")
                Next Counter6
            End If

            If FullLog Then WriteLog("30_" & GroupName(OpGroup) & "_10_Round_" & MoveAndAttackRound.ToString)
            LogCounter = -1

            MakeEnemyPowerDispersed() 'check enemy
            FindBestMove()
            ' Written even when FullLog is off.
            AddLog("BestMove")
            If Not IsNothing(BestMove) Then
                If FullLog Then
                    For Counter6 = 0 To BestMove.Counter
                        OpHQ = BestMove.Data2(Counter6)
                        ' The unit's TempCategory picks the marker list that Data2 points into: 1
                        ' normal, 2 or 5 artillery, 3 air, 4 engineer.
                        If game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(Counter6))).TempCategory = 1 Then
                            AddLog(Str(Counter6) & ") Type=" & Str(BestMove.Weight(Counter6)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(Counter6))).Name & ", Marker [[" & Str(OpHQ) & ") Type=" & Str(MarkerList.Weight(OpHQ)) & "," & Str(MarkerList.Data1(OpHQ)) & "," & Str(MarkerList.Data2(OpHQ)) & "," & Str(MarkerList.Data3(OpHQ)) & "," & Str(MarkerList.Data4(OpHQ)) & ", score= " & Str(MarkerList.Data5(OpHQ)) & " ]] , " & Str(BestMove.Data3(Counter6)) & "," & Str(BestMove.Data4(Counter6)))
                        ElseIf game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(Counter6))).TempCategory = 2 Or game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(Counter6))).TempCategory = 5 Then
                            AddLog(Str(Counter6) & ") Type=" & Str(BestMove.Weight(Counter6)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(Counter6))).Name & ", Marker [[ART" & Str(OpHQ) & ") Type=" & Str(ArtMarkerList.Weight(OpHQ)) & "," & Str(ArtMarkerList.Data1(OpHQ)) & "," & Str(ArtMarkerList.Data2(OpHQ)) & "," & Str(ArtMarkerList.Data3(OpHQ)) & "," & Str(ArtMarkerList.Data4(OpHQ)) & ", score= " & Str(ArtMarkerList.Data5(OpHQ)) & " ]] , " & Str(BestMove.Data3(Counter6)) & "," & Str(BestMove.Data4(Counter6)))
                        ElseIf game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(Counter6))).TempCategory = 3 Then
                            AddLog(Str(Counter6) & ") Type=" & Str(BestMove.Weight(Counter6)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(Counter6))).Name & ", Marker [[AIR" & Str(OpHQ) & ") Type=" & Str(AirMarkerList.Weight(OpHQ)) & "," & Str(AirMarkerList.Data1(OpHQ)) & "," & Str(AirMarkerList.Data2(OpHQ)) & "," & Str(AirMarkerList.Data3(OpHQ)) & "," & Str(AirMarkerList.Data4(OpHQ)) & ", score= " & Str(AirMarkerList.Data5(OpHQ)) & " ]] , " & Str(BestMove.Data3(Counter6)) & "," & Str(BestMove.Data4(Counter6)))
                        ElseIf game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(Counter6))).TempCategory = 4 Then
                            ' A category-4 unit is logged against the normal list when the
                            ' engineer list is empty.
                            If EngineerMarkerList.Counter > -1 Then
                                AddLog(Str(Counter6) & ") Type=" & Str(BestMove.Weight(Counter6)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(Counter6))).Name & ", Marker [[ENG" & Str(OpHQ) & ") Type=" & Str(EngineerMarkerList.Weight(OpHQ)) & "," & Str(EngineerMarkerList.Data1(OpHQ)) & "," & Str(EngineerMarkerList.Data2(OpHQ)) & "," & Str(EngineerMarkerList.Data3(OpHQ)) & "," & Str(EngineerMarkerList.Data4(OpHQ)) & ", score= " & Str(EngineerMarkerList.Data5(OpHQ)) & " ]] , " & Str(BestMove.Data3(Counter6)) & "," & Str(BestMove.Data4(Counter6)))
                            Else
                                AddLog(Str(Counter6) & ") Type=" & Str(BestMove.Weight(Counter6)) & "," & game.Data.UnitObj(MoveMatrixUnit(BestMove.Data1(Counter6))).Name & ", Marker [[" & Str(OpHQ) & ") Type=" & Str(MarkerList.Weight(OpHQ)) & "," & Str(MarkerList.Data1(OpHQ)) & "," & Str(MarkerList.Data2(OpHQ)) & "," & Str(MarkerList.Data3(OpHQ)) & "," & Str(MarkerList.Data4(OpHQ)) & ", score= " & Str(MarkerList.Data5(OpHQ)) & " ]] , " & Str(BestMove.Data3(Counter6)) & "," & Str(BestMove.Data4(Counter6)))
                            End If
                        End If
                    Next Counter6
                End If
                ' The move is scored and then executed, and only after that are attack markers
                ' tried; their result decides AttackExecuted.
                GetMoveScore(BestMove, True, False)
                ExecuteBestMove(BestMove, False)

                AttackExecuted = MaybeeExecuteAttackMarkers()

                If FullLog Then WriteLog("30_" & GroupName(OpGroup) & "_20_Round_" & MoveAndAttackRound.ToString)
                LogCounter = -1
            End If

            ' Runs every round, whether or not virtual units were added.
            removevirtualUnits()
            T = 0
            ' With ProdBonus of 100 or more, a move or attack in rounds 1 to 4 continues, so at
            ' most 5 rounds run; for example, a move in round 4 gives round 5, and in round 5
            ' every branch fails.
            If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 And MoveAndAttackRound <= 4 Then '33 
                If AttackExecuted Or MadeMove Then
                    T = 1
                    'Do not exit. Basically Keep doing this until you either dont move, win or are defending, or only one round occurs
                End If
            ElseIf game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 0 And MoveAndAttackRound <= 1 Then '33 
                If AttackExecuted Or MadeMove Then
                    T = 1
                    'Do not exit. Basically Keep doing this until you either dont move, win or are defending, or only one round occurs
                End If
            Else
                ' With negative ProdBonus, rounds 1 and 2 continue only when an attack was
                ' executed and the corps stance is 3, so at most 3 rounds run.
                If MoveAndAttackRound <= 2 And (AttackExecuted And CorpsStance(OpGroup) = 3) Then
                    T = 1
                End If
            End If
            ' Overrides the rules above for group types 5 and up: with one or no move-matrix unit,
            ' the loop ends unless this round was limited to moving units outside the core area.
            If GroupType(OpGroup) >= 5 And MoveMatrixCounter <= 1 And MovingIn = False Then
                T = 0
            End If
            MovingIn = False
        Loop While T = 1
    End Sub

End Class
