' Runs scripted events, where each event is a numbered list of commands: check, end check,
' execute, set, loop and end loop. DoCheckSpecificEvent walks that list with one index and jumps
' forward or back by counting nested markers. DoCheckEvents collects every event for one check
' mode and runs them in priority order. GetItemValue and GetItemValue2 resolve each operand to a
' string, either a variable or a check function evaluated through DoCheck, and GetComparativeValue
' turns that string into an integer for comparisons. Event state lives in game.Data.TempVar and
' RealTempString, while the fromPhase and functioncall flags decide when the shared log and
' profiling buffers are reset and written.
Partial Public Class EventRelatedClass
    Private game As GameClass
    ''' <summary>
    ''' Read together with fromPhase and functioncall; while it is True, DoCheckSpecificEvent
    ''' neither clears nor writes the profiling lists for a single event.
    ''' </summary>
    Private profileFunctionCall As Boolean

    ''' <summary>
    ''' When True, an event run copies slots 900 to 999 from functiontemp and functiontemps into
    ''' TempVar and RealTempString, and does not write its own log at the end; DoCheckEvents sets it
    ''' to False before running a phase.
    ''' </summary>
    Private functioncall As Boolean
    Private functioncallsetbyenr As Integer
    ''' <summary>
    ''' Only indices 900 to 999 are read here, restored into game.Data.TempVar at the start of an
    ''' event run while functioncall is True.
    ''' </summary>
    Private functiontemp(999) As Integer
    Private functiontemps(999) As String
    ''' <summary>
    ''' Index of the last filled logTxt entry; -1 marks an empty buffer, and the write steps test
    ''' for greater than -1 before calling WriteLog.
    ''' </summary>
    Private logCounter As Integer
    Private logTxt(0) As String
    ''' <summary>
    ''' True only while DoCheckEvents runs its list, so the events it calls keep adding to one
    ''' shared log and profile instead of resetting and writing their own.
    ''' </summary>
    Private fromPhase As Boolean
    Private profileExec As SimpleList
    ''' <summary>
    ''' Keyed by check type plus 10000 times the event number; Weight accumulates elapsed ticks and
    ''' Data1 counts calls.
    ''' </summary>
    Private profileCheck As SimpleList
    ''' <summary>
    ''' Keyed by event number; Weight accumulates elapsed ticks of whole event runs and Data1 counts
    ''' runs.
    ''' </summary>
    Private profileEvent As SimpleList
    Private localRA As New Random
    Private localTempText As String
    Private localTempVariableInt1 As Integer
    Private localTempVariableInt2 As Integer
    Private localTempVariableBoolean1 As Boolean
    Private tempStringListId(0, 0) As Integer
    Private tempStringListSet As Boolean = False
    Private dc4_cardTab_TempSup As MapMatrix2
    Private dc4_cardTab_TempSupCameFrom As MapMatrix2Coordinate
    Public Function Helper_AirEnabled() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Appends one line to the in-memory log, and does nothing at all when game.Data.RuleVar(948)
    ''' is below 1.
    ''' </summary>
    Public Sub AddLog(ByVal s As String)
        If game.Data.RuleVar(948) < 1 Then
            Exit Sub
        End If
        logCounter += 1
        ' After a million entries the index wraps to 0, so later lines overwrite the oldest ones.
        If logCounter > 1000000 Then
            logCounter = 0
        End If
        ' Grows the buffer in steps of about 1000 entries rather than one at a time, so ReDim
        ' Preserve copies the array far less often.
        If logTxt.GetUpperBound(0) < logCounter Then
            ReDim Preserve logTxt(logCounter + 1000)
        End If
        logTxt(logCounter) = s
    End Sub
    ''' <summary>
    ''' Creates all three profiling lists up front, so they exist even when profiling is off and
    ''' Profiling_Clear never replaces them.
    ''' </summary>
    Public Sub New(ByVal tgame As GameClass)
        game = tgame
        profileCheck = New SimpleList
        profileExec = New SimpleList
        profileEvent = New SimpleList
    End Sub
    ''' <summary>
    ''' Replaces the profiling lists with empty ones, but only when RuleVar(445) is at least 1;
    ''' otherwise the existing lists are kept.
    ''' </summary>
    Public Sub Profiling_Clear()
        If game.Data.RuleVar(445) < 1 Then
            Exit Sub
        End If
        profileCheck = New SimpleList
        profileExec = New SimpleList
        profileEvent = New SimpleList
    End Sub
    ''' <summary>
    ''' Runs every unblocked event whose CheckMode equals checkMode, highest weight first after
    ''' ReverseSort, then writes one log and one profile for the whole phase.
    ''' </summary>
    Public Sub DoCheckEvents(ByVal checkMode As Integer)
        ' Mode 4 first resets the intercept fire cache for the current turn when RuleVar(428) is
        ' set, before any event can read it.
        If checkMode = 4 AndAlso game.Data.RuleVar(428) > 0 Then
            game.HandyFunctionsObj.ResetInterceptFireCache(game.Data.Turn)
        End If
        Profiling_Clear()

        ' An EventCounter of -1 means there are no events, so nothing is logged or profiled.
        If game.Data.EventCounter = -1 Then
            Exit Sub
        End If
        ' Resets the shared flags and empties the log before the phase; fromPhase stays True until
        ' the end so nested event runs keep these buffers.
        functioncall = False
        functioncallsetbyenr = -1
        logCounter = -1
        fromPhase = True
        Dim eventlist As New SimpleList
        Dim i As Integer
        For i = 0 To game.Data.EventCounter
            ' RuleVar(815) of 0 accepts every category, any other value accepts only events of
            ' that category, and mode 7 ignores the category filter completely.
            If game.Data.EventObj(i).CheckMode = checkMode AndAlso game.Data.EventObj(i).Blocked = False AndAlso (game.Data.RuleVar(815) = 0 Or game.Data.RuleVar(815) = game.Data.EventObj(i).Category Or checkMode = 7) Then
                ' The event index is stored as Id and its Priority as the weight that ReverseSort
                ' orders by.
                eventlist.Add(i, game.Data.EventObj(i).Priority, 0, 0, 0, 0, 0, True, False)
            End If
        Next i
        If eventlist.Counter > -1 Then
            eventlist.ReverseSort()
            For i = 0 To eventlist.Counter
                DoCheckSpecificEvent(eventlist.Id(i))
            Next i
        End If

        ' Writes the collected lines under a name such as phase4 for check mode 4, then shrinks
        ' the buffer back to one entry.
        If logCounter > -1 Then
            WriteLog("phase" & Trim(Str(checkMode)))
            ReDim logTxt(0)
            logCounter = -1
        End If
        Profiling_Write("CheckMode" & checkMode.ToString)
        fromPhase = False
    End Sub
    Public Sub DoCheckSpecificEvent(ByVal enr As Integer, Optional ByVal tv0 As Integer = 0, Optional ByVal tv1 As Integer = 0, Optional ByVal tv2 As Integer = 0, Optional ByVal tv3 As Integer = 0, Optional ByVal tv9 As Integer = 0, Optional ByVal tv7 As Integer = 0, Optional ByVal tv8 As Integer = 0, Optional ByVal tv10 As Integer = 0, Optional ByVal skipSettingTempVars As Boolean = False)
        If enr = -1 Then
            Exit Sub
        End If
        ' An event with no commands returns before any state is reset.
        If game.Data.EventObj(enr).CommandCounter = -1 Then
            Exit Sub
        End If
        Dim i As Integer
        Dim check1Type As Integer
        Dim check2Type As Integer
        Dim check2Value As Integer
        Dim checktext2 As String
        Dim nestLevel As Integer
        Dim j As Integer
        ' One visit counter per command line; the LOOPER branch reads 0 as first entry, and END
        ' LOOPER clears the counters of lines it jumps back over.
        Dim doLoop(game.Data.EventObj(enr).CommandCounter) As Integer
        Dim tempStartTimer As Long
        Dim profilingModeOnMarker As Boolean = False
        Dim resultBoolean As Boolean

        ' Only a top-level call, one made neither from a phase nor as a function call, starts with
        ' fresh profiling lists.
        If fromPhase = False And functioncall = False And profileFunctionCall = False Then
            Profiling_Clear()
        End If

        If enr = 0 Then
            enr = enr
        End If

        If (game.Data.RuleVar(445) = 1) Then
            tempStartTimer = Date.Now.Ticks
            profilingModeOnMarker = True
        End If
        ' Outside a phase, the log is emptied for this event unless a function call is running and
        ' RuleVar(966) is below 1, in which case lines keep adding to the caller's log.
        If fromPhase = False AndAlso (functioncall = False OrElse game.Data.RuleVar(966) >= 1) Then
            If game.Data.RuleVar(966) < 1 Then functioncall = False
            functioncallsetbyenr = -1
            logCounter = -1
        End If
        If enr = 67 Then    'leaderborder
            enr = enr
        End If
        ' Message and display settings on EditObj are reset for every event, so values left by an
        ' earlier event never carry over.
        game.EditObj.TempHisUnit = -1
        game.EditObj.EventMap = 0
        game.EditObj.MessageStyle = 0
        game.EditObj.MessageNote = ""
        game.EditObj.MessageNote2 = ""
        game.EditObj.MessageName = ""
        game.EditObj.MessageGroup = 0
        game.EditObj.MessageHideFromStart = False
        game.EditObj.MessageHideFromTab = False
        If game.Data.RuleVar(401) = 1 Then
            game.EditObj.MessageHideFromStart = True
        End If
        ' Clears all 1000 temp integers and strings so each event starts from zeros and empty
        ' strings.
        If skipSettingTempVars = False Then
            For i = 0 To 999
                game.Data.TempVar(i) = 0
                game.Data.RealTempString(i) = ""
            Next i
        End If
        ' RemoveReinforce is cleared both before and after the command loop, so entries set by one
        ' event never leak into the next.
        For i = 0 To 99
            game.EditObj.RemoveReinforce(i) = 0
        Next i
        If skipSettingTempVars = False Then
            If tv0 <> 0 Then game.Data.TempVar(0) = tv0
            If tv1 <> 0 Then game.Data.TempVar(1) = tv1
            If tv2 <> 0 Then game.Data.TempVar(4) = tv2
            If tv3 <> 0 Then game.Data.TempVar(5) = tv3
            If tv9 <> 0 Then game.Data.TempVar(9) = tv9
            If tv7 <> 0 Then game.Data.TempVar(7) = tv7
            If tv8 <> 0 Then game.Data.TempVar(8) = tv8
            If tv10 <> 0 Then game.Data.TempVar(10) = tv10
        End If

        AddLog("")
        AddLog("*************")
        AddLog("EventNr: " & enr.ToString & ", name: " & game.Data.EventObj(enr).Name)
        ' The current area position lands in TempVar(2) and TempVar(3), and the map in TempVar(6);
        ' a value of -1 means no area, and the slot stays 0.
        If skipSettingTempVars = False AndAlso game.EditObj.AreaX > -1 And game.EditObj.AreaY > -1 Then  'so the can use the temp0/1/2/3/4
            game.Data.TempVar(2) = game.EditObj.AreaX
            game.Data.TempVar(3) = game.EditObj.AreaY
            If game.EditObj.AreaMap > -1 Then game.Data.TempVar(6) = game.EditObj.AreaMap
        End If
        ' Logs the arguments as given, not the final TempVar contents, except for temp2 and temp3,
        ' which are read back after the area step.
        AddLog("Initial vars: temp0=" & tv0.ToString & ",temp1=" & tv1.ToString & ",temp2=" & game.Data.TempVar(2).ToString & ",temp3=" & game.Data.TempVar(3).ToString & ",temp4=" & tv2.ToString & ",temp5=" & tv3.ToString & ",temp7=" & tv7.ToString & ",temp8=" & tv8.ToString & ",temp9=" & tv9.ToString & ",temp10=" & tv10.ToString)

        'handle functioncall
        If functioncall = True Then
            ' Runs after clearing, so slots 900 to 999 hold the saved function values rather than
            ' zeros.
            For i = 900 To 999
                game.Data.TempVar(i) = functiontemp(i)
                game.Data.RealTempString(i) = functiontemps(i)
            Next i
        End If

        'now start looping through commands
        i = 0
        ' i is the program counter; branches may move it to a matching marker, and the common step
        ' at the bottom then advances it by one.
        Do
            AddLog("line=" & i.ToString)
            If game.Data.EventObj(enr).CommandList(i).type = 1 Then
                'CHECK
                resultBoolean = False
                ' Both operands go through GetComparativeValue, so slash-formatted values compare
                ' as combined integers.
                check1Type = GetComparativeValue(GetItemValue(enr, i, 0))
                ' Operator codes are 1 for >, 2 for <, 3 for =, 4 for >=, 5 for <= and 6 for <>;
                ' any other code leaves the result False, and the block is skipped.
                check2Type = Val(game.Data.EventObj(enr).CommandList(i).Data(1, 1))
                check2Value = GetComparativeValue(GetItemValue(enr, i, 2))
                If check2Type = 1 Then
                    AddLog("CHECK " & check1Type.ToString & ">" & check2Value.ToString)
                    If check1Type > check2Value Then
                        resultBoolean = True
                    End If
                ElseIf check2Type = 2 Then
                    AddLog("CHECK " & check1Type.ToString & "<" & check2Value.ToString)
                    If check1Type < check2Value Then
                        resultBoolean = True
                    End If
                ElseIf check2Type = 3 Then
                    AddLog("CHECK " & check1Type.ToString & "=" & check2Value.ToString)
                    If check1Type = check2Value Then
                        resultBoolean = True
                    End If
                ElseIf check2Type = 4 Then
                    AddLog("CHECK " & check1Type.ToString & ">=" & check2Value.ToString)
                    If check1Type >= check2Value Then
                        resultBoolean = True
                    End If
                ElseIf check2Type = 5 Then
                    AddLog("CHECK " & check1Type.ToString & "<=" & check2Value.ToString)
                    If check1Type <= check2Value Then
                        resultBoolean = True
                    End If
                ElseIf check2Type = 6 Then
                    AddLog("CHECK " & check1Type.ToString & "!=" & check2Value.ToString)
                    If check1Type <> check2Value Then
                        resultBoolean = True
                    End If
                End If


                ' On a failed check, execution jumps to the matching ENDCHECK by counting depth:
                ' each nested CHECK adds 1 and each ENDCHECK subtracts 1.
                If resultBoolean = False Then 'if the checkvalue is false skip to next endcheck
                    If i < game.Data.EventObj(enr).CommandCounter Then
                        j = 0
                        ' Example: with CHECK at i, CHECK at i+1, ENDCHECK at i+2 and ENDCHECK at
                        ' i+3, j goes 1, 0, then -1 at i+3, so i becomes i+3 and the loop step
                        ' resumes after it.
                        For nestLevel = i + 1 To game.Data.EventObj(enr).CommandCounter
                            If game.Data.EventObj(enr).CommandList(nestLevel).type = 1 Then     'increase j with +1 if another check is nested
                                j += 1
                            End If
                            If game.Data.EventObj(enr).CommandList(nestLevel).type = 2 Then     'decrease j with -1 if a done check is passed
                                j -= 1
                            End If
                            If j = -1 Then
                                AddLog("SKIP TO ENDCHECK LINE " & i.ToString)
                                i = nestLevel
                                Exit For
                            End If
                        Next nestLevel
                        ' If no matching ENDCHECK exists, a message box is shown, i stays at the
                        ' check line, and execution continues with the next line inside the block.
                        If j <> -1 Then
                            MsgBox("Faulty Event. No EndCheck found. Event Number = " & Str(enr), MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                        End If
                    Else 'it concerns the last line of checks and no skip is possible
                        MsgBox("Wrong placed Check, no EndCheck. Event Number = " & Str(enr), MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                    End If
                End If
                'end of CHECK
            ElseIf game.Data.EventObj(enr).CommandList(i).type = 2 Then
                'ENDCHECK
                AddLog("ENDCHECK")
                'End ENDCHECK
            ElseIf game.Data.EventObj(enr).CommandList(i).type = 3 Then
                'EXEC
                ExecuteExec(enr, i)
                AddLog("EXECUTE")
                'END EXEC
            ElseIf game.Data.EventObj(enr).CommandList(i).type = 4 Then
                'SET
                With game.Data.EventObj(enr).CommandList(i)
                    ' Data(0,1) selects the target: 1 for a TempVar, 2 for a regime slot chosen by
                    ' Data(0,2) and Data(0,3), 3 for a GameSlot, and 7 for a RealTempString;
                    ' Data(1,1) selects the operation.
                    If CInt(Val(.Data(0, 1))) = 1 Then
                        check2Type = Val(.Data(1, 1))
                        ' Uses Val rather than GetComparativeValue, so a slash-formatted value
                        ' contributes only its leading number.
                        check2Value = Val(GetItemValue(enr, i, 2))
                        If check2Type = 1 Then
                            game.Data.TempVar(Val(.Data(0, 2))) = check2Value
                            AddLog("SET TEMPVAR" & CInt(Val(.Data(0, 2))).ToString & " = " & check2Value.ToString)
                        ElseIf check2Type = 2 Then
                            game.Data.TempVar(Val(.Data(0, 2))) += check2Value
                            AddLog("SET TEMPVAR" & CInt(Val(.Data(0, 2))).ToString & " += " & check2Value.ToString)
                        ElseIf check2Type = 3 Then
                            game.Data.TempVar(Val(.Data(0, 2))) -= check2Value
                            AddLog("SET TEMPVAR" & CInt(Val(.Data(0, 2))).ToString & " -= " & check2Value.ToString)
                        ElseIf check2Type = 4 Then
                            ' A divisor of 0 is replaced with 1, so dividing by zero leaves the
                            ' target unchanged instead of raising an error.
                            If check2Value = 0 Then
                                check2Value = 1
                            End If
                            ' Int rounds toward negative infinity: 7 divided by 2 gives 3, but -7
                            ' divided by 2 gives -4.
                            game.Data.TempVar(Val(.Data(0, 2))) = Int(game.Data.TempVar(Val(.Data(0, 2))) / check2Value)
                            AddLog("SET TEMPVAR" & CInt(Val(.Data(0, 2))).ToString & " /= " & check2Value.ToString)
                        ElseIf check2Type = 5 Then
                            game.Data.TempVar(Val(.Data(0, 2))) = Int(game.Data.TempVar(Val(.Data(0, 2))) * check2Value)
                            AddLog("SET TEMPVAR" & CInt(Val(.Data(0, 2))).ToString & " *= " & check2Value.ToString)
                        End If
                    ElseIf CInt(Val(.Data(0, 1))) = 2 Then
                        check2Type = Val(.Data(1, 1))
                        check2Value = Val(GetItemValue(enr, i, 2))

                        If check2Type = 1 Then
                            game.Data.RegimeObj(Val(.Data(0, 2))).RegimeSlot(Val(.Data(0, 3))) = check2Value
                        ElseIf check2Type = 2 Then
                            game.Data.RegimeObj(Val(.Data(0, 2))).RegimeSlot(Val(.Data(0, 3))) += check2Value
                        ElseIf check2Type = 3 Then
                            game.Data.RegimeObj(Val(.Data(0, 2))).RegimeSlot(Val(.Data(0, 3))) -= check2Value
                        ElseIf check2Type = 4 Then
                            If check2Value = 0 Then
                                check2Value = 1
                            End If
                            game.Data.RegimeObj(Val(.Data(0, 2))).RegimeSlot(Val(.Data(0, 3))) = Int(game.Data.RegimeObj(Val(.Data(0, 2))).RegimeSlot(Val(.Data(0, 3))) / check2Value)
                        ElseIf check2Type = 5 Then
                            game.Data.RegimeObj(Val(.Data(0, 2))).RegimeSlot(Val(.Data(0, 3))) = Int(game.Data.RegimeObj(Val(.Data(0, 2))).RegimeSlot(Val(.Data(0, 3))) * check2Value)
                        End If
                    ElseIf CInt(Val(.Data(0, 1))) = 3 Then
                        check2Type = Val(.Data(1, 1))
                        check2Value = Val(GetItemValue(enr, i, 2))
                        If check2Type = 1 Then
                            game.Data.GameSlot(Val(.Data(0, 2))) = check2Value
                        ElseIf check2Type = 2 Then
                            game.Data.GameSlot(Val(.Data(0, 2))) += check2Value
                        ElseIf check2Type = 3 Then
                            game.Data.GameSlot(Val(.Data(0, 2))) -= check2Value
                        ElseIf check2Type = 4 Then
                            If check2Value = 0 Then
                                check2Value = 1
                            End If
                            game.Data.GameSlot(Val(.Data(0, 2))) = Int(game.Data.GameSlot(Val(.Data(0, 2))) / check2Value)
                        ElseIf check2Type = 5 Then
                            game.Data.GameSlot(Val(.Data(0, 2))) = Int(game.Data.GameSlot(Val(.Data(0, 2))) * check2Value)
                        End If
                    ElseIf CInt(Val(.Data(0, 1))) = 7 Then    'realtempstrings
                        ' String targets support only assignment (1) and appending (2); other
                        ' operation codes change nothing.
                        check2Type = Val(.Data(1, 1))
                        checktext2 = GetItemValue(enr, i, 2)

                        If check2Type = 1 Then
                            game.Data.RealTempString(Val(.Data(0, 2))) = checktext2
                            AddLog("SET REALTEMPSTRING" & CInt(Val(.Data(0, 2))).ToString & " = " & checktext2)
                        ElseIf check2Type = 2 Then
                            game.Data.RealTempString(Val(.Data(0, 2))) &= checktext2
                            AddLog("SET REALTEMPSTRING" & CInt(Val(.Data(0, 2))).ToString & " += " & checktext2)
                        End If
                    End If
                End With
                'End SET
            ElseIf game.Data.EventObj(enr).CommandList(i).type = 5 Then
                'LOOPER
                check1Type = Val(game.Data.EventObj(enr).CommandList(i).Data(0, 0))
                check2Type = Val(GetItemValue(enr, i, 1))
                check2Value = Val(GetItemValue(enr, i, 2))
                ' On first entry with a non-negative end, the counter is set to the start value. A
                ' negative end goes straight to the else branch, which steps once and then always
                ' exits.
                If doLoop(i) = 0 And check2Value >= 0 Then 'first time loop check and value is valid
                    game.Data.TempVar(check1Type) = check2Type
                Else
                    'loop plus or minus depending on wether check2value is larger or smaller then beginvalue (in check2Type variable)
                    If check2Value >= check2Type Then
                        game.Data.TempVar(check1Type) += 1
                    End If
                    If check2Value < check2Type Then
                        game.Data.TempVar(check1Type) -= 1
                    End If
                    If (((check2Value >= check2Type) And (game.Data.TempVar(check1Type) > check2Value)) Or ((check2Value < check2Type) And (game.Data.TempVar(check1Type) < check2Value))) Or (check2Value < 0) Then
                        'end of loop reached (current temp value passed check value
                        If i < game.Data.EventObj(enr).CommandCounter Then
                            j = 0
                            ' Finds the matching END LOOPER by depth, where nested LOOPERs add 1
                            ' and END LOOPERs subtract 1; i lands on it, so the loop step
                            ' continues after it.
                            For nestLevel = i + 1 To game.Data.EventObj(enr).CommandCounter
                                If game.Data.EventObj(enr).CommandList(nestLevel).type = 5 Then     'increase j with +1 if another check is nested
                                    j += 1
                                End If
                                If game.Data.EventObj(enr).CommandList(nestLevel).type = 6 Then     'decrease j with -1 if a done check is passed
                                    j -= 1
                                End If
                                If j = -1 Then
                                    i = nestLevel
                                    Exit For
                                End If
                            Next nestLevel
                            If j <> -1 Then
                                MsgBox("Fawlty Event. No EndCheck found.", MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                            End If
                        Else 'it concerns the last line of checks and no skip is possible
                            MsgBox("Wrong placed LOOPER", MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                        End If
                    End If
                End If
                AddLog("LOOPER " & check2Type.ToString & " to " & check2Value.ToString & " ... current value = " & game.Data.TempVar(check1Type).ToString)
                'END LOOPER
            ElseIf game.Data.EventObj(enr).CommandList(i).type = 6 Then
                'END LOOPER
                AddLog("END LOOPER")
                ' Scans backward for the matching LOOPER and sets i one line before it, so the
                ' loop step re-runs the LOOPER, which then advances the counter.
                If i > 0 Then
                    j = 0
                    For nestLevel = i - 1 To 0 Step -1
                        If game.Data.EventObj(enr).CommandList(nestLevel).type = 6 Then     'increase j with +1 if another check is nested
                            j += 1
                        End If
                        If game.Data.EventObj(enr).CommandList(nestLevel).type = 5 Then     'decrease j with -1 if a done check is passed
                            j -= 1
                        End If
                        If j = -1 Then
                            i = nestLevel - 1
                            Exit For
                        End If
                        ' Lines between END LOOPER and its LOOPER get their visit counters
                        ' cleared, so inner loops start fresh on the next outer pass; the LOOPER's
                        ' own counter is left, marking it as already entered.
                        doLoop(nestLevel) = 0
                    Next nestLevel
                    If j <> -1 Then
                        MsgBox("Fawlty Event. No EndCheck found.", MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                    End If
                Else
                    MsgBox("END LOOP at wrong place", MsgBoxStyle.OkOnly, "Decisive Campaigns : Ardennes")
                End If
                'END END LOOPER
            End If
            If i > -1 Then doLoop(i) = doLoop(i) + 1
            i += 1
            If game.Data.EventCounter = -1 Then      'check added because an event can get deleted from itself
                Exit Do
            End If
        Loop While i <= game.Data.EventObj(enr).CommandCounter
        For i = 0 To 99
            game.EditObj.RemoveReinforce(i) = 0
        Next i
        ' After every event, production prognosis is recalculated once a round has started and
        ' RuleVar(403) is set.
        If game.Data.Round > 0 And game.Data.RuleVar(403) > 0 Then
            game.ProcessingObj.LocationProductionPrognosis()
        End If
        AddLog("*****end enr #" & enr.ToString & " ********")
        ' Only a top-level, non-function call writes its own log, named after the event number;
        ' phase and function runs leave lines for their caller to write.
        If logCounter > -1 And fromPhase = False And functioncall = False Then
            WriteLog("nonPhase_evNr" & enr.ToString)
            ReDim logTxt(0)
            logCounter = -1
        End If
        ' Elapsed ticks and a call count are added to this event's profileEvent entry, or a new
        ' entry is created on its first run.
        If (game.Data.RuleVar(445) = 1) And profilingModeOnMarker = True Then
            profilingModeOnMarker = False
            tempStartTimer = Date.Now.Ticks - tempStartTimer
            i = profileEvent.FindNr(enr, -1, -1, -1, -1, -1)
            If i > -1 Then
                profileEvent.Weight(i) = profileEvent.Weight(i) + CInt(tempStartTimer)
                profileEvent.Data1(i) = profileEvent.Data1(i) + 1
            Else
                profileEvent.Add(enr, CInt(tempStartTimer), 1, 0, 0, 0, 0, True, False)
            End If
            If fromPhase = False And functioncall = False And profileFunctionCall = False Then
                Profiling_Write("SingleEventCall" & enr.ToString)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Turns an operand string into an integer. A value with two slashes, action/direction/number,
    ''' becomes number*1000 + direction*40 + action, and any text after a space in the last part is
    ''' ignored. Any other string goes through Val, so non-numeric text yields 0.
    ''' </summary>
    Public Function GetComparativeValue(ByVal s As String) As Integer
        If InStr(s, "/") > 0 Then
            Dim action As String = Mid(s, 1, InStr(s, "/") - 1)
            s = Mid(s, InStr(s, "/") + 1)
            Dim direction As String = Mid(s, 1, InStr(s, "/") - 1)
            s = Mid(s, InStr(s, "/") + 1)
            Dim wpnr As String = s
            If InStr(wpnr, " ") > 0 Then
                wpnr = Mid(wpnr, 1, InStr(wpnr, " ") - 1)
            End If
            ' Example: 3/2/15 gives 15*1000 + 2*40 + 3 = 15083.
            GetComparativeValue = CInt(wpnr) * 1000
            GetComparativeValue += CInt(direction) * 40
            GetComparativeValue += CInt(action)
        Else
            If Val(s) = 0 Then
                Return 0
            Else
                Return Val(s)
            End If
        End If
    End Function
    ''' <summary>
    ''' Wraps GetItemValue2 with optional timing; only operands of kind 2, the check functions, are
    ''' recorded in profileCheck.
    ''' </summary>
    Public Function GetItemValue(ByVal enr As Integer, ByVal linenr As Integer, ByVal itemnr As Integer) As String
        Dim profilingModeOnMarker As Boolean = False
        Dim tempStartTimer As Long
        Dim i As Integer


        If (game.Data.RuleVar(445) = 1) Then
            tempStartTimer = Date.Now.Ticks
            profilingModeOnMarker = True
        End If
        Dim result As String = GetItemValue2(enr, linenr, itemnr)
        If (game.Data.RuleVar(445) = 1) And profilingModeOnMarker = True Then
            profilingModeOnMarker = False
            If CInt(Val(game.Data.EventObj(enr).CommandList(linenr).Data(itemnr, 0))) = 2 Then
                i = CInt(game.Data.EventObj(enr).CommandList(linenr).Data(itemnr, 1))
                ' Builds the key from check type plus 10000 times the event number; for example,
                ' check type 37 in event 5 becomes 50037.
                i += 10000 * enr
                tempStartTimer = Date.Now.Ticks - tempStartTimer
                Dim pos As Integer = profileCheck.FindNr(i, -1, -1, -1, -1, -1)
                If pos > -1 Then
                    profileCheck.Weight(pos) = profileCheck.Weight(pos) + CInt(tempStartTimer)
                    profileCheck.Data1(pos) = profileCheck.Data1(pos) + 1
                Else
                    profileCheck.Add(i, CInt(tempStartTimer), 1, 0, 0, 0, 0, True, False)
                End If
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Resolves one operand of a command line by its kind code in Data(itemnr,0): 1 reads a
    ''' variable through GetVarValue, 2 calls a check function through DoCheck, and any other kind
    ''' returns -1 as text.
    ''' </summary>
    Public Function GetItemValue2(ByVal enr As Integer, ByVal linenr As Integer, ByVal itemnr As Integer) As String
        If CInt(Val(game.Data.EventObj(enr).CommandList(linenr).Data(itemnr, 0))) = 1 Then
            Return GetVarValue(enr, linenr, itemnr, 0)
        ElseIf CInt(Val(game.Data.EventObj(enr).CommandList(linenr).Data(itemnr, 0))) = 2 Then
            Dim t0 As String
            Dim t1 As String
            Dim t2 As String
            Dim t3 As String
            Dim cv As Integer
            ' Check type 0 means no function is selected and also returns -1.
            If CInt(Val(game.Data.EventObj(enr).CommandList(linenr).Data(itemnr, 1))) = 0 Then
                Return "-1"
            End If
            ' CheckTypeVarCount decides how many of up to four parameters are read, from column
            ' offsets 3, 6, 9 and 12; unread parameters stay Nothing and show as empty text in the
            ' log.
            If game.Data.CheckTypeVarCount(Val(game.Data.EventObj(enr).CommandList(linenr).Data(itemnr, 1))) > 0 Then
                t0 = GetVarValue(enr, linenr, itemnr, 3)
            End If
            If game.Data.CheckTypeVarCount(Val(game.Data.EventObj(enr).CommandList(linenr).Data(itemnr, 1))) > 1 Then
                t1 = GetVarValue(enr, linenr, itemnr, 6)
            End If
            If game.Data.CheckTypeVarCount(Val(game.Data.EventObj(enr).CommandList(linenr).Data(itemnr, 1))) > 2 Then
                t2 = GetVarValue(enr, linenr, itemnr, 9)
            End If
            If game.Data.CheckTypeVarCount(Val(game.Data.EventObj(enr).CommandList(linenr).Data(itemnr, 1))) > 3 Then
                t3 = GetVarValue(enr, linenr, itemnr, 12)
            End If
            AddLog("CHECKFUNCTION: " & game.Data.CheckTypeNames(Val(game.Data.EventObj(enr).CommandList(linenr).Data(itemnr, 1))) & " ( " & t0 & "," & t1 & "," & t2 & "," & t3 & ")")

            cv = CInt(game.Data.EventObj(enr).CommandList(linenr).Data(itemnr, 1))

            Return DoCheck(cv, t0, t1, t2, t3, enr)
        Else
            Return "-1"
        End If
    End Function


End Class
