' Carries out the AI's chosen actions for one operational group on the live game state.
' MaybeeExecuteAttackMarkers makes three passes in a fixed order (air, then artillery, then land)
' over pending attack markers. It re-scores each marker, gathers the units it needs and fights the
' battle through game.TempCombat. ExecuteBestMove then applies a planned move list one unit at a
' time, using a fresh MakeMovePrediction for each unit; both methods share the prediction results
' in game.EditObj.TempValue and TempCameFrom, and defending groups may then demolish bridges.
' GetSameCoordinateMarker finds the marker that sits on a unit's hex.
Partial Public Class NewAIClass

    ''' <summary>
    ''' Returns True if at least one battle was fought in any of the three passes. Air markers are
    ''' resolved first, then artillery, then land, so each later score is computed after the earlier
    ''' battles have already changed the map.
    ''' </summary>
    Function MaybeeExecuteAttackMarkers() As Boolean
        'executes attack markers IF they are of good value. 

        Dim i As Integer, AttackScore As Integer
        Dim AttackPos As Coordinate
        Dim NewString As String
        Dim k As Integer
        Dim EffectiveAttackTreshold As Integer
        Dim HqGroup As Integer
        Dim ReturnValue As Boolean

        ReturnValue = False
        For i = 0 To AirMarkerList.Counter
            ' Weight 1 marks a marker that is still pending, and Data3/Data4 hold the target hex;
            ' an air marker whose Data3 is -1 has no target and is passed over.
            If AirMarkerList.Weight(i) = 1 And AirMarkerList.Data3(i) > -1 Then
                ' The score is recomputed here rather than taken from the marker, because a battle
                ' earlier in this same call may have changed the situation; zero or a negative
                ' score skips the marker.
                AttackScore = Me.GetScoreForAirAttack(AirMarkerList.Data3(i), AirMarkerList.Data4(i), False, True)
                If AttackScore > 0 Then
                    ' A new combat object is built for each attack and set back to Nothing after
                    ' EndBattle, so no combat state carries over to the next marker.
                    game.TempCombat = New CombatClass(game, False)
                    'execute this marker
                    AttackPos.x = AirMarkerList.Data3(i)
                    AttackPos.y = AirMarkerList.Data4(i)
                    ' The shared temp unit list is replaced before each join, so participants from
                    ' a previous attack cannot leak into this one.
                    game.EditObj.TempUnitList = New UnitList
                    Me.JoinUnitsAirAttack(AttackPos.x, AttackPos.y, game.EditObj.TempUnitList)
                    AddLog("AIR ATTACK ON " + Str(AttackPos.x) + "," + Str(AttackPos.y) + " with points score = " + Str(AttackScore))
                    NewString = "PARTICIPANTS: "
                    ' Builds the comma-separated participant line for the log; the separator is
                    ' added before every name except the first.
                    For k = 0 To game.EditObj.TempUnitList.counter
                        If k > 0 Then
                            NewString = NewString + ", "
                        End If
                        NewString = NewString + game.Data.UnitObj(game.EditObj.TempUnitList.unr(k)).Name
                    Next k
                    Me.AddLog(NewString)
                    ' Init, DoBattle and EndBattle must run in this order for the battle to be
                    ' resolved and closed.
                    game.TempCombat.Init(AttackPos, 1, game.EditObj.TempUnitList, 14, False, False)
                    game.TempCombat.DoBattle()
                    game.TempCombat.EndBattle()
                    ReturnValue = True
                    game.TempCombat = Nothing
                    ' Temporary movement data is rebuilt after every battle, before the next
                    ' marker is scored.
                    Me.MakeTempMovementTypes(False)
                    'erase all other markers within same coordinate
                    For k = i To AirMarkerList.Counter
                        If AirMarkerList.Data3(k) = AirMarkerList.Data3(i) And AirMarkerList.Data4(k) = AirMarkerList.Data4(i) Then
                            AirMarkerList.Weight(k) = 0
                        End If
                    Next k
                End If
            End If
        Next i

        i = i
        ' The artillery pass follows the air pass step for step, with its own scoring and joining
        ' methods and no Data3 guard.
        For i = 0 To ArtMarkerList.Counter
            If ArtMarkerList.Weight(i) = 1 Then
                AttackScore = Me.GetScoreForArtAttack(ArtMarkerList.Data3(i), ArtMarkerList.Data4(i), False, True)
                If AttackScore > 0 Then
                    game.TempCombat = New CombatClass(game, False)
                    'execute this marker
                    AttackPos.x = ArtMarkerList.Data3(i)
                    AttackPos.y = ArtMarkerList.Data4(i)
                    game.EditObj.TempUnitList = New UnitList
                    Me.JoinUnitsArtilleryAttack(AttackPos.x, AttackPos.y, game.EditObj.TempUnitList)
                    AddLog("ARTILLERY ATTACK ON " + Str(AttackPos.x) + "," + Str(AttackPos.y) + " with points score = " + Str(AttackScore))
                    NewString = "PARTICIPANTS: "
                    For k = 0 To game.EditObj.TempUnitList.counter
                        If k > 0 Then
                            NewString = NewString + ", "
                        End If
                        NewString = NewString + game.Data.UnitObj(game.EditObj.TempUnitList.unr(k)).Name
                    Next k
                    Me.AddLog(NewString)
                    game.TempCombat.Init(AttackPos, 1, game.EditObj.TempUnitList, 11, False, False)
                    game.TempCombat.DoBattle()
                    game.TempCombat.EndBattle()
                    ReturnValue = True
                    game.TempCombat = Nothing
                    Me.MakeTempMovementTypes(False)
                    'erase all other markers within same coordinate
                    For k = i To ArtMarkerList.Counter
                        If ArtMarkerList.Data3(k) = ArtMarkerList.Data3(i) And ArtMarkerList.Data4(k) = ArtMarkerList.Data4(i) Then
                            ArtMarkerList.Weight(k) = 0
                        End If
                    Next k
                End If
            End If
        Next i

        ' Land markers must also clear a minimum-score threshold and need at least one joined unit
        ' before any battle is fought.
        For i = 0 To MarkerList.Counter
            If MarkerList.Weight(i) = 1 Then
                Me.AddLog("CHECK")
                AttackScore = Me.GetScoreForAttack(MarkerList.Data3(i), MarkerList.Data4(i), False, True)
                If AttackScore > 0 Then
                    Me.AddLog("REAL TRY")
                    ' The threshold starts from the class minimum and is lowered below only when
                    ' this AI is the attacker.
                    EffectiveAttackTreshold = Me.ATTACK_MINIMUM_ACTUAL_ATTACK
                    HqGroup = Me.GetGroupHQ(OpGroup)
                    If game.Data.UnitObj(HqGroup).AIAttackStyle = 1 Then
                        EffectiveAttackTreshold = Me.ATTACK_MINIMUM_ACTUAL_ATTACK
                    End If
                    If game.Data.UnitObj(HqGroup).AIAttackStyle = 3 Then
                        EffectiveAttackTreshold = Me.ATTACK_MINIMUM_ACTUAL_ATTACK
                    End If
                    If game.Data.UnitObj(HqGroup).Name = "X Corps" Then
                        HqGroup = HqGroup
                    End If
                    If Me.Attacker = True Then
                        ' Dividing by the square root of the group's top ratio, capped at 9,
                        ' lowers the threshold by at most a factor of 3. Example: threshold 100
                        ' with ratio 4 gives 100/2 = 50, then 45 after the 0.9 step; a ratio of 16
                        ' is capped at 9, giving 100/3, stored as 33, then 29.7, stored as 30.
                        If CorpsTopRatio(OpGroup) > 1 Then
                            EffectiveAttackTreshold = EffectiveAttackTreshold / System.Math.Sqrt(System.Math.Min(9, Me.CorpsTopRatio(OpGroup)))
                        End If
                        EffectiveAttackTreshold = EffectiveAttackTreshold * 0.9
                    End If
                    If AttackScore >= EffectiveAttackTreshold Then
                        game.TempCombat = New CombatClass(game, False)
                        'execute this marker
                        AttackPos.x = MarkerList.Data3(i)
                        AttackPos.y = MarkerList.Data4(i)
                        game.EditObj.OrderType = 2
                        game.EditObj.TempUnitList = New UnitList
                        Me.JoinUnitsInLandAttack(AttackPos.x, AttackPos.y, game.EditObj.TempUnitList)
                        ' A counter of -1 means no unit could join. In that case no battle is
                        ' fought and the marker keeps weight 1.
                        If game.EditObj.TempUnitList.counter > -1 Then
                            Me.AddLog("ATTACK ON " + Str(AttackPos.x) + "," + Str(AttackPos.y) + " with points score = " + Str(AttackScore))
                            NewString = "PARTICIPANTS: "
                            For k = 0 To game.EditObj.TempUnitList.counter
                                If k > 0 Then
                                    NewString = NewString + ", "
                                End If
                                NewString = NewString + game.Data.UnitObj(game.EditObj.TempUnitList.unr(k)).Name
                            Next k
                            Me.AddLog(NewString)
                            game.TempCombat.Init(AttackPos, 1, game.EditObj.TempUnitList, CombatClass.CombatTypeEnum.IsAttack, False, False)
                            game.TempCombat.DoBattle()
                            game.TempCombat.EndBattle()
                            ReturnValue = True
                            game.TempCombat = Nothing
                            Me.MakeTempMovementTypes(False)
                            'erase all other markers within same coordinate
                            For k = i To MarkerList.Counter
                                If MarkerList.Data3(k) = MarkerList.Data3(i) And MarkerList.Data4(k) = MarkerList.Data4(i) Then
                                    MarkerList.Weight(k) = 0
                                End If
                            Next k
                        End If
                    End If
                End If
            End If
        Next i
        ' ReturnValue only ever goes from False to True, so the result says whether any pass
        ' fought a battle.
        MaybeeExecuteAttackMarkers = ReturnValue
    End Function

    ''' <summary>
    ''' Each TempMove entry with weight 1 or more names a move-matrix row in Data1 (-1 for none), a
    ''' marker index in Data2 and a target hex in Data3/Data4. The unit is moved toward the farthest
    ''' point along its planned path that the current prediction can reach.
    ''' </summary>
    Sub ExecuteBestMove(ByRef TempMove As SimpleList, ByVal IsSimulation As Boolean)
        Dim u As Integer 'index for units
        Dim i As integer 'index for hexes
        Dim k As Integer ' dummy index
        Dim p As Integer, order As Integer
        Dim m As Integer
        Dim tu As Integer
        Dim tx As Integer, ty As Integer
        Dim tx2 As Integer, ty2 As Integer
        Dim Myy As integer
        Dim ch2 As sCoordinate
        Dim ch As Coordinate
        Dim ReturnValue As Boolean
        Dim blowside As integer

        ' TempX/TempY are set to -1 for every unit before any move is made.
        For u = 0 To game.Data.UnitCounter
            game.Data.UnitObj(u).TempX = -1
            game.Data.UnitObj(u).TempY = -1
        Next u
        For i = 0 To TempMove.Counter
            If TempMove.Weight(i) >= 1 Then
                k = TempMove.Data1(i)
                If k > -1 Then
                    tu = Me.MoveMatrixUnit(k)
                    order = 0
                    ' Each entry runs the order loop 0 to 2, but its unit qualifies in at most one
                    ' pass: HQs at 0, categories 3, 2 and 5 at 1, and categories 1, 4 and 0 or
                    ' below at 2. Any other category is never moved. The loop sits inside the
                    ' entry loop, so it sets the order of checks for a single unit, not the order
                    ' across units.
                    Do
                        ReturnValue = False
                        If order = 0 And game.Data.UnitObj(tu).IsHQ = True Then
                            ReturnValue = True
                        End If
                        If order = 1 And game.Data.UnitObj(tu).TempCategory = 3 Then
                            ReturnValue = True
                        End If
                        If order = 1 And game.Data.UnitObj(tu).TempCategory = 2 Then
                            ReturnValue = True
                        End If
                        If order = 1 And game.Data.UnitObj(tu).TempCategory = 5 Then
                            ReturnValue = True
                        End If
                        If order = 2 And game.Data.UnitObj(tu).TempCategory = 1 Then
                            ReturnValue = True
                        End If
                        If order = 2 And game.Data.UnitObj(tu).TempCategory = 4 Then
                            ReturnValue = True
                        End If
                        If order = 2 And game.Data.UnitObj(tu).TempCategory <= 0 Then
                            ReturnValue = True
                        End If
                        If order > 0 And game.Data.UnitObj(tu).IsHQ = True Then
                            ReturnValue = False
                        End If
                        If ReturnValue = True Then
                            tx = game.Data.UnitObj(tu).X
                            ty = game.Data.UnitObj(tu).Y
                            tx2 = TempMove.Data3(i)
                            ty2 = TempMove.Data4(i)
                            ' Strategic non-air, non-HQ units that can be transferred have their
                            ' target swapped for the hex returned by GetCloseFriendlyRoadHex, but
                            ' only if that hex is on the map.
                            If game.Data.UnitObj(tu).TempStrategic = True Then
                                If game.Data.UnitObj(tu).TempCategory <> 3 And game.Data.UnitObj(tu).IsHQ = False Then
                                    If Me.CanBeStrategiclyTransferred(tu) = True Then
                                        ch = Me.GetCloseFriendlyRoadHex(game.Data.UnitObj(tu).X, game.Data.UnitObj(tu).Y, 4, k)
                                        If ch.onmap = True Then
                                            tx2 = ch.x
                                            ty2 = ch.y
                                        End If
                                    End If
                                End If
                            End If
                            If game.Data.UnitObj(tu).IsHQ = True Then
                                tu = tu
                            End If
                            ' Air units ignore Data3/Data4. Their destination is read from the air
                            ' marker at index Data2(i), and they move only if that hex differs
                            ' from where they stand and the fresh prediction costs it below 9999.
                            If game.Data.UnitObj(tu).TempCategory = 3 Then
                                m = Me.AirMarkerList.Data1(TempMove.Data2(i))
                                ty2 = Me.AirMarkerList.Data2(TempMove.Data2(i))
                                If tx <> m Or ty <> ty2 Then
                                    ' This prediction fills TempValue(0) with costs and
                                    ' TempCameFrom(0) with back links from the unit's current hex.
                                    ' Both the air and ground branches read these results straight
                                    ' after.
                                    game.HandyFunctionsObj.MakeMovePrediction(tu, game.Data.UnitObj(tu).X, game.Data.UnitObj(tu).Y, 0, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1, False, False)
                                    If game.EditObj.TempValue(0).Value(m, ty2) < 9999 Then
                                        Me.AddLog("AIR MOVING " + game.Data.UnitObj(tu).Name + " TO <" + Str(m) + "," + Str(ty2) + ">")
                                        game.ProcessingObj.ExecuteMovement(tu, tx, ty, 0, m, ty2, 0, False, False)
                                    End If
                                End If
                            Else
                                m = 0
                                ' 9999 or more in the planned move matrix means the target was
                                ' judged unreachable, so the unit is only logged, at the Else
                                ' branch.
                                If Me.MoveMatrix(k, tx2, ty2) < 9999 Then
                                    game.HandyFunctionsObj.MakeMovePrediction(tu, game.Data.UnitObj(tu).X, game.Data.UnitObj(tu).Y, 0, True, False, False, False, False, 0, False, True, False, False, False, False, False, -1, False, False)
                                    If tx <> tx2 Or ty <> ty2 Then
                                        ' Walks back from the planned target along the move
                                        ' matrix's came-from links until it reaches a hex with an
                                        ' on-map came-from in the fresh prediction, or the unit's
                                        ' own hex. Example: with plan A→B→C→D and a prediction
                                        ' that only reaches B, D and C are passed over and the
                                        ' unit is sent to B.
                                        Do Until game.EditObj.TempCameFrom(0).Value(tx2, ty2).onmap = True Or (tx = tx2 And ty = ty2)
                                            m = m + 1
                                            ch2 = Me.MoveMatrixCameFrom(k, tx2, ty2)
                                            ch.x = ch2.x
                                            ch.y = ch2.y
                                            ch.onmap = ch2.onmap
                                            ' A (0,0) hex that points back to (0,0) would loop
                                            ' forever, and the 200-step cap bounds every other
                                            ' walk.
                                            If tx2 = 0 And ty2 = 0 And ch.x = 0 And ch.y = 0 Then
                                                Exit Do
                                            End If
                                            tx2 = ch.x
                                            ty2 = ch.y
                                            If m > 199 Then
                                                Exit Do
                                            End If
                                        Loop
                                        ' If the walk ended on the unit's own hex, nothing is
                                        ' executed.
                                        If tx <> tx2 Or ty <> ty2 Then
                                            If game.EditObj.TempValue(0).Value(tx2, ty2) < 9999 Then
                                                Me.AddLog("MOVING " + game.Data.UnitObj(tu).Name + " TO <" + Str(tx2) + "," + Str(ty2) + ">")
                                                game.ProcessingObj.ExecuteMovement(tu, tx, ty, 0, tx2, ty2, 0, False, False)
                                                If game.Data.MapObj(0).HexObj(tx2, ty2).UnitCounter > 15 Then
                                                End If
                                            End If
                                            ' An engineer that really reached its stopping hex may
                                            ' then build toward the hex stored in its engineer
                                            ' marker, taken from index Data2(i).
                                            If game.Data.UnitObj(tu).X = tx2 And game.Data.UnitObj(tu).Y = ty2 And game.Data.UnitObj(tu).TempCategory = 4 And Me.EngineerMarkerList.Counter > -1 Then
                                                game.HandyFunctionsObj.InfraHexHighlight(tx2, ty2, 0, tu)
                                                m = Me.EngineerMarkerList.Data3(TempMove.Data2(i))
                                                Myy = Me.EngineerMarkerList.Data4(TempMove.Data2(i))
                                                If m > -1 Then
                                                    ' HexFacing returns a 1-based side, so 1 is
                                                    ' subtracted to get the 0-based side index. A result
                                                    ' below 0 blocks the build.
                                                    p = game.HandyFunctionsObj.HexFacing(tx2, ty2, 0, m, Myy, 0) - 1
                                                    ' InfraHexHighlight runs first, and BuildInfra is
                                                    ' called only when its TempValue at the marker hex
                                                    ' is 0.
                                                    If game.EditObj.TempValue(0).Value(m, Myy) = 0 And p >= 0 Then
                                                        game.ProcessingObj.BuildInfra(tu, tx2, ty2, 0, p)
                                                        Me.AddLog("ENGINEER " + game.Data.UnitObj(tu).Name + " BUILD BRIDGE FROM <" + Str(tx2) + "," + Str(ty2) + "> to <" + Str(m) + "," + Str(Myy))
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    Me.AddLog(game.Data.UnitObj(tu).Name + " DID NOT MOVE. Because move prognosis thinks it can never reach that point. ")
                                End If
                            End If
                        End If
                        order = order + 1
                    Loop Until order > 2
                End If
            End If
        Next i
        ' Only a defending AI checks bridge demolitions. A unit qualifies only if PreDef is -1, it
        ' belongs to the regime whose turn it is and to this group, it has attack style 1 and
        ' category 1 or 4, it has no AIAttack set and it stands in a narrow area above 0.
        If Attacker = False Then
            'check bridge blowups
            For u = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(u).PreDef = -1 Then
                    If game.Data.UnitObj(u).Regime = game.Data.Turn And OpGroup = game.Data.UnitObj(u).AIGroup Then
                        If game.Data.UnitObj(u).AIAttackStyle = 1 And (game.Data.UnitObj(u).TempCategory = 1 Or game.Data.UnitObj(u).TempCategory = 4) Then
                            'get area
                            i = Me.AreaMatrixNarrow(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y)
                            If i > 0 And game.Data.UnitObj(u).AIAttack = -1 Then
                                If Me.AreaBridges(i).Counter > -1 Then
                                    ' Each AreaBridges entry holds the two ends of a crossing in
                                    ' Data1/Data2 and Data3/Data4, with the area across in Id. An
                                    ' Id of 0 or less is skipped.
                                    For k = 0 To Me.AreaBridges(i).Counter
                                        p = Me.AreaBridges(i).Id(k)
                                        If p > 0 Then
                                            ' The unit must stand on one end of the crossing, and
                                            ' the centre hex of the area across must belong to a
                                            ' hostile regime.
                                            If Me.AreaBridges(i).Data1(k) = game.Data.UnitObj(u).X And Me.AreaBridges(i).Data2(k) = game.Data.UnitObj(u).Y Or Me.AreaBridges(i).Data3(k) = game.Data.UnitObj(u).X And Me.AreaBridges(i).Data4(k) = game.Data.UnitObj(u).Y Then
                                                If game.HandyFunctionsObj.IsHostileNotSelf2(Me.GetGameDataTurn, Me.GetRegime(game.Data.MapObj(0).HexObj(Me.AreaCenter(p).x, Me.AreaCenter(p).y).Regime)) = True Then
                                                    game.EditObj.OrderX = game.Data.UnitObj(u).X
                                                    game.EditObj.OrderY = game.Data.UnitObj(u).Y
                                                    ' The far end is whichever end the unit is not
                                                    ' standing on, and the demolition faces toward it.
                                                    If Me.AreaBridges(i).Data1(k) = game.Data.UnitObj(u).X And Me.AreaBridges(i).Data2(k) = game.Data.UnitObj(u).Y Then
                                                        tx2 = Me.AreaBridges(i).Data3(k)
                                                        ty2 = Me.AreaBridges(i).Data4(k)
                                                    Else
                                                        tx2 = Me.AreaBridges(i).Data1(k)
                                                        ty2 = Me.AreaBridges(i).Data2(k)
                                                    End If
                                                    ' As with the engineer build, HexFacing is 1-based,
                                                    ' and a negative side skips the attempt.
                                                    blowside = Me.game.HandyFunctionsObj.HexFacing(game.EditObj.OrderX, game.EditObj.OrderY, 0, tx2, ty2, 0) - 1
                                                    If blowside >=0 Then 
                                                        ' The blow is tried only if a bridge exists on that
                                                        ' side and rule variables 505 and 809 are both 0.
                                                        If game.Data.MapObj(0).HexObj(game.EditObj.OrderX, game.EditObj.OrderY).Bridge(blowside) = True And game.Data.RuleVar(505) = 0 And game.Data.RuleVar(809) = 0 Then
                                                            Me.AddLog("BLOW BRIDGE ATTEMPT TOWARDS " + Str(tx2) + "," + Str(ty2))
                                                        game.ProcessingObj.BlowBridge(u, game.EditObj.OrderX, game.EditObj.OrderY, 0, blowside)
                                                        End If
                                                    End If
                                                    ' OrderX/OrderY hold the unit's hex only during the
                                                    ' attempt and are reset to -1 afterwards, whether or
                                                    ' not a bridge was blown.
                                                    game.EditObj.OrderX = -1
                                                    game.EditObj.OrderY = -1
                                                End If
                                            End If
                                        End If
                                    Next k
                                End If
                            End If
                        End If
                    End If
                End If
            Next u
        End If
    End Sub

    ''' <summary>
    ''' The list is scanned from index 0, so the lowest matching index wins. Both branches return as
    ''' soon as Data1/Data2 equal the unit's position, so the result depends only on that match. An
    ''' empty list (Counter -1) returns -1.
    ''' </summary>
    Function GetSameCoordinateMarker(ByVal unr As Integer, tlist As SimpleList) As Integer
        'returns the first marker with the same coordinate as a unit, -1 if none
        Dim i As Integer

        For i = 0 To tlist.Counter
            If (tlist.Weight(i) = 5 Or tlist.Data3(i) = -1) And (tlist.Data1(i) = game.Data.UnitObj(unr).X And tlist.Data2(i) = game.Data.UnitObj(unr).Y) Then
                Return i
            ElseIf (tlist.Data1(i) = game.Data.UnitObj(unr).X And tlist.Data2(i) = game.Data.UnitObj(unr).Y) Then
                Return i
            End If
        Next i
        Return -1
    End Function

End Class
