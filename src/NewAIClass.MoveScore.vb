' Scores one candidate move for the AI group OpGroup and supplies helper counts and averages used
' in that scoring. GetMoveScore first projects each unit in the move matrix onto the hex it can
' actually reach this turn and writes that hex to TempX/TempY. It then sums weighted component
' scores on a base of 5000: hex occupation, attacks, moving in, counter attacks, counter moves,
' its own encirclement, entrenchment, enemy encirclement, the full advance matrix and reconquests.
' Weights depend on the group HQ's AIAttackStyle, and a RuleVar can override each one.
' GetEnemyEncircledScore walks enemy supply paths back over the TempOwner and TempCounterOwner
' maps, so those maps and the supply matrices must be filled before scoring.
Option Strict Off
Option Explicit On
Partial Public Class NewAIClass
    ''' <summary>
    ''' Corners of the window scanned by the full advance matrix step; when both x values are 0,
    ''' AAM2 is widened to the whole map.
    ''' </summary>
    Public AAM1 As Coordinate
    Public AAM2 As Coordinate


    ''' <summary>
    ''' TempMove entries with Weight &gt;= 1 give a move matrix slot in Data1 and a target hex in
    ''' Data3/Data4. The result is 5000 plus every component; quicktest skips counter attack,
    ''' counter move, own encirclement, enemy encirclement and the full advance matrix, but still
    ''' runs occupation, attack, moving in, entrench and reconquest scoring.
    ''' </summary>
    Public Function GetMoveScore(ByVal TempMove As SimpleList, ByVal MakeLog As Boolean, Optional ByVal quicktest As Boolean = False) As Integer
        Dim i, j, k, kj, jj, counter, id, u, b, b1, t, counter2, t2, b2, beststart, powerpts As Integer
        Dim prop As Single
        Dim movescore(3) As Integer
        Dim u2 As Coordinate
        Dim scoord As sCoordinate
        Dim importance, totscore, killsscore, attacktype, casualties, attackunitscore, attackhexscore, attackroll, defroll As Integer
        Dim tempscore, defensescore, defenserating, defensechance, attackrating, attackchance As Integer

        ' The ratio is logged only when OpGroup is a valid index, because the array may be grown
        ' further down.
        If OpGroup <= CorpsTopRatio.GetUpperBound(0) Then
            If quicktest = True Then
                If MakeLog = True Then
                    AddLog("***QUICK TEST SCORING MOVE***")
                    AddLog("CORPSRATIO = " & Str(CorpsTopRatio(OpGroup)))
                End If
            Else
                If MakeLog = True Then
                    AddLog("***SCORING MOVE***")
                    AddLog("CORPSRATIO = " & Str(CorpsTopRatio(OpGroup)))
                End If
            End If
        End If

        'Pass A: set absolute basics and calc move, ignore enemy units, influence of temp HQ not yet added
        '--------------------------------------------------------------------------------------------------

        'SET LOCATIONS TO TEMP UNITS===========================================
        For id = 0 To game.Data.UnitCounter
            ' -1 marks a unit with no projected or intended hex, so units outside this move keep
            ' no stale positions from an earlier scoring call.
            game.Data.UnitObj(id).TempX = -1
            game.Data.UnitObj(id).TempY = -1
            game.Data.UnitObj(id).FinalX = -1
            game.Data.UnitObj(id).FinalY = -1
        Next

        ' TempSlot maps each unit back to its move matrix slot.
        For id = 1 To MoveMatrixCounter
            game.Data.UnitObj(MoveMatrixUnit(id)).TempSlot = id
        Next

        'ASSIGN UNITS======================================================================
        For id = 1 To MoveMatrixCounter
            beststart = -1
            ' Only the first active entry for this slot is used; later entries for the same slot
            ' are ignored.
            For counter = 0 To TempMove.Counter
                If TempMove.Weight(counter) >= 1 Then
                    If id = TempMove.Data1(counter) Then
                        beststart = counter
                        Exit For
                    End If
                End If
            Next
            ' beststart stays -1 when no entry exists, and the unit is then treated as staying on
            ' its own hex.
            counter = beststart
            u = MoveMatrixUnit(id)
            game.Data.UnitObj(u).TempSlot = id

            ' The unit's lowest AP is the budget compared against MoveMatrix path costs.
            t = game.HandyFunctionsObj.GetLowestAp(u, False)
            b = game.Data.UnitObj(u).X
            b1 = game.Data.UnitObj(u).Y

            If counter = -1 Then
                t2 = b
                b2 = b1
            Else
                t2 = TempMove.Data3(counter)
                b2 = TempMove.Data4(counter)
            End If

            'STAY
            If game.Data.UnitObj(u).FinalX = -1 Then
                ' FinalX/FinalY keep the intended target before it is cut back to what the unit
                ' can reach; it is set only while still -1.
                game.Data.UnitObj(u).FinalX = t2
                game.Data.UnitObj(u).FinalY = b2
            End If

            ' Category 3 units move all or nothing: they either reach the target or stay. Other
            ' units are cut back along the path, so an unreachable target does not cancel the
            ' whole move.
            If game.Data.UnitObj(u).TempCategory = 3 Then
                If t >= (MoveMatrix(id, t2, b2)) Then
                    'stay, can reach move from here
                Else
                    t2 = b
                    b2 = b1
                End If
            Else
                ' A cost of 9999 marks an unreachable hex, and the unit then stays put.
                If MoveMatrix(id, t2, b2) = 9999 Then
                    t2 = b
                    b2 = b1
                Else
                    ' Steps back along MoveMatrixCameFrom until the cost fits the AP. For example,
                    ' with 20 AP, a target costing 30 and a predecessor costing 18, the unit stops
                    ' on the predecessor; the walk also ends on the start hex.
                    Do While (t < (MoveMatrix(id, t2, b2)) And Not (b = t2 And b1 = b2))
                        scoord = MoveMatrixCameFrom(id, t2, b2)
                        u2.x = scoord.x
                        u2.y = scoord.y
                        u2.onmap = scoord.onmap
                        ' A predecessor off the map breaks the chain, so the unit falls back to
                        ' its start hex instead of a partial path.
                        If u2.onmap = False Then
                            t2 = b
                            b2 = b1
                            Exit Do
                        Else
                            t2 = u2.x
                            b2 = u2.y
                        End If
                    Loop
                End If
            End If

            'OPPORTUNITY TO MAKE THE MOVE STRATEGIC IF POSSIBLE======================================
            If game.HandyFunctionsObj.HasHexRoad(t2, b2, 0) = False Then
                ' When the projected hex has no road, a non-HQ unit marked TempStrategic that can
                ' be strategically transferred is sent to its nearest road hex from
                ' MoveMatrixCloseRoad instead, if one is on the map.
                If game.Data.UnitObj(u).TempStrategic = True Then
                    If Not game.Data.UnitObj(u).IsHQ Then
                        If CanBeStrategiclyTransferred(u) Then
                            u2 = MoveMatrixCloseRoad(id)
                            If u2.onmap Then
                                t2 = u2.x
                                b2 = u2.y
                                If MakeLog = True Then AddLog("OVERRULE TO " & Str(u2.x) & "," & Str(u2.y))
                            Else
                                If MakeLog = True Then AddLog("CANT FIND OVERRULE")
                            End If
                        End If
                    End If
                End If
            End If

            ' The projected hex is what later scoring reads, including the unit-based full advance
            ' matrix step below.
            game.Data.UnitObj(u).TempX = t2
            game.Data.UnitObj(u).TempY = b2
            If MakeLog = True Then AddLog(game.Data.UnitObj(u).Name & " PROJECTED TO REACH " & Str(t2) & "," & Str(b2))

            'ASSIGN THE UNIT A PURPOSE========================================================
            If Not (game.Data.UnitObj(u).TempX = game.Data.UnitObj(u).X And game.Data.UnitObj(u).TempY = game.Data.UnitObj(u).Y) Then
                j = TempMove.FindNr(-1, id, -1, -1, -1, -1)
                If j = -1 Then
                    j = j
                End If
            End If
        Next

        'ADD UP POINTS=================================================================
        totscore = 5000
        ' Hex occupation is added unweighted to the 5000 base.
        tempscore = GetScoreForHexOccupationAndHQ2(TempMove, MakeLog)
        totscore += tempscore
        If MakeLog = True Then AddLog("***Score after Hex Occupation scores added = " & Str(totscore))

        '2: ATTACK SCORE=================================================================
        tempscore = GetScoreForAttacks(True, MakeLog)
        ' id now holds the group HQ; its AIAttackStyle selects the weight set for every component
        ' below.
        id = GetGroupHQ(OpGroup)
        If game.Data.UnitObj(id).AIAttackStyle = 3 Then
            prop = 1.25
            ' Attack weight is 1.25, scaled by RuleVar as a percent when it is positive. For
            ' example, RuleVar(367) = 80 gives 1.25 × 0.8 = 1.0.
            If game.Data.RuleVar(367) > 0 Then
                prop = prop * (game.Data.RuleVar(367) / 100)
            End If
            tempscore = CInt(tempscore * prop)
        Else
            prop = 1.25
            If game.Data.RuleVar(368) > 0 Then
                prop = prop * (game.Data.RuleVar(368) / 100)
            End If
            tempscore = CInt(tempscore * prop)
        End If

        ' Only positive attack scores are reduced for AP that is not free. For example, a score of
        ' 400 in round 1 with 60 free AP gives 200 + 0.5 × 400 × 0.6 = 320. Free AP above 100
        ' counts as 100.
        If tempscore > 0 Then
            If MakeLog = True Then AddLog("Attack score = " & Str(tempscore))
            If MoveAndAttackRound = 1 Then
                tempscore = CInt(tempscore * 0.5 + 0.5 * tempscore * (Math.Min(100, GetFreeAP(True)) / 100)) 'already 50% free, try to get at least 75%
            ElseIf MoveAndAttackRound = 2 Then
                tempscore = CInt(tempscore * 0.75 + 0.25 * tempscore * (Math.Min(100, GetFreeAP(True)) / 100)) 'already 75% free, try to get at least full free
            Else
                tempscore = tempscore
            End If
            If MakeLog = True Then AddLog("***AttackScore Modified for free Ap = " & Str(tempscore))
        End If
        totscore += tempscore
        If MakeLog = True Then AddLog("***Score after Attack scores added = " & Str(totscore))

        'MOVING IN SCORE=============================================================
        tempscore = GetScoreForMovingIn(TempMove, MakeLog)

        ' Moving in counts at 10%, or 20% for style 3, scaled by RuleVar percent when positive.
        ' For example, 500 becomes 50 for a non-style-3 group.
        If game.Data.UnitObj(id).AIAttackStyle <> 3 Then
            prop = 0.1
            If game.Data.RuleVar(369) > 0 Then prop = prop * game.Data.RuleVar(369) / 100
            tempscore = CInt(tempscore * prop)
        Else
            prop = 0.2
            If game.Data.RuleVar(370) > 0 Then prop = prop * game.Data.RuleVar(370) / 100
            tempscore = CInt(tempscore * prop)
        End If

        totscore += tempscore
        If MakeLog = True Then AddLog("***Score after for [moving in] scores added = " & Str(totscore))

        '3: CQ SCORE==============================================================
        ReDim CounterAttackPossible(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ' The counter attack map is reallocated and cleared by the ReDim before every score, even
        ' in a quick test.
        If quicktest = False Then
            ' With a zero RuleVar, style 3 weights counter attack risk at 1.25 and other styles
            ' leave it unchanged; any nonzero RuleVar replaces the default as a percent.
            tempscore = GetCounterAttackScore(TempMove, MakeLog)
            If game.Data.UnitObj(id).AIAttackStyle = 3 Then
                If game.Data.RuleVar(371) = 0 Then
                    tempscore = CInt(tempscore * 1.25)
                Else
                    tempscore = CInt(tempscore * game.Data.RuleVar(371) / 100)
                End If
            Else
                If game.Data.RuleVar(372) = 0 Then
                    tempscore = tempscore
                Else
                    tempscore = CInt(tempscore * game.Data.RuleVar(372) / 100)
                End If
            End If


            ' ReDim Preserve keeps existing ratios, and any new entries start at 0, so the index
            ' OpGroup is valid below.
            If GroupCounter > CorpsTopRatio.GetUpperBound(0) Then
                ReDim Preserve CorpsTopRatio(GroupCounter)
            End If
            ' A strong group fears counter attacks less. A ratio of 4 halves the penalty: 300 / √4
            ' = 150. Option Strict Off lets this Double round back into the Integer.
            If CorpsTopRatio(OpGroup) > 1 Then
                tempscore = tempscore / Math.Sqrt(CorpsTopRatio(OpGroup))
            End If

            totscore -= tempscore
            If MakeLog = True Then AddLog("***Score after [counter attack score] subtracted = " & Str(totscore))
        End If


        '4: COUNTER MOVE SCORE====================================================
        'How valuable is it for AI army to make a move just before enemy improves his position due to a move?
        '(the move that is being scored can function as such a move itself)

        If quicktest = False Then
            tempscore = GetCounterMoveScore(TempMove, MakeLog)
            ' The counter move penalty is divided by √(2 × ratio), but never by less than 1. A
            ' ratio of 8 quarters it (√16 = 4), while a ratio of 0.3 leaves it unchanged.
            tempscore = CInt(tempscore / Math.Max(1, Math.Sqrt(2 * CorpsTopRatio(OpGroup))))

            ' The style 3 default halves this penalty. Here any nonzero RuleVar, including a
            ' negative one, overrides the default as a percent.
            If game.Data.UnitObj(id).AIAttackStyle = 3 Then
                If (game.Data.RuleVar(373) = 0) Then
                    tempscore = CInt(tempscore / 2)
                Else
                    tempscore = CInt(tempscore * game.Data.RuleVar(373) / 100)
                End If
            Else
                If (game.Data.RuleVar(374) = 0) Then
                    tempscore = tempscore
                Else
                    tempscore = CInt(tempscore * game.Data.RuleVar(374) / 100)
                End If
            End If

            totscore -= tempscore
            If MakeLog = True Then AddLog("***Score after [counter move score] subtracted = " & Str(totscore))
        End If


        '4B: Fear of being encircled

        If quicktest = False Then
            ' The risk of our own units being encircled is subtracted, scaled only when the
            ' style's RuleVar is nonzero.
            tempscore = GetOurSelvesEncircledScore(TempMove, MakeLog, False)
            If tempscore > 0 Then tempscore = tempscore

            If game.Data.UnitObj(id).AIAttackStyle = 3 Then
                If (game.Data.RuleVar(375) = 0) Then
                    tempscore = tempscore
                Else
                    tempscore = CInt(tempscore * game.Data.RuleVar(375) / 100)
                End If
            Else
                If (game.Data.RuleVar(376) = 0) Then
                    tempscore = tempscore
                Else
                    tempscore = CInt(tempscore * game.Data.RuleVar(376) / 100)
                End If
            End If

            totscore -= tempscore
            If MakeLog = True Then AddLog("***Score after [GetOurselvesEncircled] subtracted = " & Str(totscore))
        End If


        '5: ENTRENCHING SCORE ====================================================
        If MovingIn = False Then
            ' Entrenchment is skipped while MovingIn is set, and it runs even in quick tests.
            tempscore = GetScoreForEntrench(TempMove, MakeLog)
            totscore += tempscore
            If MakeLog = True Then AddLog("***Score after Entrench added = " & Str(totscore))
        End If


        '6: ENCIRCLEMENT SCORE ==================================================
        If quicktest = False Then
            ' By default both styles count enemy encirclement at a quarter, so 800 becomes 200,
            ' unless the RuleVar gives a percent.
            tempscore = GetEnemyEncircledScore(TempMove, MakeLog)

            If game.Data.UnitObj(id).AIAttackStyle = 3 Then
                If (game.Data.RuleVar(380) = 0) Then
                    tempscore = CInt(tempscore / 4)
                Else
                    tempscore = CInt(tempscore * game.Data.RuleVar(380) / 100)
                End If
            Else
                If (game.Data.RuleVar(381) = 0) Then
                    tempscore = CInt(tempscore / 4)
                Else
                    tempscore = CInt(tempscore * game.Data.RuleVar(381) / 100)
                End If
            End If

            If MakeLog = True Then AddLog(" encircle enemy /4 = " & Str(tempscore))

            totscore += tempscore
            If MakeLog = True Then AddLog("***Score after [GetEnemyEncircled] added = " & Str(totscore))
        End If


        'FULL ADVANCE MATRIX
        'Now that all units have assigned a purpose, zoom out a little bit
        'ONLY DONE FOR BLITZ STYLE AI ARMIES, AS THE ADVANCE WILL BE PRETTY
        'MUCH ONE DUMB SHOVE (though could be intercepted by counterattack... hmm... )
        Dim totstartadvvalue As Integer = 0
        Dim totnewadvvalue As Integer = 0
        Dim totadvvalue As Integer = 0
        Dim highestadvvalue As Integer = 0
        Dim unitcounter As Integer = 0

        ' The advance matrix step runs only for style 3 groups whose regime has a ProdBonus of at
        ' least 100.
        If quicktest = False Then
            If game.Data.UnitObj(id).AIAttackStyle = 3 And (game.Data.RegimeObj(GetRegime(game.Data.Turn)).ProdBonus >= 100) Then
                'Although supplied needed to reach the hexes, as long as we know we're dealing with at most 100% prodbonus we need not consider this

                'Calculate values
                If AAM1.x = 0 And AAM2.x = 0 Then
                    ' AAM1 keeps its own y; only AAM2 is widened to the map edges.
                    AAM2.x = game.Data.MapObj(0).MapWidth
                    AAM2.y = game.Data.MapObj(0).MapHeight
                End If

                ' Start value sums hexes the regime holds now. New value sums hexes it holds in
                ' both TempOwner and TempCounterOwner after the move and any counter. Total and
                ' highest cover every hex in the window.
                For kj = AAM1.x To AAM2.x
                    For jj = AAM1.y To AAM2.y
                        If GetRegime(game.Data.MapObj(0).HexObj(kj, jj).Regime) = GetGameDataTurn Then totstartadvvalue += FullAdvanceMatrix(kj, jj)
                        If GetRegime(TempOwner(kj, jj)) = GetGameDataTurn And TempCounterOwner(kj, jj) = GetGameDataTurn Then totnewadvvalue += FullAdvanceMatrix(kj, jj)
                        totadvvalue += FullAdvanceMatrix(kj, jj)
                        If FullAdvanceMatrix(kj, jj) > highestadvvalue Then highestadvvalue = FullAdvanceMatrix(kj, jj)
                    Next
                Next

                'calculate score for change in hex values
                powerpts = game.HandyFunctionsObj.GetGroupPowerPoints(id)
                ' The stake is 13 × group power points, capped at the current total and never
                ' below 0. For example, 300 points gives 3900, which is capped to 3000 if totscore
                ' is 3000.
                powerpts = powerpts * 13
                If powerpts > totscore Then powerpts = Math.Max(0, totscore)
                If MakeLog = True Then AddLog("Full Matrix score. Hexes. Started with " & Str(totstartadvvalue) & ", Ended with " & Str(totnewadvvalue) & " of total " & Str(totadvvalue))

                ' By default the change is worth 15% of the stake times the gained or lost share
                ' of window value. For example, stake 3900, start 200, new 260 and total 1000 give
                ' 3900 × 0.15 × 0.06 ≈ 35. A zero total skips the step, which avoids dividing by
                ' zero.
                If game.Data.RuleVar(383) = 0 And totadvvalue > 0 Then
                    'maximum = steal 15% of the unit's value if all hexes are dropped. (Don't want to swallow the whole hex)
                    If totstartadvvalue > totnewadvvalue Then
                        totscore += CInt(-1 * powerpts * 0.15 * ((totstartadvvalue - totnewadvvalue) / totadvvalue))
                    ElseIf totnewadvvalue > totstartadvvalue Then
                        totscore += CInt(1 * powerpts * 0.15 * ((totnewadvvalue - totstartadvvalue) / totadvvalue))
                    End If
                ElseIf totadvvalue > 0 Then
                    If totstartadvvalue > totnewadvvalue Then
                        totscore += CInt(-1 * powerpts * (game.Data.RuleVar(383) / 100) * ((totstartadvvalue - totnewadvvalue) / totadvvalue))
                    ElseIf totnewadvvalue > totstartadvvalue Then
                        totscore += CInt(1 * powerpts * (game.Data.RuleVar(383) / 100) * ((totnewadvvalue - totstartadvvalue) / totadvvalue))
                    End If
                End If

                If MakeLog = True Then AddLog("***Score after [FullAdvanceMatrix Pts for Hexes] added = " & Str(totscore))


                'Same as above, but only for combat units
                'ONLY DO THIS AFTER WE KNOW WE'RE TALKING ABOUT BLITZ AND IMPORTANT OFFENSIVE,
                'AS THIS TAKES MORE CALCULATING
                If CorpsTopRatio(OpGroup) > 2 Then
                    ' This repeats the comparison per combat unit (TempCategory 1): the value of
                    ' its current hex against its projected hex. The projected hex counts only if
                    ' it is still held after the counter.
                    totstartadvvalue = 0
                    totnewadvvalue = 0
                    For k = 1 To MoveMatrixCounter
                        u = MoveMatrixUnit(k)
                        If game.Data.UnitObj(u).TempCategory = 1 Then
                            kj = game.Data.UnitObj(u).X
                            jj = game.Data.UnitObj(u).Y
                            totstartadvvalue += FullAdvanceMatrix(kj, jj)

                            kj = game.Data.UnitObj(u).TempX
                            jj = game.Data.UnitObj(u).TempY
                            ' TempX -1 means the unit was never projected, so its own hex is used.
                            If kj = -1 Then
                                kj = game.Data.UnitObj(u).X
                                jj = game.Data.UnitObj(u).Y
                            End If
                            If GetRegime(TempOwner(kj, jj)) = GetGameDataTurn And TempCounterOwner(kj, jj) = GetGameDataTurn Then totnewadvvalue += FullAdvanceMatrix(kj, jj)
                            unitcounter += 1
                        End If
                    Next

                    ' The maximum is every counted unit standing on the single most valuable hex
                    ' of the window.
                    totadvvalue = highestadvvalue * unitcounter

                    If MakeLog = True Then AddLog("Full Matrix score. Units Hex Values. Started with " & Str(totstartadvvalue) & ", Ended with " & Str(totnewadvvalue) & " of a total " & Str(totadvvalue))
                    'calculate score for change in hex values
                    If game.Data.RuleVar(382) = 0 And totadvvalue > 0 Then
                        ' Unit positions weigh 40% of the stake by default, or RuleVar(382)
                        ' percent when that is set.
                        If totstartadvvalue > totnewadvvalue Then
                            totscore += CInt(-1 * powerpts * 0.4 * ((totstartadvvalue - totnewadvvalue) / totadvvalue))
                        ElseIf totnewadvvalue > totstartadvvalue And totadvvalue > 0 Then
                            totscore += CInt(1 * powerpts * 0.4 * ((totnewadvvalue - totstartadvvalue) / totadvvalue))
                        End If
                    ElseIf totadvvalue > 0 Then
                        If totstartadvvalue > totnewadvvalue Then
                            totscore += CInt(-1 * powerpts * (game.Data.RuleVar(382) / 100) * ((totstartadvvalue - totnewadvvalue) / totadvvalue))
                        ElseIf totnewadvvalue > totstartadvvalue And totadvvalue > 0 Then
                            totscore += CInt(1 * powerpts * (game.Data.RuleVar(382) / 100) * ((totnewadvvalue - totstartadvvalue) / totadvvalue))
                        End If
                    End If

                    If MakeLog = True Then AddLog("***Score after [FullAdvanceMatrix Pts for Units] added = " & Str(totscore))
                Else
                    If MakeLog = True Then AddLog("No Full Matrix score calculated because group not strong enough to warrant it.")
                End If
            End If
        End If


        ' Reconquest or loss of important hexes is added unweighted and also counts in quick
        ' tests.
        tempscore = GetScoreForReconquestOfImportance()
        If tempscore <> 0 Then
            totscore += tempscore
            If MakeLog = True Then AddLog("GOT " & Str(tempscore) & " FOR RECONQUESTS OR LOSSES OF IMPORTANCE! (such as supply bases)")
        End If

        GetMoveScore = totscore

    End Function

    ''' <summary>
    ''' Among non-predefined units of OpGroup belonging to the current regime, returns the rounded
    ''' percent that have any TempGroup. For example, 3 of 8 gives 37.5, which rounds to 38; an
    ''' empty group gives 0.
    ''' </summary>
    Public Function GetPercentTempUnits() As Integer
        Dim i, totcounter, tempcounter, percent As Integer
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then
                If game.Data.UnitObj(i).AIGroup = OpGroup Then
                    If GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn Then
                        totcounter += 1
                        If game.Data.UnitObj(i).TempGroup > -1 Then
                            tempcounter += 1
                        End If
                    End If
                End If
            End If
        Next
        If totcounter = 0 Then Return 0
        percent = CInt(100 * (tempcounter / totcounter))
        GetPercentTempUnits = percent
    End Function

    ''' <summary>
    ''' Counts members of grp from the current regime that have a TempGroup, plus non-predefined
    ''' units of other groups borrowed into grp. The regime check is not applied to the borrowed
    ''' units.
    ''' </summary>
    Public Function GetAbsoluteTempUnits(ByVal grp As Integer) As Integer
        Dim i, totcounter, tempcounter, percent As Integer

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 Then

                If game.Data.UnitObj(i).AIGroup = grp Then
                    If GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn Then

                        totcounter += 1
                        If game.Data.UnitObj(i).TempGroup > -1 Then
                            tempcounter += 1
                        End If
                    End If
                Else
                    If game.Data.UnitObj(i).TempGroup = grp Then
                        tempcounter += 1
                    End If
                End If
            End If
        Next
        Return tempcounter
    End Function

    ''' <summary>
    ''' Gives the floored average absolute power points over OpGroup's non-predefined units of the
    ''' current regime; an empty group yields 0 because the divisor is forced to 1.
    ''' </summary>
    Public Function GetAverageUnitPowerPointsAbsolute() As Integer
        Dim j, totcounter, tempcounter As Integer
        For j = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(j).PreDef = -1 Then
                If game.Data.UnitObj(j).AIGroup = OpGroup Then
                    If GetRegime(game.Data.UnitObj(j).Regime) = GetGameDataTurn Then
                        tempcounter += game.HandyFunctionsObj.GetPowerPtsAbsolute(j, False, True)
                        totcounter += 1
                    End If
                End If
            End If
        Next
        If totcounter = 0 Then totcounter = 1
        GetAverageUnitPowerPointsAbsolute = CInt(Int(tempcounter / totcounter))
    End Function

    Public Function GetAverageEnemyUnitPowerPointsAbsolute() As Integer
        Dim j, totcounter, tempcounter, uid As Integer
        ' Counts of 0 or 1 are read as unset, so all units hostile to the current turn are
        ' scanned, from index 0. Ids outside the unit range still count in the divisor.
        If EnemyMatrixCounter <= 1 Then 'means not yet set
            For j = 0 To game.Data.UnitCounter
                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.Turn, game.Data.UnitObj(j).Regime) Then
                    uid = j
                    If uid > -1 And uid <= game.Data.UnitCounter Then
                        tempcounter += game.HandyFunctionsObj.GetPowerPtsAbsolute(uid, False, True)
                    End If
                    totcounter += 1
                End If
            Next
        Else
            For j = 1 To EnemyMatrixCounter
                uid = EnemyMatrixUnit(j)
                If uid > -1 And uid <= game.Data.UnitCounter Then
                    tempcounter += game.HandyFunctionsObj.GetPowerPtsAbsolute(uid, False, True)
                End If
                totcounter += 1
            Next
        End If
        If totcounter = 0 Then totcounter = 1
        ' Int floors the quotient before CInt, so 70 / 3 gives 23, and zero counted units yield 0.
        GetAverageEnemyUnitPowerPointsAbsolute = CInt(Int(tempcounter / totcounter))
    End Function

#Region "New code to find direction"

    ''' <summary>
    ''' Two passes over EnemyMatrixUnit add bonus points for enemy units whose supply path back
    ''' through their own hexes fails. The soft pass uses the real supply matrix, and the hard pass
    ''' uses the prognosis matrix on the counter-owner map. Each pass scores an enemy unit at most
    ''' once, because a failed step ends its walk.
    ''' </summary>
    Public Function GetEnemyEncircledScore(ByRef tempMove As SimpleList, ByVal makelog As Boolean) As Integer
        Dim i, j, count, l, k, a, b, dir, uar, h, l2, k2, encircle, c, score As Integer
        Dim temp1, temp2, temp3 As Coordinate
        Dim t As UnitList

        ' ptemp and ptemp2 are shared map-sized arrays zeroed here; ptemp3 is reset per unit in
        ' the hard pass.
        For l = 0 To game.Data.MapObj(0).MapWidth
            For l2 = 0 To game.Data.MapObj(0).MapHeight
                ptemp(l, l2) = 0
                ptemp2(l, l2) = 0
            Next
        Next

        If makelog = True Then AddLog("Get Enemy Encircled Score")
        ' The average enemy strength makes bonuses relative: a unit twice as strong as the average
        ' earns twice the points.
        uar = GetAverageEnemyUnitPowerPointsAbsolute()

        For j = 1 To EnemyMatrixCounter
            b = EnemyMatrixUnit(j)
            If game.Data.UnitObj(b).IsVirtual = False Then
                a = game.Data.UnitObj(b).Regime
                If game.HandyFunctionsObj.IsHostileNotSelf(GetGameDataTurn, GetRegime(a)) = True Then
                    dir = 1
                    temp1.x = game.Data.UnitObj(b).X
                    temp1.y = game.Data.UnitObj(b).Y
                    temp1.onmap = False
                    If temp1.x > -1 And temp1.y > -1 Then temp1.onmap = True
                    ' The walk ends with no points when supply reaches RuleVar(53) or less on a
                    ' hex the unit's regime holds, or when a hex's real supply value is 0.
                    Do While temp1.onmap = True And dir = 1 And Not SupplyMatrixEnemyReal(temp1.x, temp1.y) = 0 'real
                        dir = 0
                        If a = TempOwner(temp1.x, temp1.y) Or (game.Data.UnitObj(b).X = temp1.x And game.Data.UnitObj(b).Y = temp1.y) Then
                            If SupplyMatrixEnemyReal(temp1.x, temp1.y) <= game.Data.RuleVar(53) Then
                                dir = 1
                                Exit Do
                            End If
                            If SupplyMatrixEnemyReal(temp1.x, temp1.y) <= game.Data.RuleVar(53) Then
                                temp2 = SupplyMatrixEnemyRealCameFrom(temp1.x, temp1.y)
                                If a = TempOwner(temp2.x, temp2.y) Then
                                    temp1 = temp2
                                    dir = 1
                                    Exit Do 'by supply, does not take into account zoc catching
                                End If
                            End If
                            ' While real supply is beyond the limit, the walk follows the
                            ' prognosis path back, but only into hexes the unit's regime still
                            ' holds in TempOwner.
                            If dir = 0 And SupplyMatrixEnemyPrognosis(temp1.x, temp1.y) <= game.Data.RuleVar(53) Then
                                temp2 = SupplyMatrixEnemyPrognosisCameFrom(temp1.x, temp1.y)
                                If a = TempOwner(temp2.x, temp2.y) Then
                                    temp1 = temp2
                                    dir = 1
                                End If
                            End If
                        End If
                        ' Soft points are 100 × (unit points / average) × 0.15 × Tscore / 100. For
                        ' example, 60 points against an average of 40 with a Tscore of 200 gives
                        ' 100 × 1.5 × 0.15 × 2 = 45.
                        If dir = 0 Then
                            'dir zero means enemy herself doesn't control the hex, so has unfriendly units, or is marauding
                            'i.e., they can be attacked in their own next turn

                            l = CInt(100 * (game.HandyFunctionsObj.GetPowerPtsAbsolute(EnemyMatrixUnit(j), False, True) / Math.Max(1, uar)) * 0.15 * (GetTscore(game.Data.UnitObj(EnemyMatrixUnit(j)).X, _
                                game.Data.UnitObj(EnemyMatrixUnit(j)).Y, -1, False, False) / 100))

                            If makelog = True Then AddLog("ENEMY SOFT encircled: " & game.Data.UnitObj(EnemyMatrixUnit(j)).Name & ". Bonus pts =" & Str(l))
                            score += l
                        End If
                    Loop
                End If
            End If
        Next

        ' In the hard pass, sea hexes count as passable along with hexes held in TempCounterOwner.
        For j = 1 To EnemyMatrixCounter
            b = EnemyMatrixUnit(j)
            If game.Data.UnitObj(b).IsVirtual = False Then
                a = game.Data.UnitObj(b).Regime
                If game.HandyFunctionsObj.IsHostileNotSelf(GetGameDataTurn, GetRegime(a)) = True Then
                    dir = 1
                    temp1.x = game.Data.UnitObj(b).X
                    temp1.y = game.Data.UnitObj(b).Y
                    temp1.onmap = False
                    count = 0
                    For l = 0 To game.Data.MapObj(0).MapWidth
                        For l2 = 0 To game.Data.MapObj(0).MapHeight
                            ptemp3(l, l2) = 0
                        Next
                    Next
                    If temp1.x > -1 And temp1.y > -1 Then temp1.onmap = True
                    ' Walking continues while the prognosis supply is nonzero; reaching a 0 hex
                    ' ends the walk without points.
                    Do While temp1.onmap = True And dir = 1 And Not SupplyMatrixEnemyPrognosis(temp1.x, temp1.y) = 0 'hard
                        dir = 0
                        ' The real supply path is tried first; 10 such steps end the walk without
                        ' points.
                        If SupplyMatrixEnemyReal(temp1.x, temp1.y) <= game.Data.RuleVar(53) Then
                            temp2 = SupplyMatrixEnemyRealCameFrom(temp1.x, temp1.y)
                            If a = TempCounterOwner(temp2.x, temp2.y) Or (game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(temp2.x, temp2.y).LandscapeType).IsSea) Then
                                If ptemp3(temp2.x, temp2.y) = 0 Then
                                    temp1 = temp2
                                    dir = 1
                                    count += 1
                                    If count = 10 Then
                                        Exit Do
                                    End If
                                End If
                            End If
                        End If
                        ' When the real supply path fails, the prognosis path is tried for one
                        ' step back.
                        If dir = 0 And SupplyMatrixEnemyPrognosis(temp1.x, temp1.y) <= game.Data.RuleVar(53) Then
                            temp2 = SupplyMatrixEnemyPrognosisCameFrom(temp1.x, temp1.y)
                            If a = TempCounterOwner(temp2.x, temp2.y) Or (game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(temp2.x, temp2.y).LandscapeType).IsSea) Then
                                If ptemp3(temp2.x, temp2.y) = 0 Then
                                    temp1 = temp2
                                    dir = 1
                                End If
                            End If
                        End If
                        ' As a last resort, the search takes the unvisited neighbour among all six
                        ' with the lowest prognosis under the limit. Marking it in ptemp3 keeps
                        ' this search from returning to a hex it has already used.
                        If dir = 0 Then
                            temp2.onmap = False
                            k = 1 'encircle the END of a area
                            Do
                                temp3 = game.HandyFunctionsObj.HexNeighbour(temp1.x, temp1.y, 0, k)
                                If (temp3.onmap = True) AndAlso (a = TempCounterOwner(temp3.x, temp3.y) Or (game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(temp3.x, temp3.y).LandscapeType).IsSea)) AndAlso (SupplyMatrixEnemyPrognosis(temp3.x, temp3.y) < game.Data.RuleVar(53)) Then
                                    If ptemp3(temp3.x, temp3.y) = 0 Then
                                        If temp2.onmap = False Then
                                            temp2 = temp3
                                        Else
                                            If SupplyMatrixEnemyPrognosis(temp3.x, temp3.y) < SupplyMatrixEnemyPrognosis(temp2.x, temp2.y) Then
                                                temp2 = temp3
                                            End If
                                        End If
                                    End If
                                End If
                                k += 1
                            Loop While k <= 6
                            If temp2.onmap = True Then
                                temp1 = temp2
                                dir = 1
                                ptemp3(temp1.x, temp1.y) = 1
                            End If
                        End If
                        ' Hard points are 45 × (unit points / average) × Tscore / 100. With the
                        ' same 60 / 40 / 200 example this gives 135, three times the soft bonus.
                        If dir = 0 Then
                            'dir zero means enemy herself does not control the hex, so has unfriendly units, or is marauding
                            'i.e., they can be attacked in their own next turn

                            l = CInt(45 * (game.HandyFunctionsObj.GetPowerPtsAbsolute(EnemyMatrixUnit(j), False, True) / Math.Max(1, uar)) * (GetTscore(game.Data.UnitObj(EnemyMatrixUnit(j)).X, game.Data.UnitObj(EnemyMatrixUnit(j)).Y, -1, False, False) / 100))
                            If makelog = True Then AddLog("ENEMY HARD encircled: " & game.Data.UnitObj(EnemyMatrixUnit(j)).Name & ". Bonus pts =" & Str(l))

                            score += l
                        End If
                    Loop
                End If
            End If
        Next

        ' The result is the sum of soft and hard bonuses, with no weighting; GetMoveScore applies
        ' the weight.
        GetEnemyEncircledScore = score
    End Function

#End Region

End Class
