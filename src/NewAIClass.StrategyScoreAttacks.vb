' Simulates, for each area of the current area group, one round of fighting and movement on the
' AI's working copy of the map, then checks the area for an enemy counterattack. Corps heading for
' an area are pooled if they have moved far enough, the pooled strength is set against the area's
' enemy strength, losses are spread back over the corps, and corps that have covered the whole
' distance enter the area and continue along the route rows kept in the strategy list. For areas
' our regime holds, pressure from hostile neighbours is built up over repeated calls, fought
' against the corps standing there, and may hand the area to the enemy. All state lives in the
' class arrays (corps location, target, move step, progress and strength; area owner, enemy
' strength and counterattack build-up). Areas are handled in index order, so results for one area
' change the inputs seen by every later area in the same call.
Partial Public Class NewAIClass

    ''' <summary>
    ''' straty is only read here: FindNr(bgr, ...) gives the row of a corps, and Data1 to Data5 give
    ''' the areas of its route steps 1 to 5. round gates several rules below: strategic speed
    ''' applies only from round 2, corps bottlenecks on attack only before round 4, the top ratio
    ''' only in the first one or two rounds, and the air bonus only up to round 2. makelog turns on
    ''' AddLog tracing and does not change any result.
    ''' </summary>
    Sub GetStrategyScore_Attacks(ByRef straty As SimpleList, ByVal round As Integer, ByVal makelog As Boolean)
        'STRATEGY SCORES FOR ATTACKS
        Dim maxsidestr, tab As Integer
        Dim CorpsCounted(AreaCount) As Boolean
        Dim TempDistCounter, bgr, tdc As Integer
        Dim TempFrom, ll, bg2, foundpos, TempPower, TempPower2, POWDEF, dumcounter As Integer
        Dim round2 As Single
        Dim TempTogo, TempPos2, TempNrMove, TempMovx, TempStep, tpw, TempPos5, TempPos4, TempPower5, tzg, TotDam, totdam2, att As Integer
        Dim temsng As Single

        'CALCULATE ATTACK STRATEGY SCORES
        For tab = 1 To AreaCount
            ' Areas of other area groups jump straight to the label at the loop's end, so nothing
            ' in them is read or changed in this call.
            If AreaGroup(tab) <> CurrentAreaGroup Then GoTo skip220
            ' These are per-area accumulators: maxsidestr sums air support, dumcounter the
            ' effective attack strength and att the number of distinct source areas. A counter of
            ' -1 marks the participant list as empty, so the first entry lands at index 0.
            maxsidestr = 0
            StrTempCorpsCounter = -1
            dumcounter = 0
            att = 0
            ' The neighbour count only feeds the concentric-attack bonus, which compares it with
            ' the number of areas the attack comes from.
            Dim NrOfNeighbours As Integer = GetAreaNeighbourCount(tab)

            For bgr = 0 To GroupCounter
                ' Only corps aimed at this area, standing in an area held by us or an ally, and
                ' with strength left take part. The entry step further down does not repeat these
                ' tests, so it can still move a corps that was not counted here.
                If CorpsTarget(bgr) = tab And game.HandyFunctionsObj.IsAlliedOrSelf(AreaOwner(CorpsLoc(bgr)), GetGameDataTurn(), False) = True And CorpsTempStrength(bgr) > 0 Then
                    TempMovx = 0
                    ' Distance is taken from the first border that has a value, in the order
                    ' narrow, normal, wide, broad. A value of 0, or one above 99 (above 98 for the
                    ' wide border), falls through to the next. Example: narrow 0, normal 120 and
                    ' wide 3 give a distance of 3.
                    TempTogo = AreaNarrowBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                    If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                    If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaWideBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                    If TempTogo = 0 Or TempTogo > 98 Then TempTogo = AreaBroadBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                    ' When no border of any width yields a value, the distance stays 0, and the
                    ' progress test below is then met by any progress of 0 or more.
                    If TempTogo = 0 Then
                        TempTogo = TempTogo
                        TempMovx = 1
                    End If

                    ' On the first route step, the border distance is replaced by a path distance
                    ' when one exists. Which table is used depends on whether the regime of the
                    ' target's centre hex is allied with us.
                    If CorpsMove(bgr) = 1 Then
                        'CORPS WANTS A RETREAT PATH
                        If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(CorpsTarget(bgr)).x, AreaCenter(CorpsTarget(bgr)).y).Regime), GetGameDataTurn(), False) = True Then
                            'WANTS TO RETREAT TO FRIENDLY CAPITAL..
                            If HisAreaDistanceFriendly.GetUpperBound(0) >= bgr Then
                                'ENEMY GROUP STILL EXISTS
                                If HisAreaDistanceFriendly(bgr, CorpsTarget(bgr)) < 9999 Then
                                    ' The path distance is divided by 20 and stored as an Integer,
                                    ' which rounds half to even: 150 gives 7.5 and then 8, while
                                    ' 130 gives 6.5 and then 6. Values of 9999 or more mean there
                                    ' is no path.
                                    TempTogo = HisAreaDistanceFriendly(bgr, CorpsTarget(bgr)) / 20
                                Else
                                    'NORMAL
                                    If AreaIsExtra(CorpsLoc(bgr)) = False Then
                                        ' A distance of 99 lets the corps take part only with
                                        ' progress of at least 65.34 (two thirds of 99) or above
                                        ' 94 (within 5). So on the first step from an ordinary
                                        ' area without a path, it almost never joins the attack.
                                        TempTogo = 99
                                    Else
                                        ' Areas flagged as extra fall back to the same border
                                        ' chain as the normal case instead of the fixed 99.
                                        TempTogo = AreaNarrowBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                        If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                        If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaWideBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                        If TempTogo = 0 Or TempTogo > 98 Then TempTogo = AreaBroadBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                    End If
                                End If
                            Else
                                'ENEMY GROUP NO LONGER EXISTS
                                TempTogo = AreaNarrowBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                ' When the corps index lies beyond the first dimension of the
                                ' distance table, there is no row for it, so the plain border
                                ' chain is used.
                                If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaWideBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                If TempTogo = 0 Or TempTogo > 98 Then TempTogo = AreaBroadBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                            End If

                        Else
                            ' This makes the same choice for targets not held by an ally, using
                            ' the general distance table in place of the friendly one.
                            If HisAreaDistance.GetUpperBound(0) >= bgr Then
                                'ENEMY GROUP STILL EXISTS
                                If HisAreaDistance(bgr, CorpsTarget(bgr)) < 9999 Then
                                    TempTogo = HisAreaDistance(bgr, CorpsTarget(bgr)) / 20
                                Else
                                    'NORMAL
                                    If AreaIsExtra(CorpsLoc(bgr)) = False Then
                                        TempTogo = 99
                                    Else
                                        TempTogo = AreaNarrowBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                        If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                        If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaWideBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                        If TempTogo = 0 Or TempTogo > 98 Then TempTogo = AreaBroadBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                    End If

                                End If
                            Else
                                'ENEMY GROUP NO LONGER EXISTS
                                TempTogo = AreaNarrowBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaWideBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                If TempTogo = 0 Or TempTogo > 98 Then TempTogo = AreaBroadBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                            End If
                        End If

                    End If


                    If bgr = 7 Then bgr = bgr
                    ' In round 2 or later, a strategic corps whose target area has friendly supply
                    ' of exactly 1 needs only 1 point of progress, whatever the border distance. A
                    ' strategic corps without supply there keeps the distance found above.
                    If round > 1 And CorpsStrategic(bgr) = True And FriendlySupply(tab) = 1 Then
                        If makelog = True Then AddLog(GroupName(bgr) & " HAS STRATEGIC SPEED")
                        TempTogo = 1
                    ElseIf CorpsStrategic(bgr) = True And FriendlySupply(tab) = 0 Then
                        'do nothing
                    End If
                    If makelog = True Then AddLog(GroupName(bgr) & ". FROM: " & GetAreaName(CorpsLoc(bgr), True) & ". TOO: " & GetAreaName(tab, True) & ". Move progress is " & Str(CorpsMoveProgress(bgr)) & " of " & Str(TempTogo))

                    ' Entry test: progress of at least two thirds of the distance, or less than 5
                    ' short of it. With distance 8, progress 4 passes (8-4 = 4), while progress 3
                    ' fails (3 is under 5.28, and 5 is not under 5). Any distance of 4 or less
                    ' passes with zero progress, while a distance of 5 with zero progress fails.
                    If CorpsMoveProgress(bgr) >= TempTogo * 0.66 Or TempTogo - CorpsMoveProgress(bgr) < 5 Then
                        'NEED AT LEAST HALF OF THE AREAS MOVED ON..
                        If FriendlySupply(CorpsLoc(bgr)) > 0 Then
                            If TempMovx = 1 Then TempMovx = TempMovx
                            ' Land strength is the base of the contribution. Air support is kept
                            ' apart in maxsidestr as CorpsAirEffect percent of the air strength
                            ' (50 percent of 40 gives 20) and is used only as a bonus to the odds.
                            TempMovx = CorpsTempStrength(bgr)
                            maxsidestr = maxsidestr + CInt(CorpsAirEffect(bgr) / 100 * CorpsTempAirStrength(bgr))

                            ' Stances 1 and 2 halve the contribution. The Integer result rounds
                            ' half to even, so 15 becomes 8 and 13 becomes 6.
                            If CorpsStance(bgr) = 1 Then TempMovx = TempMovx * 0.5
                            If CorpsStance(bgr) = 2 Then TempMovx = TempMovx * 0.5
                            ' In rounds 1 to 3, a bottlenecked corps still standing in its old
                            ' defence area brings only its bottleneck percentage, so 60 percent of
                            ' 50 gives 30.
                            If CorpsBottleneck(bgr) > 0 And CorpsOldDefend(bgr) = CorpsLoc(bgr) And round < 4 Then
                                TempMovx = TempMovx * (CorpsBottleneck(bgr) / 100)
                                If makelog = True Then AddLog("CORPS BOTTLENECK .. PERCENTAGE LEFT = " & CorpsBottleneck(bgr).ToString)
                            End If

                            ' StrTempCorps and StrTempCorpsMod are grown together, so that one
                            ' index holds a corps and its progress factor. The casualty split
                            ' further down relies on both staying aligned.
                            StrTempCorpsCounter += 1
                            ReDim Preserve StrTempCorps(StrTempCorpsCounter)
                            ReDim Preserve StrTempCorpsMod(StrTempCorpsCounter)

                            ' Progress bands, using distance 10 as the example: 13.3 or more gives
                            ' full strength, 10 or more gives 0.75, 8.2 or more gives 0.5, and
                            ' anything that passed the entry test gives 0.25. The last branch
                            ' repeats the entry test, so every listed corps receives one factor.
                            If CorpsMoveProgress(bgr) >= TempTogo * 1.33 Then
                                TempMovx = TempMovx * 1
                                StrTempCorpsMod(StrTempCorpsCounter) = 1
                            ElseIf CorpsMoveProgress(bgr) >= TempTogo * 1 Then
                                TempMovx = TempMovx * 0.75
                                StrTempCorpsMod(StrTempCorpsCounter) = 0.75
                            ElseIf CorpsMoveProgress(bgr) >= TempTogo * 0.82 Then
                                TempMovx = TempMovx * 0.5
                                StrTempCorpsMod(StrTempCorpsCounter) = 0.5
                            ElseIf CorpsMoveProgress(bgr) >= TempTogo * 0.66 Or TempTogo - CorpsMoveProgress(bgr) < 5 Then
                                TempMovx = TempMovx * 0.25
                                StrTempCorpsMod(StrTempCorpsCounter) = 0.25
                            End If
                            ' dumcounter now holds the sum of scaled contributions, the figure the
                            ' battle is fought with.
                            dumcounter += TempMovx
                            StrTempCorps(StrTempCorpsCounter) = bgr

                            ' StrCurSides, used from slot 1, collects the distinct areas the
                            ' attack comes from, so a second corps from the same area does not
                            ' raise att.
                            foundpos = 0
                            For ll = 1 To att
                                If StrCurSides(ll) = CorpsLoc(bgr) Then foundpos = 1
                            Next
                            If foundpos = 0 Then
                                att += 1
                                StrCurSides(att) = CorpsLoc(bgr)
                            End If

                        End If
                    End If
                End If
            Next

            ' Fighting happens only when some strength arrived. If our own regime already holds
            ' the area, no battle is fought and the code goes straight to the entry step.
            If dumcounter > 0 Then
                If GetRegime(AreaOwner(tab)) = GetGameDataTurn() Then
                    TempPower = AreaOwner(tab)
                Else
                    If makelog = True Then AddLog("GOT " & Str(dumcounter) & " : " & Str(AreaEnemy(tab)) & " ON " & GetAreaName(tab, True))
                    If makelog = True Then AddLog("Enemy strength before battle: " & Str(AreaEnemy(tab)))
                    ' TempPower2 keeps the strength before the concentric bonus. Both sides'
                    ' losses are computed from it, while the bonus only affects the odds.
                    TempPower2 = dumcounter

                    ' Attacking from several sides raises strength by a share of the ratio of
                    ' source areas to neighbours, and the share grows with the number of sides.
                    ' Six neighbours and five source areas give 1 + 5/6, so 300 becomes 550; three
                    ' neighbours and two source areas give 1 + 0.25 * 2/3, so 300 becomes 350. A
                    ' single source area gets no bonus.
                    If NrOfNeighbours > 4 And att > 4 Then
                        dumcounter = dumcounter * (1.0 + (1.0 * (att / NrOfNeighbours)))
                    ElseIf NrOfNeighbours > 3 And att > 3 Then
                        dumcounter = dumcounter * (1.0 + (0.75 * (att / NrOfNeighbours)))
                    ElseIf NrOfNeighbours > 2 And att > 2 Then
                        dumcounter = dumcounter * (1.0 + (0.5 * (att / NrOfNeighbours)))
                    ElseIf NrOfNeighbours > 1 And att > 1 Then
                        dumcounter = dumcounter * (1.0 + (0.25 * (att / NrOfNeighbours)))
                    End If

                    POWDEF = AreaEnemy(tab)

                    ' This first odds figure uses the raw enemy strength; an empty area counts as
                    ' odds of 10.
                    If AreaEnemy(tab) = 0 Then
                        round2 = 10
                    Else
                        round2 = dumcounter / POWDEF
                    End If

                    ' CorpsTopRatio keeps the best raw odds each participating corps has seen. It
                    ' is only updated in round 1 for an attacking side, and in rounds 1 and 2
                    ' otherwise.
                    For ll = 0 To StrTempCorpsCounter
                        If round2 > CorpsTopRatio(StrTempCorps(ll)) And ((round <= 1 And Attacker = True) Or (round <= 2 And Attacker = False)) Then CorpsTopRatio(StrTempCorps(ll)) = round2
                    Next

                    ' Area defence is a percentage bonus, so 50 turns 200 into 300.
                    If AreaDefensive(tab) > 0 Then
                        POWDEF = CInt(POWDEF * ((100 + AreaDefensive(tab)) / 100))
                        If makelog = True Then AddLog("Enemy after AreaDefensive = " & Str(POWDEF))
                    End If

                    If StrAreaEntrench(tab) > 0 Then
                        ' Entrenchment lifts only half of the defence, and its percentage is first
                        ' rounded to a whole multiple of 100. Entrench 150 rounds to 2, so 100
                        ' becomes 50 + 150 = 200, while entrench 40 rounds to 0 and adds nothing.
                        POWDEF = CInt(POWDEF / 2) + CInt((POWDEF + (POWDEF * CInt(StrAreaEntrench(tab) / 100))) / 2)
                        If makelog = True Then AddLog("Enemy after Entrench = " & Str(POWDEF))
                    End If

                    ' An unsupplied enemy defends at 20 percent, so 250 becomes 50.
                    If EnemySupply(tab) < 1 Then
                        POWDEF = CInt(POWDEF * 0.2)
                        If makelog = True Then AddLog("Enemy after No-supply = " & Str(POWDEF))
                    End If

                    TotDam = 0

                    ' These are the odds after the defence modifiers, capped at 10. A defence
                    ' rounded down to 0 while AreaEnemy is still positive gives an infinite
                    ' quotient, which the cap turns into 10.
                    If AreaEnemy(tab) = 0 Then
                        round2 = 10
                    Else
                        round2 = dumcounter / POWDEF
                    End If
                    If round2 > 10 Then round2 = 10

                    ' In rounds 1 and 2, air support adds up to 2 to the odds: twice the air
                    ' strength over the larger of air and land strength. Air 50 with land 200 adds
                    ' 0.5; air at or above land strength adds the full 2.
                    If maxsidestr > 0 And round <= 2 Then
                        round2 = round2 + ((maxsidestr * 2) / Math.Max(maxsidestr, dumcounter))
                        If makelog = True Then AddLog("Ratio after Air = " & Str(round2))
                    End If

                    ' temsng is the attacking strength needed per enemy point destroyed: 6 over
                    ' the root of the odds capped at 9, so odds 4 give 3 and odds of 9 or more
                    ' give 2. Entrenchment and area defence above 50, 100 and 150 multiply it by
                    ' 1.22, 1.44 or 1.66, RuleVar 394 scales it, and the final 0.66 lowers it.
                    If round2 > 1 Then
                        'number of strengtpoints to destroy one enemy strengthpoint
                        temsng = 6 / Math.Sqrt(Math.Min(9, round2))
                        If makelog = True Then AddLog("TSng For defender casualties = " & Str(temsng))
                        If StrAreaEntrench(tab) > 150 Then
                            temsng = temsng * 1.66
                            If makelog = True Then AddLog("TSng For defender casualties after entrench= " & Str(temsng))
                        ElseIf StrAreaEntrench(tab) > 100 Then
                            temsng = temsng * 1.44
                            If makelog = True Then AddLog("TSng For defender casualties after entrench= " & Str(temsng))
                        ElseIf StrAreaEntrench(tab) > 50 Then
                            temsng = temsng * 1.22
                            If makelog = True Then AddLog("TSng For defender casualties after entrench= " & Str(temsng))
                        End If

                        If AreaDefensive(tab) > 150 Then
                            temsng = temsng * 1.66
                            If makelog = True Then AddLog("TSng For defender casualties after areadef= " & Str(temsng))
                        ElseIf AreaDefensive(tab) > 100 Then
                            temsng = temsng * 1.44
                            If makelog = True Then AddLog("TSng For defender casualties after areadef= " & Str(temsng))
                        ElseIf AreaDefensive(tab) > 50 Then
                            temsng = temsng * 1.22
                            If makelog = True Then AddLog("TSng For defender casualties after areadef= " & Str(temsng))
                        End If

                        If game.Data.RuleVar(394) > 0 Then
                            temsng = temsng * game.Data.RuleVar(394)
                            If makelog = True Then AddLog("TSng For defender casualties after rulevar394= " & Str(temsng))
                        End If
                        'difference with airstrike: 2/3 less dammage
                        temsng = temsng * 0.66
                        If makelog = True Then AddLog("TSng For defender casualties after *0.66 = " & Str(temsng))

                        ' The defender's loss is the pre-bonus attack strength over that cost: 200
                        ' at odds 4 with no modifiers gives 200 / 1.98, about 101.
                        totdam2 = CInt(TempPower2 / temsng)

                        ' The same chain is rebuilt to give the attacker's loss TotDam. Its inputs
                        ' are identical, so TotDam starts equal to totdam2 and only the caps below
                        ' make them differ.
                        temsng = 6 / Math.Sqrt(Math.Min(9, round2))

                        If StrAreaEntrench(tab) > 150 Then
                            temsng = temsng * 1.66
                        ElseIf StrAreaEntrench(tab) > 100 Then
                            temsng = temsng * 1.44
                        ElseIf StrAreaEntrench(tab) > 50 Then
                            temsng = temsng * 1.22
                        End If

                        If AreaDefensive(tab) > 150 Then
                            temsng = temsng * 1.66
                        ElseIf AreaDefensive(tab) > 100 Then
                            temsng = temsng * 1.44
                        ElseIf AreaDefensive(tab) > 50 Then
                            temsng = temsng * 1.22
                        End If

                        If game.Data.RuleVar(394) > 0 Then temsng = temsng * game.Data.RuleVar(394)

                        temsng = temsng * 0.66
                        If makelog = True Then AddLog("TSng For defender casualties after *0.66 = " & Str(temsng))
                        TotDam = CInt(TempPower2 / temsng)

                    Else
                        ' At odds of 1 or less, neither side loses anything in this battle.
                        totdam2 = 0
                        TotDam = 0
                    End If
                    ' The defender cannot lose more than it has, and the attacker's loss shrinks
                    ' by the same proportion. Enemy strength 50 against computed losses of 101 and
                    ' 101 gives losses of 50 and 50.
                    If totdam2 > AreaEnemy(tab) Then
                        'PREVENT DEFENDER STILL FIGHTING WITH <=0 STR
                        TotDam = CInt(TotDam * CSng(AreaEnemy(tab) / totdam2))
                        totdam2 = AreaEnemy(tab)
                    End If

                    ' AreaEnemy is the running enemy strength for the rest of this call, so later
                    ' areas and the counterattack check read the reduced value.
                    AreaEnemy(tab) -= totdam2
                    ' The attacker's loss is capped at its pre-bonus strength.
                    If TotDam > TempPower2 Then TotDam = TempPower2

                    If makelog = True Then AddLog("ratio: " & Str(round2) & " totdam = " & Str(TotDam) & ", totdam2 = " & Str(totdam2))

                    If makelog = True Then AddLog("Enemy strength after: " & Str(AreaEnemy(tab)))
                    If makelog = True Then AddLog("Friendly strength after: " & Str(TempPower2 - TotDam))

                    'THIS IS WHERE THE OUTCOME OF THE BATTLE IS DONE AND DECIDED..

                    For tdc = 0 To StrTempCorpsCounter
                        ' Each listed corps loses its share of TotDam: its strength times its
                        ' progress factor over dumcounter. dumcounter includes the concentric
                        ' bonus, so with a bonus the shares add up to less than TotDam; with a
                        ' loss of 50 and a total of 550, a corps of 200 at full factor loses 18.
                        bgr = StrTempCorps(tdc)
                        If makelog = True Then AddLog(GroupName(bgr) & " LOSES " & Str(CInt(TotDam * ((CorpsTempStrength(bgr) * StrTempCorpsMod(tdc)) / dumcounter))))
                        tzg = 0
                        ' tzg is the loss capped at the corps' strength, and that capped figure,
                        ' not the raw subtraction, is added to CorpsPowerLeft.
                        If dumcounter > 0 Then tzg = CInt(TotDam * ((CorpsTempStrength(bgr) * StrTempCorpsMod(tdc)) / dumcounter))
                        If tzg > CorpsTempStrength(bgr) Then tzg = CorpsTempStrength(bgr)

                        If dumcounter > 0 Then CorpsTempStrength(bgr) -= CInt(TotDam * ((CorpsTempStrength(bgr) * StrTempCorpsMod(tdc)) / dumcounter))

                        If dumcounter > 0 Then CorpsPowerLeft(bgr) += tzg
                        ' CorpsFirstAreaBattle keeps the first area where the corps fought; 0
                        ' counts as not yet set.
                        If CorpsFirstAreaBattle(bgr) = 0 Then CorpsFirstAreaBattle(bgr) = tab
                        If CorpsTempStrength(bgr) < 0 Then CorpsTempStrength(bgr) = 0
                    Next


                    ' The clamp makes the entry step below see exactly 0 once the defenders are
                    ' gone.
                    If AreaEnemy(tab) <= 0 Then AreaEnemy(tab) = 0
                End If

                ' Entry step, reached only when some strength arrived. Once the area holds no
                ' enemy strength, every corps aimed at it is checked again, including corps that
                ' did not join the fight, and it enters if its progress covers the full distance.
                For bgr = 0 To GroupCounter

                    If CorpsTarget(bgr) = tab And AreaEnemy(tab) <= 0 Then
                        ' The distance is recomputed the same way as for the attack, now with this
                        ' area as the destination.
                        TempTogo = AreaNarrowBorder(CorpsLoc(bgr), tab)
                        If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaBorder(CorpsLoc(bgr), tab)
                        If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaWideBorder(CorpsLoc(bgr), tab)
                        If TempTogo = 0 Or TempTogo > 98 Then TempTogo = AreaBroadBorder(CorpsLoc(bgr), tab)
                        If TempTogo = 0 Then TempTogo = TempTogo

                        If CorpsMove(bgr) = 1 Then
                            'CORPS WANTS A RETREAT PATH
                            If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(tab).x, AreaCenter(tab).y).Regime), GetGameDataTurn(), False) = True Then
                                'WANTS TO RETREAT TO FRIENDLY CAPITAL..
                                If HisAreaDistanceFriendly.GetUpperBound(0) >= bgr Then
                                    'ENEMY GROUP STILL EXISTS
                                    If HisAreaDistanceFriendly(bgr, tab) < 9999 Then
                                        TempTogo = HisAreaDistanceFriendly(bgr, tab) / 20
                                    Else
                                        'NORMAL
                                        If AreaIsExtra(CorpsLoc(bgr)) = False Then
                                            TempTogo = 99
                                        Else
                                            ' CorpsTarget equals this area here because of the
                                            ' loop's entry test, so these border lookups match the
                                            ' ones built from the area index.
                                            TempTogo = AreaNarrowBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                            If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                            If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaWideBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                            If TempTogo = 0 Or TempTogo > 98 Then TempTogo = AreaBroadBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                        End If
                                    End If
                                Else
                                    'ENEMY GROUP NO LONGER EXISTS
                                    TempTogo = AreaBorder(CorpsLoc(bgr), tab)
                                    ' In this branch the chain starts at the normal border and
                                    ' falls through on 0 only, so a normal border above 99 is kept
                                    ' as the distance.
                                    If TempTogo = 0 Then TempTogo = AreaWideBorder(CorpsLoc(bgr), tab)
                                    If TempTogo = 0 Or TempTogo > 98 Then TempTogo = AreaBroadBorder(CorpsLoc(bgr), tab)
                                End If

                            Else
                                If HisAreaDistance.GetUpperBound(0) >= bgr Then
                                    'ENEMY GROUP STILL EXISTS
                                    If HisAreaDistance(bgr, tab) < 9999 Then
                                        TempTogo = HisAreaDistance(bgr, tab) / 20
                                    Else
                                        'NORMAL
                                        If AreaIsExtra(CorpsLoc(bgr)) = False Then
                                            TempTogo = 99
                                        Else
                                            TempTogo = AreaNarrowBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                            If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                            If TempTogo = 0 Or TempTogo > 99 Then TempTogo = AreaWideBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                            If TempTogo = 0 Or TempTogo > 98 Then TempTogo = AreaBroadBorder(CorpsLoc(bgr), CorpsTarget(bgr))
                                        End If

                                    End If
                                Else
                                    'ENEMY GROUP NO LONGER EXISTS
                                    TempTogo = AreaBorder(CorpsLoc(bgr), tab)
                                    If TempTogo = 0 Then TempTogo = AreaWideBorder(CorpsLoc(bgr), tab)
                                    If TempTogo = 0 Or TempTogo > 98 Then TempTogo = AreaBroadBorder(CorpsLoc(bgr), tab)
                                End If
                            End If
                        End If


                        ' Strategic speed applies here on the same terms as in the attack.
                        If round > 1 And CorpsStrategic(bgr) = True And FriendlySupply(tab) = 1 Then
                            If makelog = True Then AddLog(GroupName(bgr) & " HAS STRATEGIC SPEED")
                            TempTogo = 1
                        ElseIf CorpsStrategic(bgr) = True And FriendlySupply(tab) = 0 Then
                            'do nothing
                        End If
                        ' Entering uses up the distance: progress 10 over a distance of 8 leaves
                        ' 2.
                        If CorpsMoveProgress(bgr) >= TempTogo Then
                            CorpsLoc(bgr) = tab
                            CorpsMoveProgress(bgr) -= TempTogo
                            ' TempPower keeps the previous owner, which decides below whether the
                            ' corps stops here.
                            TempPower = AreaOwner(tab)

                            ' A non-allied area passes to our regime, while an ally's area keeps
                            ' its owner.
                            If Not game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(AreaOwner(tab)), GetGameDataTurn(), False) Then
                                AreaOwner(tab) = GetRegime(game.Data.Turn)
                                If makelog = True Then AddLog("CONQUERED AREA!!")
                            End If

                            ' If the area was not already ours, the corps stops here, moves on one
                            ' route step, and keeps at most 4 progress for the next leg.
                            If GetRegime(TempPower) <> GetGameDataTurn() Then
                                CorpsMove(bgr) += 1
                                If CorpsMoveProgress(bgr) > 4 Then CorpsMoveProgress(bgr) = 4
                            Else
                                ' Otherwise the corps keeps walking its route. Each pass moves one
                                ' step on and reads the route area for that step from the strategy
                                ' row. Steps beyond 5 read no area, which ends the walk.
                                Do
                                    TempMovx = -1
                                    CorpsMove(bgr) += 1
                                    TempStep = straty.FindNr(bgr, -1, -1, -1, -1, -1)
                                    If CorpsMove(bgr) = 1 Then TempMovx = straty.Data1(TempStep)
                                    If CorpsMove(bgr) = 2 Then TempMovx = straty.Data2(TempStep)
                                    If CorpsMove(bgr) = 3 Then TempMovx = straty.Data3(TempStep)
                                    If CorpsMove(bgr) = 4 Then TempMovx = straty.Data4(TempStep)
                                    If CorpsMove(bgr) = 5 Then TempMovx = straty.Data5(TempStep)

                                    ' A further hop needs a different area held by our own regime
                                    ' whose border distance is covered. Progress drops to 0 after
                                    ' each hop, so after the first hop the walk continues only
                                    ' through hops that cost 0, such as strategic moves into
                                    ' supplied areas from round 2 on.
                                    If TempMovx > 0 And TempMovx <> CorpsLoc(bgr) Then

                                        If GetRegime(AreaOwner(TempMovx)) = GetGameDataTurn() Then

                                            TempTogo = AreaBorder(CorpsLoc(bgr), TempMovx)
                                            If TempTogo = 0 Then TempTogo = AreaWideBorder(CorpsLoc(bgr), TempMovx)
                                            If TempTogo = 0 Then TempTogo = AreaBroadBorder(CorpsLoc(bgr), TempMovx)
                                            If round > 1 And CorpsStrategic(bgr) = True And FriendlySupply(TempMovx) = 1 Then
                                                TempTogo = 0
                                            ElseIf CorpsStrategic(bgr) = True And FriendlySupply(TempMovx) = 0 Then
                                                'do nothing
                                            End If

                                            If CorpsMoveProgress(bgr) >= TempTogo Then
                                                CorpsLoc(bgr) = TempMovx
                                                CorpsMoveProgress(bgr) = 0
                                                If CorpsMoveProgress(bgr) < 0 Then CorpsMoveProgress(bgr) = 0
                                            Else
                                                ' A hop that cannot be paid ends the walk, and the
                                                ' remaining progress is kept.
                                                TempMovx = -1
                                            End If
                                        Else
                                            TempMovx = -1
                                        End If
                                    Else
                                        TempMovx = -1
                                        CorpsMoveProgress(bgr) = 0
                                        'reset move progress, such that units do not follow each other despite having to much movepoints left
                                    End If
                                Loop While TempMovx > 0
                            End If
                        End If
                    End If
                Next
            End If

            'FIND AREAS WITH ENEMY COUNTERATTACKING
            If (round < 5 Or Meeting = True Or Attacker = False Or game.Data.RuleVar(386) = 1 Or round = 1 Or round Mod 2 = 0) And GetGameDataTurn() = GetRegime(AreaOwner(tab)) Then

                ' Reached only for areas our regime holds, and only in rounds 1 to 4, in meetings,
                ' when defending, when RuleVar 386 is 1, or in even rounds. TempDistCounter at
                ' 9999 means no bottlenecked defender has been found yet.
                dumcounter = 0
                POWDEF = 0
                TempPos5 = 0
                TempPos4 = 0
                TempPower5 = 0
                round2 = 0
                att = 0
                TempDistCounter = 9999

                'search all areas who have us as target for counterattack.
                For tdc = 1 To AreaCount
                    ' Candidate sources are other areas of the same group across a narrow border,
                    ' held by a hostile regime other than ours, with EnemySupplyGone below 2 and
                    ' enemy strength above 0.
                    If AreaGroup(tdc) = CurrentAreaGroup Then
                        If tdc <> tab And AreaNarrowBorder(tab, tdc) > 0 Then
                            If GetRegime(AreaOwner(tdc)) <> GetGameDataTurn() And EnemySupplyGone(tdc) < 2 Then
                                'only a narrow border of land is considered hostile enough
                                'to set up for a counterattack.
                                If game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), GetRegime(AreaOwner(tdc))) = True Then
                                    If AreaEnemy(tdc) > 0 Then
                                        ' StrCounterAttack(source, target) is a build-up that
                                        ' gains 4 on every call while these conditions hold. It
                                        ' persists across calls, and the shares below depend on
                                        ' how far it has passed the border value.
                                        StrCounterAttack(tdc, tab) += 4

                                        ' Only sources whose fuzzy enemy-neighbour count is
                                        ' positive add pressure, and att counts them. The first
                                        ' eight are stored as directions and regimes, unless a
                                        ' counter step is already set while the first direction
                                        ' slot is still empty.
                                        If GetAreaEnemyNeighbourCountFuzzyVP(tdc) > 0 Then
                                            att += 1
                                            If Not (AreaCounterStep(tab) > 0 And AreaCounterDirections(tab, 1) = 0) Then
                                                If att < 9 Then AreaCounterDirections(tab, att) = tdc
                                                If att < 9 Then AreaCounterRegime(tab, att) = AreaOwner(tdc)
                                            End If

                                            ' Across a land border without a bridge, the build-up
                                            ' minus RuleVar 831 must reach 10 plus the border
                                            ' value for a full share. Reaching the border value
                                            ' gives 20 percent, and reaching half of it gives 10
                                            ' percent when RuleVar 826 is 0. A share is the
                                            ' source's enemy strength times this area's fuzzy VP
                                            ' over the source's fuzzy enemy-neighbour count, so
                                            ' 300 times 2 over 6 gives 100, or 20 at 20 percent.
                                            If AreaNarrowBorder(tab, tdc) > 0 And AreaBorderNoBridge(tab, tdc) < 1 Then
                                                'WHEN GEOGRAPHICALLY THE ATTACK RODE OVER LAND, ADD POINTS FROM MORE SOURCES IF BORDER MOBILITY IS DIFFERENT
                                                If StrCounterAttack(tdc, tab) - game.Data.RuleVar(831) >= 10 + AreaBorder(tab, tdc) Then
                                                    dumcounter += CInt((AreaEnemy(tdc) * AreaFuzzyVP(tab)) / GetAreaEnemyNeighbourCountFuzzyVP(tdc))
                                                ElseIf StrCounterAttack(tdc, tab) - game.Data.RuleVar(831) >= 0 + AreaBorder(tab, tdc) Then
                                                    dumcounter += CInt(0.2 * CInt((AreaEnemy(tdc) * AreaFuzzyVP(tab)) / GetAreaEnemyNeighbourCountFuzzyVP(tdc)))
                                                ElseIf game.Data.RuleVar(826) = 0 And StrCounterAttack(tdc, tab) - game.Data.RuleVar(831) >= AreaBorder(tab, tdc) / 2 Then
                                                    dumcounter += CInt(0.1 * CInt((AreaEnemy(tdc) * AreaFuzzyVP(tab)) / GetAreaEnemyNeighbourCountFuzzyVP(tdc)))
                                                Else
                                                    ' This branch adds nothing for this neighbour and
                                                    ' keeps what was summed for this area so far.
                                                    dumcounter += 0
                                                End If
                                            Else
                                                'normal situation: just add the points.
                                                If StrCounterAttack(tdc, tab) - game.Data.RuleVar(831) >= AreaBorder(tab, tdc) Then
                                                    ' Over any other border, a full share needs the
                                                    ' build-up to reach the border value. The 10 percent
                                                    ' share at half of it is only granted to a defending
                                                    ' side with RuleVar 826 at 0.
                                                    dumcounter += CInt((AreaEnemy(tdc) * AreaFuzzyVP(tab)) / GetAreaEnemyNeighbourCountFuzzyVP(tdc))
                                                ElseIf game.Data.RuleVar(826) = 0 And Attacker = False And StrCounterAttack(tdc, tab) - game.Data.RuleVar(831) >= AreaBorder(tab, tdc) / 2 Then
                                                    dumcounter += CInt(0.1 * CInt((AreaEnemy(tdc) * AreaFuzzyVP(tab)) / GetAreaEnemyNeighbourCountFuzzyVP(tdc)))
                                                End If

                                            End If

                                        End If

                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                ' A defending side faces 40 percent more pressure.
                If Attacker = False Then dumcounter = dumcounter * 1.4

                ' StrAreaNegPow adds its absolute value to the pressure and forces att to at least
                ' 1, so a counterattack can happen with no neighbour counted.
                If StrAreaNegPow(tab) <> 0 Then
                    dumcounter += Math.Abs(StrAreaNegPow(tab))
                    If att = 0 Then att = 1
                End If

                ' AreaCounterPower keeps the highest pressure seen for the area, but only while
                ' the recorded step is not after the current round. The step itself is set once,
                ' at the first round that raised the figure.
                If dumcounter > AreaCounterPower(tab) And round + 1 > AreaCounterStep(tab) Then
                    AreaCounterPower(tab) = dumcounter

                    If AreaCounterStep(tab) = 0 Then
                        AreaCounterStep(tab) = round
                    End If
                End If

                'evaluate which corps can do a full counterattack

                For bgr = 0 To GroupCounter
                    ' Every corps standing in the area is a defender, and TempTogo becomes its
                    ' defence contribution.
                    If CorpsLoc(bgr) = tab Then

                        TempTogo = CorpsTempStrength(bgr)

                        ' A corps standing here but aimed at another area of ours is passing
                        ' through, and adds nothing unless it is in stance 2. In stance 2 on its
                        ' first route step, it counts four times if no area outside our regime
                        ' touches its target across a narrow border, and twice if one does. On
                        ' later steps it counts once.
                        If CorpsLoc(bgr) > -1 And CorpsTarget(bgr) > -1 AndAlso (CorpsTarget(bgr) <> CorpsLoc(bgr) And GetRegime(AreaOwner(CorpsTarget(bgr))) = GetGameDataTurn()) Then
                            If GroupType(bgr) = 5 And dumcounter > 0 Then TempTogo = TempTogo

                            TempNrMove = 0
                            For bg2 = 1 To AreaCount
                                If AreaNarrowBorder(bg2, CorpsTarget(bgr)) > 0 AndAlso GetRegime(AreaOwner(bg2)) <> GetGameDataTurn() Then
                                    TempNrMove += 1
                                End If
                            Next
                            If CorpsStance(bgr) <> 2 Then
                                If makelog = True Then AddLog("NO POWER FOR GROUP MOVING THROUGH AREA..: " & GroupName(bgr))
                                TempTogo = 0
                            ElseIf CorpsMove(bgr) = 1 And TempNrMove = 0 Then
                                If makelog = True Then AddLog("3 * POWER FOR RETREAT MODE DEFENDER IF TARGET OF RETREAT IS NOT BORDERING ENEMY..: " & GroupName(bgr))
                                TempTogo = TempTogo * 4
                            ElseIf CorpsMove(bgr) = 1 Then
                                If makelog = True Then AddLog("3 * POWER FOR RETREAT MODE DEFENDER IF TARGET OF RETREAT IS NOT BORDERING ENEMY..: " & GroupName(bgr))
                                TempTogo = TempTogo * 2
                            ElseIf CorpsMove(bgr) <= 2 Then
                                If makelog = True Then AddLog("SECOND RETREAT OR RETREAT TO COMBATED AREA IS JUST NORMAL SCORE.: " & GroupName(bgr))
                                TempTogo = TempTogo * 1
                            Else
                                If makelog = True Then AddLog("OTHER.: " & GroupName(bgr))
                                TempTogo = TempTogo * 1
                            End If
                        End If


                        TempPos2 = 0
                        ' TempPos5 sums the contributions before entrenchment, stance and supply,
                        ' and later serves as the divisor for spreading defender losses.
                        TempPos5 += TempTogo

                        'if bottleneck, process differently
                        'advantage when your corps is bottlenecked is that you can use a different terrain (good terrain) as defense terrain
                        'without the corps being counted as defensive strength multiplied with defensive terrain.

                        If CorpsBottleneck(bgr) > 0 And CorpsOldDefend(bgr) = CorpsLoc(bgr) Then
                            If CorpsBottleneck(bgr) < TempDistCounter Then TempDistCounter = CorpsBottleneck(bgr)
                        End If

                        ' A bottlenecked corps still in its old defence area gets no entrenchment
                        ' bonus; the three branches act alike for every round from 1 on. Other
                        ' corps gain CorpsEntrench as a percentage, so 50 turns 100 into 150.
                        If CorpsBottleneck(bgr) > 0 And CorpsOldDefend(bgr) = CorpsLoc(bgr) And round >= 3 Then
                            If makelog = True Then AddLog("CORPS BOTTLENECK FOR OUR DEFENDERS.." & CorpsBottleneck(bgr).ToString)
                            TempPos2 = 1
                        ElseIf CorpsBottleneck(bgr) > 0 And CorpsOldDefend(bgr) = CorpsLoc(bgr) And round >= 2 Then
                            If makelog = True Then AddLog("CORPS BOTTLENECK FOR OUR DEFENDERS.." & CorpsBottleneck(bgr).ToString)
                            TempPos2 = 1
                        ElseIf CorpsBottleneck(bgr) > 0 And CorpsOldDefend(bgr) = CorpsLoc(bgr) And round >= 1 Then
                            If makelog = True Then AddLog("CORPS BOTTLENECK FOR OUR DEFENDERS.." & CorpsBottleneck(bgr).ToString)
                            TempPos2 = 1
                        Else
                            TempTogo = CInt(TempTogo * CSng((100 + CorpsEntrench(bgr)) / 100))
                        End If

                        ' Stance 3 cuts the contribution to 66 percent and a lack of friendly
                        ' supply cuts it to 20 percent; both can apply together.
                        If CorpsStance(bgr) = 3 Then TempTogo = CInt(TempTogo * 0.66)
                        If FriendlySupply(tab) < 1 Then TempTogo = CInt(TempTogo * 0.2)

                        POWDEF += TempTogo

                    ElseIf AreaBorder(tab, CorpsLoc(bgr)) > 0 Then
                    End If
                Next

                ' Area defence is applied once to the whole sum.
                If AreaDefensive(tab) > 0 Then
                    POWDEF = CInt(POWDEF * ((100 + AreaDefensive(tab)) / 100))
                End If

                If dumcounter > 0 And makelog = True Then AddLog("ENEMY POWER on " & GetAreaName(tab, True) & ". powon= " & Str(dumcounter) & ", powdef=" & Str(POWDEF) & " (core=" & Str(TempPos5) & ", neighbours=" & Str(TempPos4))

                ' The odds are pressure over defence. Pressure against no defence counts as 10 and
                ' is then capped at 9, while no pressure gives 0.
                If POWDEF = 0 And dumcounter > 0 Then
                    round2 = 10
                ElseIf dumcounter > 0 And POWDEF > 0 Then
                    round2 = dumcounter / POWDEF
                Else
                    round2 = 0
                End If

                TotDam = 0
                totdam2 = 0

                If round2 > 9 Then round2 = 9

                If round2 > 5 And round2 < 8 Then round2 = round2

                ' With odds above 1, TotDam is the loss to our defenders and totdam2 the loss to
                ' the counterattackers, each computed as pressure over a cost. For an attacking
                ' side, the costs are 6 over the root of the odds capped at 9 and at 2, so
                ' pressure 300 at odds 4 gives 100 and about 71.
                If round2 > 1 Then
                    If Attacker = True Then
                        temsng = 6 / Math.Sqrt(Math.Min(9, round2))
                        If game.Data.RuleVar(395) > 0 Then temsng = temsng * game.Data.RuleVar(395)

                        TotDam = CInt(dumcounter / temsng)

                        temsng = 6 / Math.Sqrt(Math.Min(2, round2))
                        If game.Data.RuleVar(395) > 0 Then temsng = temsng * game.Data.RuleVar(395)

                        totdam2 = CInt(dumcounter / temsng)

                    Else
                        ' For a defending side, the cost is 13 over the odds to the power 0.9.
                        ' Odds 4 give about 3.73, so pressure 300 inflicts 80 on us; with the cap
                        ' at 2 the cost is about 6.97, so 43 falls on them.
                        temsng = 13 / Math.Sqrt(Math.Pow(Math.Min(9, round2), 1.8))
                        If game.Data.RuleVar(395) > 0 Then temsng = temsng * game.Data.RuleVar(395)

                        TotDam = CInt(dumcounter / temsng)

                        temsng = 13 / Math.Sqrt(Math.Pow(Math.Min(2, round2), 1.8))
                        If game.Data.RuleVar(395) > 0 Then temsng = temsng * game.Data.RuleVar(395)

                        totdam2 = CInt(dumcounter / temsng)

                    End If
                ElseIf round2 > 0.5 Or StrAreaNegPow(tab) > 0 Then
                    'not enough to defend, so inflict less casualties
                    temsng = 6
                    If game.Data.RuleVar(395) > 0 Then temsng = temsng * game.Data.RuleVar(395)

                    ' With odds between 0.5 and 1, or a positive StrAreaNegPow, our side loses
                    ' pressure over 6 and the counterattackers lose pressure over 6 times the
                    ' odds. Pressure 300 at odds 0.8 gives 50 and about 62.
                    TotDam = CInt(dumcounter / temsng)

                    temsng = 6 * round2
                    If game.Data.RuleVar(395) > 0 Then temsng = temsng * game.Data.RuleVar(395)
                    totdam2 = CInt(dumcounter / temsng)
                Else
                    TotDam = 0
                    totdam2 = 0
                End If
                ' RuleVar 829, when positive, divides both losses.
                If game.Data.RuleVar(829) > 0 Then
                    TotDam = CInt(TotDam / game.Data.RuleVar(829))
                    totdam2 = CInt(totdam2 / game.Data.RuleVar(829))
                End If

                ' A bottleneck percentage below 100 scales the counterattackers' loss, so 60
                ' leaves 60 percent of it. The starting 9999 leaves the loss unchanged, and with
                ' no defence they lose nothing.
                If TempDistCounter > 0 And TempDistCounter < 100 Then totdam2 = totdam2 * (TempDistCounter / 100)
                If POWDEF = 0 Then totdam2 = 0

                If TotDam > 0 And makelog = True Then AddLog("COUNTERATTACK on " & GetAreaName(tab, True) & ". powon= " & Str(dumcounter) & ", powdef=" & Str(POWDEF) & " (core=" & Str(TempPos5) & ", neighbours=" & Str(TempPos4) & ". CAUSES " & Str(TotDam) & " dammage on defender.  And " & Str(totdam2) & " dammage on attacker. (ratio is " & Str(round2) & ")")

                If tab = 31 And AreaGroupCount = 1 And dumcounter > 0 And POWDEF = 0 Then tab = tab

                ' Losses are applied only when our side takes damage.
                If TotDam > 0 Then
                    TempTogo = 0
                    TempMovx = -1
                    TempStep = 0
                    TempPower5 = 0
                    TempFrom = 0
                    ll = 0

                    ' TempPower2 keeps the pressure before losses as the basis for splitting
                    ' totdam2 over sources, and dumcounter is reused to re-sum what remains.
                    TempPower2 = dumcounter
                    dumcounter = 0

                    For bgr = 0 To GroupCounter
                        ' Corps passing through are spared. Each other corps here loses TotDam
                        ' times its strength over TempPos5 plus TempPos4; TempPos4 stays 0 in this
                        ' method, so the divisor is the summed defence before modifiers. TempFrom
                        ' counts the damage actually absorbed and TempTogo the strength left, so a
                        ' TempTogo of 0 means no defender remains or none was present.
                        If CorpsLoc(bgr) = tab And TempPos5 > 0 Then
                            TempPower5 = 1
                            If CorpsLoc(bgr) > -1 And CorpsTarget(bgr) > -1 AndAlso (CorpsTarget(bgr) <> CorpsLoc(bgr) And GetRegime(AreaOwner(CorpsTarget(bgr))) = GetGameDataTurn()) Then
                                TempPower5 = 0
                            End If
                            If TempPower5 = 1 Then
                                tpw = CInt(TotDam * ((CorpsTempStrength(bgr)) / (TempPos5 + TempPos4)))

                                TempFrom += tpw

                                tzg = tpw
                                If tzg > CorpsTempStrength(bgr) Then tzg = CorpsTempStrength(bgr)

                                CorpsTempStrength(bgr) -= tpw
                                CorpsPowerLeft(bgr) += tzg
                                If CorpsFirstAreaBattle(bgr) = 0 Then CorpsFirstAreaBattle(bgr) = tab
                                If CorpsTempStrength(bgr) < 0 Then TempFrom += CorpsTempStrength(bgr)

                                If CorpsTempStrength(bgr) < 0 Then CorpsTempStrength(bgr) = 0

                                TempTogo += CorpsTempStrength(bgr)

                            End If
                        ElseIf AreaBorder(tab, CorpsLoc(bgr)) > 0 And TempPos5 + TempPos4 > 0 Then
                            'corps that is counterattacked may stay a bit away from enemy to defend its core
                        End If
                    Next

                    If totdam2 > 0 And att = 1 Then totdam2 = totdam2

                    ' att now counts the sources that actually take losses.
                    att = 0

                    'put total casualties from counterattack on enemy
                    For tdc = 1 To AreaCount
                        ' Each hostile, enemy-held neighbour across any border takes its part of
                        ' totdam2, in proportion to its pressure share over TempPower2, using the
                        ' same build-up tiers as before. A share of 100 out of 300 against a loss
                        ' of 71 gives 24. TempMovx ends as the owner of the last such neighbour.
                        If tdc <> tab And AreaBorder(tab, tdc) > 0 And TempPower2 > 0 AndAlso GetRegime(AreaOwner(tdc)) <> GetGameDataTurn() AndAlso game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), GetRegime(AreaOwner(tdc))) = True Then
                            If AreaOwner(tdc) > -1 Then TempMovx = AreaOwner(tdc)

                            tpw = 0

                            If AreaNarrowBorder(tab, tdc) > 0 And AreaBorderNoBridge(tab, tdc) < 1 Then
                                'WHEN GEOGRAPHICALLY THE ATTACK RODE OVER LAND, ADD POINTS FROM MORE SOURCES IF BORDER MOBILITY IS DIFFERENT
                                If StrCounterAttack(tdc, tab) - game.Data.RuleVar(831) >= AreaBorder(tab, tdc) + 10 Then
                                    tpw = totdam2 * ((AreaEnemy(tdc) * AreaFuzzyVP(tab)) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(tdc)) / TempPower2)
                                ElseIf StrCounterAttack(tdc, tab) - game.Data.RuleVar(831) >= AreaBorder(tab, tdc) Then
                                    tpw = totdam2 * (AreaEnemy(tdc) * 0.2 * AreaFuzzyVP(tab) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(tdc)) / TempPower2)
                                ElseIf game.Data.RuleVar(826) = 0 And StrCounterAttack(tdc, tab) - game.Data.RuleVar(831) >= AreaBorder(tab, tdc) / 2 Then
                                    tpw = totdam2 * (AreaEnemy(tdc) * 0.1 * AreaFuzzyVP(tab) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(tdc)) / TempPower2)
                                End If
                            Else
                                'normal situation: just add the points.
                                If StrCounterAttack(tdc, tab) - game.Data.RuleVar(831) >= AreaBorder(tab, tdc) Then
                                    tpw = totdam2 * ((AreaEnemy(tdc) * AreaFuzzyVP(tab)) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(tdc)) / TempPower2)
                                ElseIf game.Data.RuleVar(826) = 0 And StrCounterAttack(tdc, tab) - game.Data.RuleVar(831) >= AreaBorder(tab, tdc) / 2 Then
                                    tpw = totdam2 * (AreaEnemy(tdc) * 0.1 * AreaFuzzyVP(tab) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(tdc)) / TempPower2)
                                End If

                            End If

                            ' The loss lands only where the build-up minus RuleVar 831 reaches
                            ' half the border value, or the build-up plus RuleVar 831 reaches the
                            ' full value. dumcounter then re-sums the remaining shares, and att
                            ' counts the source.
                            If (StrCounterAttack(tdc, tab) - game.Data.RuleVar(831) >= AreaBorder(tab, tdc) / 2) Or (StrCounterAttack(tdc, tab) + game.Data.RuleVar(831) >= AreaBorder(tab, tdc)) Then
                                AreaEnemy(tdc) -= tpw
                                If makelog = True Then AddLog(GetAreaName(tdc, True) & " LOSES " & Str(tpw))

                                If AreaEnemy(tdc) < 0 Then AreaEnemy(tdc) = 0

                                dumcounter += CInt(AreaEnemy(tdc) * AreaFuzzyVP(tab) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(tdc)))

                                att += 1
                            End If


                        End If
                    Next


                    'EXPERIMENTAL:  If enemy retreats, give the area free to the defender


                    If TempMovx = -1 Then
                        ' With no hostile neighbour found, every awake regime not allied with us
                        ' is tried in turn, so the highest-numbered one becomes the new owner. The
                        ' full pressure before losses then counts as moving in.
                        For tdc = 0 To game.Data.RegimeCounter
                            If Not game.Data.RegimeObj(tdc).Sleep Then
                                If game.HandyFunctionsObj.IsAlliedOrSelf(tdc, GetGameDataTurn(), False) = False Then
                                    TempMovx = tdc
                                    TempStep = TempPower2
                                    dumcounter = TempPower2
                                    If TempStep > 0 Then att = 1
                                End If
                            End If
                        Next
                    End If


                    ' The area falls only when no defender strength is left, a new owner is known,
                    ' pressure remains and at least one source took part.
                    If TempTogo = 0 And TempMovx > -1 And dumcounter > 0 And att > 0 Then
                        If makelog = True Then AddLog("COUNTERATTACK ON " & GetAreaName(tab, True) & " SUCCEEDS!!! ENEMY TROOPS MOVE IN. " & Str(dumcounter / att) & " points move in.")

                        ' Only corps passing through are moved on. Each steps to its target,
                        ' advances one route step, takes that step's area as its new target, and
                        ' has its progress reset. Past step 5 the new target becomes 0.
                        For bgr = 0 To GroupCounter
                            If CorpsLoc(bgr) = tab And TempPos5 > 0 Then
                                TempPower5 = 1
                                If CorpsLoc(bgr) > -1 And CorpsTarget(bgr) > -1 AndAlso (CorpsTarget(bgr) <> CorpsLoc(bgr) And GetRegime(AreaOwner(CorpsTarget(bgr))) = GetGameDataTurn()) Then
                                    TempPower5 = 0
                                End If
                                If TempPower5 = 0 Then
                                    If bgr = 7 Then bgr = bgr
                                    TempTogo = straty.FindNr(bgr, -1, -1, -1, -1, -1)
                                    CorpsLoc(bgr) = CorpsTarget(bgr)
                                    CorpsMove(bgr) += 1
                                    TempPos2 = 0
                                    If CorpsMove(bgr) = 1 Then TempPos2 = straty.Data1(TempTogo)
                                    If CorpsMove(bgr) = 2 Then TempPos2 = straty.Data2(TempTogo)
                                    If CorpsMove(bgr) = 3 Then TempPos2 = straty.Data3(TempTogo)
                                    If CorpsMove(bgr) = 4 Then TempPos2 = straty.Data4(TempTogo)
                                    If CorpsMove(bgr) = 5 Then TempPos2 = straty.Data5(TempTogo)
                                    CorpsTarget(bgr) = TempPos2
                                    CorpsMoveProgress(bgr) = 0
                                    If makelog = True Then AddLog("MOVED FRIENDLY " & GroupName(bgr) & " TO " & GetAreaName(CorpsLoc(bgr), True) & ", NEW TARGET: " & GetAreaName(CorpsTarget(bgr), True))
                                End If
                            End If
                        Next

                        'distribute enemy dammage for counterattack
                        For tdc = 1 To AreaCount
                            If tdc <> tab And AreaBorder(tab, tdc) > 0 AndAlso GetRegime(AreaOwner(tdc)) <> GetGameDataTurn() AndAlso game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn(), GetRegime(AreaOwner(tdc))) = True Then
                                ' Each source sends (dumcounter / 2) / att times its share over
                                ' dumcounter, which equals its share over twice att. A share of 90
                                ' with att 3 sends 15, and a source never sends more than it
                                ' holds. TempStep sums what moves in.
                                tpw = CInt((dumcounter / 2) / att * (CInt((AreaEnemy(tdc) * AreaFuzzyVP(tab)) / Math.Max(GetAreaEnemyNeighbourCountFuzzyVP(tdc), 1)) / dumcounter))
                                If tpw > AreaEnemy(tdc) Then tpw = AreaEnemy(tdc)

                                AreaEnemy(tdc) -= tpw
                                If makelog = True And tpw > 0 Then AddLog("FROM " & GetAreaName(tdc, True) & " : " & Str(tpw))
                                TempStep += tpw
                                If AreaEnemy(tdc) < 0 Then AreaEnemy(tdc) = 0

                                ' A source that reports no enemy neighbours is emptied into this
                                ' area: entirely when defending and half when attacking. It ends
                                ' at 0 in both cases.
                                If GetAreaEnemyNeighbourCount(tdc) = 0 Then
                                    If Attacker = False Then
                                        'ATTACKER IS ALREADY ABROAD, AND DEFENDERS JUST DONT ATTACK BACK
                                        TempStep += AreaEnemy(tdc)
                                        AreaEnemy(tdc) = 0
                                    End If

                                    If Attacker = True Then
                                        'DEFENDER IS AWAY, AND CAN'T PUT PRESSURE ON US RIGHT NOW
                                        TempStep += CInt(AreaEnemy(tdc) / 2)
                                        AreaEnemy(tdc) = AreaEnemy(tdc) / 2
                                    End If

                                    If makelog = True And tpw > 0 Then AddLog("ALL FROM " & GetAreaName(tdc, True) & " : " & Str(AreaEnemy(tdc)))
                                    AreaEnemy(tdc) = 0
                                End If

                            End If
                        Next

                        'change areaowner to new owner (king or whatever)
                        'place all surpluss enemy points into counterattackers area
                        AreaOwner(tab) = TempMovx
                        AreaEnemy(tab) = TempStep

                        ' The build-up of this now enemy-held area against each bordering area of
                        ' ours restarts at -8, so two calls adding 4 each bring it back to 0.
                        For tdc = 1 To AreaCount
                            'STOP DEFENDING ANOTHER BANKS IN FAVOR OF THIS BANK
                            If tdc <> tab And AreaBorder(tab, tdc) > 0 AndAlso GetRegime(AreaOwner(tdc)) = GetGameDataTurn() Then
                                StrCounterAttack(tab, tdc) = -8
                            End If
                        Next

                        'IF THERE IS ANY ENEMY AREA LEFT THAT HAS NO MORE NEIGHBOURS THAT ARE ENEMY HELD, LET USE IT AS A RESERVOIR TO PUT
                        'REMAINING ENEMY INTO
                        TempStep = 0
                        ' Enemy-held neighbours that report no enemy neighbours are pooled into
                        ' this area, so their strength ends up in one place.
                        For tdc = 1 To AreaCount
                            If tdc <> tab And AreaBorder(tab, tdc) > 0 AndAlso GetRegime(AreaOwner(tdc)) <> GetGameDataTurn() AndAlso GetAreaEnemyNeighbourCount(tdc) = 0 Then
                                TempStep += AreaEnemy(tdc)
                                AreaEnemy(tdc) = 0
                            End If
                        Next
                        If TempStep > 0 Then
                            AreaEnemy(tab) += TempStep
                        End If

                    End If
                End If
            End If
' Areas of other groups land here. Everything changed above stays in the shared arrays for the
' areas that follow.
skip220:
        Next
    End Sub

End Class
