' Turns the best strategy row chosen for each AI group into per-unit area orders: defend, attack,
' follow-up, fallback and attack style. It then reconciles those orders, hands air units to groups
' named as defenders, can restore last turn's attack through the inertia rule, and temporarily
' merges weaker groups into stronger ones that share the same orders. ImplementBestStrategy reads
' BestStrategy rows keyed by the group index, by the index plus 99000 and by the index plus
' 199000. It writes its results into game.Data.UnitObj and into the class arrays CorpsStartLoc,
' CorpsSource, CorpsTarget, TempGroupHQ and the Group* inertia arrays. Each group's HQ unit is the
' reference: later phases read the HQ's orders back as the group's orders, so HQ orders must be
' final before CorpsSource, inertia and transfers run. MakeTempMovementTypes is a separate pass
' that refreshes temporary movement data for every non-predefined unit and can log it.
Imports System.Math


Partial Public Class NewAIClass

    ''' <summary>
    ''' Throughout, a group member is a unit with PreDef -1, X &gt; -1, AIGroup equal to the group
    ''' and GetRegime of its regime equal to GetGameDataTurn(). Orders are area numbers, with -1
    ''' meaning none. tlog only gates the AddLog calls.
    ''' </summary>
    Public Sub ImplementBestStrategy(ByVal tlog As Boolean)
        ' ReDim without Preserve sizes CorpsSource to one slot per group and resets every entry to
        ' 0, so a group without an HQ ends this call with source 0 rather than a stale value.
        ReDim CorpsSource(GroupCounter)
        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("IMPLEMENT BEST STRATEGY")
        If tlog = True Then AddLog("")

        Dim g, n, q, i, a, g2, StartArea As Integer
        For g = 0 To GroupCounter
            ' TempGroupHQ is refreshed for every group, so a group whose HQ lookup gives -1 also
            ' gets -1 stored here.
            TempGroupHQ(g) = GetGroupHQ(g)
            ' Groups without an HQ are skipped for this whole phase, and their units keep whatever
            ' orders they already had.
            If TempGroupHQ(g) > -1 Then
                If tlog = True Then AddLog("")
                If tlog = True Then AddLog(GroupName(g) & ":")

                ' The strategy row for the group is found by the plain group index. Data1 to Data5
                ' hold successive area steps, with -1 for an unused step, and step n is treated as
                ' the area to take after step n-1.
                q = BestStrategy.FindNr(g, -1, -1, -1, -1, -1)
                If q > -1 Then

                    'First reset all AI group targets
                    For i = 0 To game.Data.UnitCounter
                        ' Clearing all six order fields first means any field the steps below
                        ' leave alone ends up -1 instead of keeping an earlier value. Attack style
                        ' is handled separately further down.
                        If game.Data.UnitObj(i).PreDef = -1 Then
                            If game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).AIGroup = g And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                                game.Data.UnitObj(i).AIDefend = -1
                                game.Data.UnitObj(i).AIAttack = -1
                                game.Data.UnitObj(i).AIFollowup = -1
                                game.Data.UnitObj(i).AIFallback = -1
                                game.Data.UnitObj(i).AIRightFlank = -1
                                game.Data.UnitObj(i).AILeftFlank = -1

                            End If
                        End If
                    Next i


                    Dim found As Boolean = False


                    'Define defensive position

                    Dim x3, y3, gh As Integer
                    ' Defloc starts at the HQ hex. The three searches below pick StartArea in
                    ' order of preference: the group's given start area if its center hex is
                    ' allied, else the first allied area met walking back along the prognosis
                    ' supply trace, else whatever area lies under the HQ.
                    gh = GetGroupHQ(g)

                    Dim Defloc As New Coordinate
                    If gh > -1 Then
                        found = False

                        Defloc.onmap = True
                        Defloc.x = game.Data.UnitObj(gh).X
                        Defloc.y = game.Data.UnitObj(gh).Y

                        'Use first defensive starting position given. ONLY if allied.
                        StartArea = GetStartArea(g)
                        ' CorpsStartLoc is recorded even when the start area is hostile or 0,
                        ' because the step scan and the transfer phase compare against it.
                        CorpsStartLoc(g) = StartArea

                        If StartArea > 0 Then
                            ' An area's allegiance is judged by the owner of the hex at its
                            ' AreaCenter, passed through GetRegime and IsAlliedOrSelf. The same
                            ' test recurs throughout the method.
                            If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(StartArea).x, AreaCenter(StartArea).y).Regime), GetGameDataTurn(), False) = True Then
                                found = True
                                If tlog = True Then AddLog("CorpsStartLoc is friendly = " & GetAreaName(StartArea, True))
                            End If
                        End If


                        'Try tracing back if we dont have one
                        If found = False Then
                            Defloc.onmap = True
                            g2 = GetGroupHQ(g)
                            Defloc.x = game.Data.UnitObj(g2).X
                            Defloc.y = game.Data.UnitObj(g2).Y

                            ' Each pass reads the wide area under the current hex, then steps to
                            ' the hex SupplyMatrixPrognosisCameFrom records as its predecessor.
                            ' The walk ends at the first allied area or when the trace returns a
                            ' coordinate with onmap False.
                            Do While found = False And Defloc.onmap = True
                                StartArea = AreaMatrixWide(Defloc.x, Defloc.y)
                                If StartArea > 0 Then
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(StartArea).x, AreaCenter(StartArea).y).Regime), GetGameDataTurn(), False) = True Then
                                        found = True
                                        If tlog = True Then AddLog("First Friendly Area we can trace SupplyMatrixPrognosisCameFrom came from: " & GetAreaName(StartArea, True))
                                    End If
                                End If
                                Defloc = SupplyMatrixPrognosisCameFrom(Defloc.x, Defloc.y)
                            Loop
                        End If

                        'Otherwise use the area of the current location
                        If found = False Then
                            Defloc.onmap = True
                            Defloc.x = game.Data.UnitObj(gh).X
                            Defloc.y = game.Data.UnitObj(gh).Y
                            ' This last resort accepts the area under the HQ whoever owns it. Only
                            ' an area of 0 or below leaves the defend order unset.
                            StartArea = AreaMatrixWide(Defloc.x, Defloc.y)
                            If StartArea > 0 Then
                                found = True
                                If tlog = True Then AddLog("Just set to current AreaMatrixWide = " & GetAreaName(StartArea, True))
                            End If
                        End If

                        'Set gourp defend                        
                        If found = True Then
                            x3 = Defloc.x
                            y3 = Defloc.y

                            'Set Defend target
                            For i = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).AIGroup = g And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                                    ' The chosen area becomes every member's defend order. The
                                    ' step scan below may replace it.
                                    game.Data.UnitObj(i).AIDefend = StartArea

                                End If
                            Next i
                            g2 = StartArea
                            found = False

                        Else
                            If tlog = True Then AddLog("Defend has not been set.")
                        End If

                    End If

                    ' Five strategy steps are scanned normally. A group whose HQ has attack style
                    ' 1 when this line runs looks only at the first three. That style is the value
                    ' from before the style reset further down in this same iteration.
                    Dim attacksteps As Integer = 5
                    Dim currenttarget, NextTarget As Integer
                    StartArea = 0
                    found = 0
                    Dim GroupLoc As Integer
                    GroupLoc = GetGroupHQ(g)

                    If game.Data.UnitObj(GroupLoc).AIAttackStyle = 1 Then
                        attacksteps = 3
                    End If

                    For n = 1 To attacksteps
                        If tlog = True Then AddLog("For-Next Step " & n.ToString & "/" & attacksteps.ToString)

                        currenttarget = -1
                        NextTarget = -1
                        StartArea = -1

                        ' Step n uses Data n as the target, Data n+1 as the follow-up, and the
                        ' previous step (CorpsStartLoc for step 1) as the area to hold while
                        ' attacking. For example, with Data1 to Data3 = 12, 30, 31, step 2 gives
                        ' currenttarget 30, NextTarget 31 and StartArea 12.
                        If n = 1 Then
                            currenttarget = BestStrategy.Data1(q)
                            NextTarget = BestStrategy.Data2(q)
                            StartArea = CorpsStartLoc(g)
                        End If

                        If n = 1 And CorpsFirstAreaBattle(g) = BestStrategy.Data1(q) Then attacksteps = 6

                        If n = 2 Then
                            currenttarget = BestStrategy.Data2(q)
                            NextTarget = BestStrategy.Data3(q)
                            StartArea = BestStrategy.Data1(q)
                        End If

                        If n = 2 And CorpsFirstAreaBattle(g) = BestStrategy.Data2(q) Then attacksteps = 6

                        If n = 3 Then
                            currenttarget = BestStrategy.Data3(q)
                            NextTarget = BestStrategy.Data4(q)
                            StartArea = BestStrategy.Data2(q)
                        End If

                        If n = 3 And CorpsFirstAreaBattle(g) = BestStrategy.Data3(q) Then attacksteps = 6

                        If n = 4 Then
                            currenttarget = BestStrategy.Data4(q)
                            NextTarget = BestStrategy.Data5(q)
                            StartArea = BestStrategy.Data3(q)
                        End If

                        If n = 4 And CorpsFirstAreaBattle(g) = BestStrategy.Data4(q) Then attacksteps = 6

                        If n = 5 Then
                            currenttarget = BestStrategy.Data5(q)
                            NextTarget = -1
                            StartArea = BestStrategy.Data4(q)

                        End If

                        'Simply defend strat, dont search for a target.
                        If n = 1 And currenttarget = CorpsStartLoc(g) Then
                            ' When the first step is the start area itself, the plan is to hold
                            ' home ground. Attack and follow-up are cleared, the defend order set
                            ' above is kept, and the scan stops.
                            For i = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(i).PreDef = -1 Then
                                    If game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).AIGroup = g And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                                        game.Data.UnitObj(i).AIAttack = -1
                                        game.Data.UnitObj(i).AIFollowup = -1
                                    End If
                                End If
                            Next i

                            'Found own territory (unit on his own territory) and need to defend this so dont seach for possible targets.
                            found = 1
                            If tlog = True Then AddLog("FIRST Target Area == CorpsStartLoc => Pure defensive. No Attack or Followup.")
                            If tlog = True Then AddLog("Exit For")
                            Exit For
                        End If

                        ' A step that repeats the next step on allied ground means the plan halts
                        ' there, so the group defends that area and the scan stops. Example: Data1
                        ' = 12 and Data2 = 12 with area 12 allied give defend 12 and no attack.
                        If currenttarget > -1 AndAlso currenttarget = NextTarget AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(currenttarget).x, AreaCenter(currenttarget).y).Regime), GetGameDataTurn(), False) = True Then
                            For i = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(i).PreDef = -1 Then
                                    If game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).AIGroup = g And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                                        game.Data.UnitObj(i).AIDefend = currenttarget
                                        game.Data.UnitObj(i).AIAttack = -1
                                        game.Data.UnitObj(i).AIFollowup = -1
                                    End If
                                End If
                            Next i
                            If tlog = True Then AddLog("Current step Target == Next step Target & FRIENDLY AREA => defensive on this target.")
                            If tlog = True Then AddLog("Exit For")
                            found = 1
                            Exit For
                        End If

                        ' An allied target that matched neither case above is only a friendly
                        ' waypoint, so the loop moves on, as it does for a target of 0 or -1. The
                        ' first hostile target ends the scan. Example: Data1 = 12 allied, Data2 =
                        ' 30 hostile and Data3 = 31 give attack 30, follow-up 31 and defend 12.
                        If currenttarget > 0 Then
                            'currenttarget does exist but is not friendly. Current target still possible. It either needs to fix a location or attack to this one. So search targetting for this.
                            If Not game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(currenttarget).x, AreaCenter(currenttarget).y).Regime), GetGameDataTurn(), False) = True Then
                                For i = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(i).PreDef = -1 Then
                                        If game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).AIGroup = g And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                                            game.Data.UnitObj(i).AIFollowup = -1
                                            If tlog = True Then AddLog("A target area thats enemy")
                                            ' Follow-up is cleared first and set only when a later
                                            ' step exists. On step 5, NextTarget is -1, so no
                                            ' follow-up is given.
                                            If NextTarget > -1 Then
                                                If Not game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(currenttarget).x, AreaCenter(currenttarget).y).Regime), GetGameDataTurn(), False) = True Then
                                                    game.Data.UnitObj(i).AIFollowup = NextTarget
                                                    If tlog = True Then AddLog("Set follow up to next target = " & GetAreaName(NextTarget, True))
                                                End If
                                            End If
                                            game.Data.UnitObj(i).AIAttack = currenttarget
                                            ' While attacking, the group defends the previous
                                            ' step, so a group advancing along the list holds the
                                            ' ground it last passed through. On step 1 this is
                                            ' CorpsStartLoc.
                                            game.Data.UnitObj(i).AIDefend = StartArea
                                            If tlog = True Then AddLog("Set attack to current target = " & GetAreaName(currenttarget, True))
                                            If tlog = True Then AddLog("Set defend to corps location = " & GetAreaName(StartArea, True))
                                        End If
                                    End If
                                Next i
                                found = 1
                                If tlog = True Then AddLog("Exit För")
                                Exit For
                            End If


                        End If
                    Next n


                    ' Visual Basic stores the 0 and 1 assigned to found as False and True. A value
                    ' of 0 here means every scanned step was allied or empty, so the group gets a
                    ' move-and-hold order instead of an attack.
                    If found = 0 Then
                        If tlog = True Then AddLog("Not found yet... but must be only friendly targets in list")

                        ' The cascade takes the deepest step that is not -1, walking back from
                        ' Data5. If CorpsFirstAreaBattle equals an earlier step, that earlier step
                        ' wins. Example: Data1 to Data5 = 5, 8, 9, -1, -1 with first battle area
                        ' 8. Data5 and Data4 are -1, Data3 gives 9, then the Data2 match replaces
                        ' it with 8.
                        currenttarget = BestStrategy.Data5(q)
                        If tlog = True Then AddLog("Move Target step 5: " & GetAreaName(currenttarget, True))

                        If currenttarget > -1 And CorpsFirstAreaBattle(g) = BestStrategy.Data4(q) Then
                            currenttarget = BestStrategy.Data4(q)
                            If tlog = True Then AddLog("First battle spotted in: " & GetAreaName(currenttarget, True))
                        End If
 
                        If currenttarget = -1 Then
                            currenttarget = BestStrategy.Data4(q)
                            If tlog = True Then AddLog("Move Target step 4: " & GetAreaName(currenttarget, True))
                        End If

                        If currenttarget > -1 And CorpsFirstAreaBattle(g) = BestStrategy.Data3(q) Then
                            currenttarget = BestStrategy.Data3(q)
                            If tlog = True Then AddLog("First battle spotted in: " & GetAreaName(currenttarget, True))
                        End If

                        If currenttarget = -1 Then
                            currenttarget = BestStrategy.Data3(q)
                            If tlog = True Then AddLog("Move Target step 3: " & GetAreaName(currenttarget, True))
                        End If

                        If currenttarget > -1 And CorpsFirstAreaBattle(g) = BestStrategy.Data2(q) Then
                            currenttarget = BestStrategy.Data2(q)
                            If tlog = True Then AddLog("First battle spotted in: " & GetAreaName(currenttarget, True))
                        End If

                        If currenttarget = -1 Then
                            currenttarget = BestStrategy.Data2(q)
                            If tlog = True Then AddLog("Move Target step 2: " & GetAreaName(currenttarget, True))
                        End If

                        If currenttarget > -1 And CorpsFirstAreaBattle(g) = BestStrategy.Data1(q) Then
                            currenttarget = BestStrategy.Data1(q)
                            If tlog = True Then AddLog("First battle spotted in: " & GetAreaName(currenttarget, True))
                        End If

                        If currenttarget = -1 Then
                            currenttarget = BestStrategy.Data1(q)
                            If tlog = True Then AddLog("Move Target step 1: " & GetAreaName(currenttarget, True))
                        End If

                        'Set move target
                        If currenttarget > 0 Then
                            ' Only a positive area is applied. Members move to it and defend it,
                            ' with attack and fallback cleared. Fallback may be filled again by
                            ' the search below.
                            For i = 0 To game.Data.UnitCounter
                                If game.Data.UnitObj(i).PreDef = -1 Then
                                    If game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).AIGroup = g And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                                        game.Data.UnitObj(i).AIFallback = -1
                                        game.Data.UnitObj(i).AIDefend = currenttarget
                                        game.Data.UnitObj(i).AIAttack = -1
                                        If tlog = True Then AddLog("attack=-1 and defend has been set to: " & GetAreaName(currenttarget, True))
                                        found = 1
                                    End If
                                End If
                            Next i


                        End If


                    End If


                    '1. Searches for friendly targets in the movelist and turns it into defend targets.

                    For I = 0 To game.Data.UnitCounter
                        ' Repair pass: any member whose attack area is allied at this point has it
                        ' turned into its defend order, overwriting the previous defend, and loses
                        ' its follow-up.
                        If game.Data.UnitObj(I).PreDef = -1 Then
                            If game.Data.UnitObj(I).X > -1 And game.Data.UnitObj(I).AIGroup = g And GetRegime(game.Data.UnitObj(I).Regime) = GetGameDataTurn() Then
                                If game.Data.UnitObj(I).AIAttack > -1 Then
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(I).AIAttack).x, AreaCenter(game.Data.UnitObj(I).AIAttack).y).Regime), GetGameDataTurn(), False) = True Then
                                        If tlog = True Then AddLog("Error found. Attacking friendly. Attack set to -1, Defend to " & GetAreaName(game.Data.UnitObj(I).AIAttack, True))
                                        game.Data.UnitObj(I).AIDefend = game.Data.UnitObj(I).AIAttack
                                        game.Data.UnitObj(I).AIAttack = -1
                                        game.Data.UnitObj(I).AIFollowup = -1
                                    End If

                                End If

                            End If
                        End If
                    Next I


                    If tlog = True Then AddLog("finding fallback...")

                    'Set fallback
                    Dim t As Integer

                    ' The fallback search starts from the center of the HQ's defend area, so it
                    ' runs only when the HQ has a defend order. The result is applied to the whole
                    ' group.
                    t = GetGroupHQ(g)
                    If t > -1 Then

                        If game.Data.UnitObj(t).AIDefend > -1 Then



                            Dim CurrentLoc As Coordinate
                            CurrentLoc = New Coordinate


                            CurrentLoc.onmap = True
                            CurrentLoc.x = AreaCenter(game.Data.UnitObj(t).AIDefend).x
                            CurrentLoc.y = AreaCenter(game.Data.UnitObj(t).AIDefend).y


                            found = False

                            'Loop until we find a friendly hex, and then set fallback.

                            Do While found = False And CurrentLoc.onmap = True
                                ' The first walk follows SupplyMatrixRealCameFrom and checks the
                                ' narrow area under each hex. It stops at the first allied area
                                ' other than the defend area. a keeps the area of the last checked
                                ' hex, which is the hit when found is True.
                                a = AreaMatrixNarrow(CurrentLoc.x, CurrentLoc.y)
                                If a > 0 And Not game.Data.UnitObj(t).AIDefend = a Then
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(a).x, AreaCenter(a).y).Regime), GetGameDataTurn(), False) = True Then
                                        found = True
                                        If tlog = True Then AddLog("tracing back over friendly hexes through supplymatrixrealcamefrom we found fallback region = " & GetAreaName(a, True))
                                    End If
                                End If
                                CurrentLoc = SupplyMatrixRealCameFrom(CurrentLoc.x, CurrentLoc.y)
                            Loop
                            ' If the real trace reaches no such area, the walk is repeated from
                            ' the same start using the prognosis trace and the wide area matrix.
                            If found = False Then
                                CurrentLoc.onmap = True
                                CurrentLoc.x = AreaCenter(game.Data.UnitObj(t).AIDefend).x
                                CurrentLoc.y = AreaCenter(game.Data.UnitObj(t).AIDefend).y
                                found = False
                                Do While found = False And CurrentLoc.onmap = True
                                    a = AreaMatrixWide(CurrentLoc.x, CurrentLoc.y)
                                    If a > 0 And Not game.Data.UnitObj(t).AIDefend = a Then
                                        If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(a).x, AreaCenter(a).y).Regime), GetGameDataTurn(), False) = True Then
                                            found = True
                                            If tlog = True Then AddLog("tracing back over ENEMY hexes through supplymatrixprognosiscamefrom we found fallback region = " & GetAreaName(a, True))
                                        End If
                                    End If
                                    CurrentLoc = SupplyMatrixPrognosisCameFrom(CurrentLoc.x, CurrentLoc.y)

                                Loop
                            End If

                            If found = True Then
                                'Set fallback
                                For i = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(i).PreDef = -1 Then
                                        If game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).AIGroup = g And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                                            ' a is applied only when found is True. A failed
                                            ' search leaves the fallback at the -1 set earlier.
                                            game.Data.UnitObj(i).AIFallback = a
                                        End If
                                    End If
                                Next i
                            End If

                        End If
                    End If


                End If

                'Reset Attackstyle to offensive.
                For i = 0 To game.Data.UnitCounter
                    ' This runs for every group with an HQ, even one without a strategy row.
                    ' Members get style 2, then a row keyed by the group index plus 99000 can
                    ' override it with its Data1.
                    If game.Data.UnitObj(i).PreDef = -1 Then
                        If game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).AIGroup = g And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                            game.Data.UnitObj(i).AIAttackStyle = 2
                        End If
                    End If
                Next i


                q = BestStrategy.FindNr(g + 99000, -1, -1, -1, -1, -1)
                If q > -1 Then
                    For i = 0 To game.Data.UnitCounter
                        If game.Data.UnitObj(i).PreDef = -1 Then
                            If game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).AIGroup = g And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                                game.Data.UnitObj(i).AIAttackStyle = BestStrategy.Data1(q)
                                If tlog = True Then AddLog("Attack Style = " & game.Data.UnitObj(i).AIAttackStyle.ToString)
                            End If
                        End If
                    Next
                End If


            End If

        Next g


        '2 Reset attack orders to defend if start location are friendly.
        For i = 0 To game.Data.UnitCounter
            ' Second pass over all own non-predefined units, not only those handled above. A unit
            ' attacking non-allied ground moves from style 1 to style 3, and a unit with no attack
            ' order is forced to style 1.
            If game.Data.UnitObj(i).PreDef = -1 And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                If game.Data.UnitObj(i).AIAttack > -1 Then
                    StartArea = game.Data.UnitObj(i).AIAttack
                    If Not game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(StartArea).x, AreaCenter(StartArea).y).Regime), GetGameDataTurn(), False) = True Then
                        If game.Data.UnitObj(i).AIAttackStyle = 1 Then
                            If tlog = True Then AddLog("Switched attack style from defensive to offensive because the group is ordered to attack enemy hex instead of hold own.")

                            game.Data.UnitObj(i).AIAttackStyle = 3
                        End If
                    End If
                Else
                    If tlog = True Then AddLog("No Attack target specified so style is overriden with defensive.")
                    game.Data.UnitObj(i).AIAttackStyle = 1

                End If
            End If

            ' The checks from here to the end of the loop body run for every unit index, outside
            ' the ownership test above. In style 1, an attack order becomes the defend order when
            ' no defend exists, then attack and follow-up are dropped.
            If game.Data.UnitObj(i).AIAttackStyle = 1 Then
                If tlog = True Then AddLog("If defensive style then remove attack target.")
                If game.Data.UnitObj(i).AIAttack > -1 And game.Data.UnitObj(i).AIDefend = -1 Then
                    game.Data.UnitObj(i).AIDefend = game.Data.UnitObj(i).AIAttack
                End If
                game.Data.UnitObj(i).AIAttack = -1
                game.Data.UnitObj(i).AIFollowup = -1
            End If


            ' A follow-up or fallback that duplicates another order is set to -1. When both
            ' compared fields are already -1, the test is true and only rewrites -1.
            If game.Data.UnitObj(i).AIFollowup = game.Data.UnitObj(i).AIDefend Then
                game.Data.UnitObj(i).AIFollowup = -1
                If tlog = True Then AddLog("removed followup because it was same as defend area")
            End If

            If game.Data.UnitObj(i).AIFollowup = game.Data.UnitObj(i).AIFallback Then
                game.Data.UnitObj(i).AIFollowup = -1
                If tlog = True Then AddLog("removed followup because it was same as fallback area")

            End If

            If game.Data.UnitObj(i).AIFollowup = game.Data.UnitObj(i).AIAttack Then
                game.Data.UnitObj(i).AIFollowup = -1
                If tlog = True Then AddLog("removed followup because it was same as attack area")
            End If

            If game.Data.UnitObj(i).AIFallback = game.Data.UnitObj(i).AIDefend Then
                If tlog = True Then AddLog("removed fallback because it was same as defend area")
                game.Data.UnitObj(i).AIFallback = -1
            End If
        Next i

        For g = 0 To GroupCounter
            StartArea = GetGroupHQ(g)
            If StartArea > -1 Then
                If tlog = True Then AddLog(GroupName(g) & " ... FALLBACK = " & GetAreaName(game.Data.UnitObj(StartArea).AIFallback, True) & ", DEF = " & GetAreaName(game.Data.UnitObj(StartArea).AIDefend, True) & ", ATTACK = " & GetAreaName(game.Data.UnitObj(StartArea).AIAttack, True) & ", FOLLOWUP= " & GetAreaName(game.Data.UnitObj(StartArea).AIFollowup, True) & ", STANCE = " & Str(game.Data.UnitObj(StartArea).AIAttackStyle))
                ' CorpsSource and CorpsTarget mirror the HQ's final defend and attack orders. A
                ' group with no defend order falls back to GetStartArea.
                CorpsSource(g) = game.Data.UnitObj(StartArea).AIDefend
                CorpsTarget(g) = game.Data.UnitObj(StartArea).AIAttack

                If CorpsSource(g) = -1 Then
                    CorpsSource(g) = GetStartArea(g)
                End If
            End If
        Next g

        Dim found2(GroupCounter) As Boolean
        Dim reducetarget(GroupCounter) As Boolean
        ' found2 stays True for a group of type 5 or below with a positive start location only if
        ' no other such group sharing that start location has greater CorpsStrength. The inner
        ' loop includes n equal to g, which cannot clear the flag because the comparison is
        ' strict.
        For g = 0 To GroupCounter
            found2(g) = True
            reducetarget(g) = True

            If GroupType(g) <= 5 And CorpsStartLoc(g) > 0 Then
                For n = 0 To GroupCounter

                    If GroupType(n) <= 5 And CorpsStartLoc(n) = CorpsStartLoc(g) Then
                        If CorpsStrength(n) > CorpsStrength(g) Then
                            found2(g) = False
                        End If
                    End If

                    If GroupType(n) <= 5 And game.Data.UnitObj(g).AIAttack = game.Data.UnitObj(n).AIAttack Then
                        If CorpsStrength(n) > CorpsStrength(g) Then
                            reducetarget(g) = False
                        End If
                    End If

                Next


            End If
        Next


        'Add reinforcements
        Dim addlist As New SimpleList, CorpsHasBeenTransfered(game.Data.UnitCounter) As Boolean
        For g = 0 To GroupCounter
            ' A row keyed by the group index plus 199000 names, in Data1, another group to
            ' reinforce. A Data1 of -1 means none, and otherwise the air units of group g are
            ' handed over.
            q = BestStrategy.FindNr(g + 199000, -1, -1, -1, -1, -1)

            If q > -1 Then
                If BestStrategy.Data1(q) > -1 Then
                    Dim defendingcorps As Integer = BestStrategy.Data1(q)
                    WriteLog()
                    'Add air
                    If defendingcorps > -1 Then
                        StartArea = GetGroupHQ(defendingcorps)

                        If StartArea > -1 Then
                            ' If the defending group's HQ lookup returns a unit that is not itself
                            ' an HQ, that unit's HQ field is used instead when reassigning
                            ' command.
                            If Not game.Data.UnitObj(StartArea).IsHQ Then
                                StartArea = game.Data.UnitObj(StartArea).HQ
                            End If

                            If StartArea > -1 Then

                                For i = 0 To game.Data.UnitCounter
                                    ' CorpsHasBeenTransfered stops a unit from moving twice. Once
                                    ' its AIGroup becomes the defending group, a later g equal to
                                    ' that group would otherwise match it again and pass it on.
                                    If (game.Data.UnitObj(i).PreDef = -1 And CorpsHasBeenTransfered(i) = False) And game.Data.UnitObj(i).AIGroup = g And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() And game.Data.UnitObj(i).X > -1 Then
                                        'Process air
                                        If game.HandyFunctionsObj.HasUnitAirSF(i, False, False, False) = True Then


                                            GetHighestFuzzyVPGroup(g)
                                            ' Each member with air SF is placed under the
                                            ' defending group's HQ and joins that group's AIGroup.
                                            game.ProcessingObj.SetUnitHq(i, StartArea, False)
                                            If tlog = True Then AddLog("Air from " & GroupName(g) & " too " & GroupName(defendingcorps))
                                            game.Data.UnitObj(i).AIGroup = defendingcorps
                                            CorpsHasBeenTransfered(i) = True

                                        End If


                                    End If
                                Next i

                            End If
                        End If
                    End If


                End If
            End If
        Next g


        'INERTIA

        Dim HQ, Target, Def, Follow, fallb As Integer
        ' Inertia runs only when RuleVar(832) is positive. From round 2 on, the stored group
        ' orders from the previous call can override a change of attack target; in round 1 they
        ' are only seeded.
        If game.Data.RuleVar(832) > 0 And game.Data.Round > 1 Then


            If tlog = True Then AddLog("")
            If tlog = True Then AddLog("INERTIA:")
            If tlog = True Then AddLog("")


            For g = 0 To GroupCounter
                HQ = GetGroupHQ(g)
                If HQ > -1 Then
                    ' The HQ's freshly computed orders are captured before any override. These,
                    ' not the restored values, are what gets stored for the next call at the end
                    ' of this block.
                    Target = game.Data.UnitObj(HQ).AIAttack
                    Def = game.Data.UnitObj(HQ).AIDefend
                    Follow = game.Data.UnitObj(HQ).AIFollowup
                    fallb = game.Data.UnitObj(HQ).AIFallback


                    ' Last turn's attack is restored only if all of these hold: it is a real area
                    ' that differs from the new attack; the HQ has style 3 or Attacker is set; the
                    ' new attack is not last turn's planned follow-up; the area is not extra; and
                    ' its center hex is still hostile. Example: last turn's attack was 14 with
                    ' follow-up 20. A new attack of 20 is accepted, while a new attack of 22
                    ' reverts the group to 14 while 14 stays hostile.
                    If (GroupAttack(g) > 0 And GroupAttack(g) <> game.Data.UnitObj(HQ).AIAttack) _
                                    AndAlso ((game.Data.UnitObj(HQ).AIAttackStyle = 3 Or Attacker = True) _
                                    And GroupAttack(g) <= AreaCount) _
                                        AndAlso game.Data.UnitObj(HQ).AIAttack <> GroupFollowUp(g) _
                                        AndAlso AreaIsExtra(GroupAttack(g)) = False _
                                        AndAlso game.HandyFunctionsObj.IsHostileNotSelf(game.Data.MapObj(0).HexObj(AreaCenter(GroupAttack(g)).x, AreaCenter(GroupAttack(g)).y).Regime, game.Data.Turn) = True Then


                        For i = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(i).PreDef = -1 Then
                                If game.Data.UnitObj(i).AIGroup = g And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() And game.Data.UnitObj(i).X > -1 Then
                                    ' All four stored orders must be within AreaCount. Otherwise
                                    ' the unit keeps its new orders.
                                    If GroupAttack(g) <= AreaCount And GroupDefend(g) <= AreaCount And GroupFollowUp(g) <= AreaCount And GroupFallBack(g) <= AreaCount Then

                                        If tlog = True Then AddLog("Inertia called on " & GroupName(g) & ". new defend=" & GetAreaName(GroupDefend(g), True) & ", new attack=" & GetAreaName(GroupAttack(g), True))
                                        game.Data.UnitObj(i).AIAttack = GroupAttack(g)
                                        game.Data.UnitObj(i).AIDefend = GroupDefend(g)
                                        game.Data.UnitObj(i).AIFollowup = GroupFollowUp(g)
                                        game.Data.UnitObj(i).AIFallback = GroupFallBack(g)
                                    End If
                                End If
                            End If
                        Next i
                    End If
                    HQ = GetGroupHQ(g)
                    ' The next call compares against this call's computed plan, not against the
                    ' orders restored just above.
                    GroupAttack(g) = Target
                    GroupDefend(g) = Def
                    GroupFollowUp(g) = Follow
                    GroupFallBack(g) = fallb

                End If
            Next g

        ElseIf game.Data.RuleVar(832) > 0 Then
            If tlog = True Then AddLog("")
            If tlog = True Then AddLog("INERTIA: active. but this is round 1")
            If tlog = True Then AddLog("")

            For g = 0 To GroupCounter
                HQ = GetGroupHQ(g)
                If HQ > -1 Then
                    ' Round 1 only seeds the stored orders from the HQ, so the next call has
                    ' values to compare against.
                    GroupAttack(g) = game.Data.UnitObj(HQ).AIAttack
                    GroupDefend(g) = game.Data.UnitObj(HQ).AIDefend
                    GroupFollowUp(g) = game.Data.UnitObj(HQ).AIFollowup
                    GroupFallBack(g) = game.Data.UnitObj(HQ).AIFallback
                End If
            Next

        Else
            If tlog = True Then AddLog("")
            If tlog = True Then AddLog("INERTIA: not active. you can set with rulevar if you want.")
            If tlog = True Then AddLog("")
        End If

        'Temporary Transfers

        If tlog = True Then AddLog("")
        If tlog = True Then AddLog("TEMPORARY TRANSFERS:")
        If tlog = True Then AddLog("")


        For g = 0 To game.Data.UnitCounter
            ' TempGroup is cleared on every unit first, so afterwards it records only moves made
            ' in this call.
            game.Data.UnitObj(g).TempGroup = -1
        Next

        Dim attackGroupHQ As Integer, RemoveGroupHQ As Integer
        ' Every ordered pair of groups with HQs is checked. A pair qualifies when both have the
        ' same CorpsStartLoc and their HQs carry identical attack, defend and follow-up orders.
        ' Members then move only from g2 to a g with strictly greater CorpsLandStrength, so g
        ' equal to g2 never moves anything.
        For g = 0 To GroupCounter
            For g2 = 0 To GroupCounter
                RemoveGroupHQ = GetGroupHQ(g)
                attackGroupHQ = GetGroupHQ(g2)
                If RemoveGroupHQ > -1 And attackGroupHQ > -1 Then
                    ' CorpsStartLoc is updated above only for groups with both a strategy row and
                    ' an HQ. Other groups are compared using the value they already held.
                    If CorpsStartLoc(g) = CorpsStartLoc(g2) Then

                        If game.Data.UnitObj(RemoveGroupHQ).AIAttack = game.Data.UnitObj(attackGroupHQ).AIAttack Then
                            If game.Data.UnitObj(RemoveGroupHQ).AIDefend = game.Data.UnitObj(attackGroupHQ).AIDefend Then

                                If game.Data.UnitObj(RemoveGroupHQ).AIFollowup = game.Data.UnitObj(attackGroupHQ).AIFollowup Then
                                    If CorpsLandStrength(g) > CorpsLandStrength(g2) Then
                                        For i = 0 To game.Data.UnitCounter
                                            If game.Data.UnitObj(i).AIGroup = g2 And GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then
                                                If game.Data.UnitObj(i).X > -1 And game.Data.UnitObj(i).PreDef = -1 Then

                                                    ' The receiving group takes units only while
                                                    ' GetGroupUnits(g) is under 50,
                                                    ' or under 60 for TempCategory 2 and 3. The
                                                    ' count is re-read for each unit.
                                                    If GetGroupUnits(g) < 50 And Not (game.Data.UnitObj(i).TempCategory = 2 Or game.Data.UnitObj(i).TempCategory = 3) Then
                                                        ' The weaker group's leader stays with it when its
                                                        ' IsHQ is True. Every other member, including a
                                                        ' leader whose IsHQ is False, moves.
                                                        If i <> attackGroupHQ Or game.Data.UnitObj(attackGroupHQ).IsHQ = False Then

                                                            game.Data.UnitObj(i).AIGroup = g
                                                            ' TempGroup keeps the first group a unit came from.
                                                            ' Example: a unit moved from group 3 to group 1, and
                                                            ' later (when g is 4 and g2 is 1) on to group 4,
                                                            ' still shows 3.
                                                            If game.Data.UnitObj(i).TempGroup = -1 Then game.Data.UnitObj(i).TempGroup = g2
                                                            If tlog = True Then AddLog("TEMPORARILY TRANSFER " & game.Data.UnitObj(i).Name & ", ORIGNAL FROM= " & GroupName(game.Data.UnitObj(i).TempGroup) & ", NOW FROM " & GroupName(g2) & " TO " & GroupName(g))
                                                        End If
                                                    ElseIf GetGroupUnits(g) < 60 And (game.Data.UnitObj(i).TempCategory = 2 Or game.Data.UnitObj(i).TempCategory = 3) Then
                                                        If i <> attackGroupHQ Or game.Data.UnitObj(attackGroupHQ).IsHQ = False Then
                                                            game.Data.UnitObj(i).AIGroup = g
                                                            If game.Data.UnitObj(i).TempGroup = -1 Then game.Data.UnitObj(i).TempGroup = g2
                                                            If tlog = True Then AddLog("TEMPORARILY TRANSFER " & game.Data.UnitObj(i).Name & ", ORIGNAL FROM= " & GroupName(game.Data.UnitObj(i).TempGroup) & ", NOW FROM " & GroupName(g2) & " TO " & GroupName(g))
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next g2
        Next g

    End Sub

    ''' <summary>
    ''' Calls MakeTempMovementType for each unit with PreDef -1. With tlog set, it logs the unit
    ''' index, name, TempType and TempTypeRoad resolved through game.Data.TempString, and
    ''' TempTheater.
    ''' </summary>
    Public Sub MakeTempMovementTypes(ByVal tlog As Boolean)
        If tlog = True Then AddLog("MAKETEMPMOVEMENTTYPES")
        If tlog = True Then AddLog("")
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                MakeTempMovementType(i)
                If tlog = True Then
                    Dim temp As String
                    temp = Trim(Str(i)) & ", " & game.Data.UnitObj(i).Name
                    ' Type indices are looked up in TempString only when non-negative; -1 marks no
                    ' type and is written literally.
                    If game.Data.UnitObj(i).TempType > -1 Then
                        temp = temp & "TempType = " & game.Data.TempString(game.Data.UnitObj(i).TempType)
                    Else
                        temp = temp & "TempType = -1 "
                    End If
                    If game.Data.UnitObj(i).TempTypeRoad > -1 Then
                        temp = temp & ", TempTypeRoad = " & game.Data.TempString(game.Data.UnitObj(i).TempTypeRoad)
                    Else
                        temp = temp & ", TempTypeRoad = -1 "
                    End If
                    temp = temp & " TempTheater = " & Trim(Str(game.Data.UnitObj(i).TempTheater))
                    AddLog(temp)
                End If
            End If
        Next i
    End Sub


End Class
