' Scores a candidate move of the units in the move matrix, where each unit's X/Y is its current
' hex and TempX/TempY is the hex the candidate move puts it in. GetScoreForMovingIn builds a
' reward from three parts: units closing on attack markers that fit their category, garrison power
' freed or sent toward the group HQ's defend and fallback area centres, and divisional stay-close
' bonuses. getscoreforhexoccupation_hq and getscoreforhexoccupation_enemydistance each take a
' running pts total and return it reduced by penalties. The penalties are for HQ placement and for
' HQ or category-3 units ending near enemies or in ports. getscoreforhexoccupation_setmove returns
' nothing; it walks each unit's path back through MoveMatrixCameFrom and marks claimed hexes in
' HexOccupyMatrix and TempOwner. All four read the shared move matrix, OpGroup and the class's
' area and supply matrices, so they depend on those being filled for the current candidate first.
Partial Public Class NewAIClass

    ''' <summary>
    ''' Set only by getscoreforhexoccupation_hq: the rounded average Gethqpow over the
    ''' non-category-3 units whose HQ is the group HQ, or 0 when there are none; it keeps the value
    ''' from the latest call.
    ''' </summary>
    Public TempAverageHQPower As Integer


#Region "Scoring"

#Region "Movement to attack markers"

    ''' <summary>
    ''' The result accumulates in the function name, starting at 0. tempMove's Data1 entries index
    ''' the move matrix and its Data2 entries give the marker each unit is assigned to.
    ''' </summary>
    Public Function GetScoreForMovingIn(ByRef tempMove As SimpleList, ByVal makelog As Boolean) As Integer
        ' thq is used below as a UnitObj index for AIAttackStyle, AIDefend and AIFallback without
        ' a check.
        Dim thq As Integer = GetGroupHQ(OpGroup)


        ' r is the average unit power; each garrison bonus below is only paid when its cap reaches
        ' r.
        Dim r As Integer = GetAverageUnitPowerPointsAbsolute()
        Dim ptid As Integer
        Dim tFortDef_Left As Integer = 0
        Dim tFortDef_Stay As Integer = 0
        Dim tFortDef_Cumtarget As Integer = 0
        Dim tFortDef_Bonus As Integer = 0
        Dim tFortFal_Left As Integer = 0
        Dim tFortFal_Stay As Integer = 0
        Dim tFortFal_Cumtarget As Integer = 0
        Dim tFortFal_Bonus As Integer = 0
        Dim portscore As Integer = 0
        ' tpow starts at 1, so an empty matrix still gives 1. It then adds the power of each
        ' non-HQ move-matrix unit without a TempGroup, and it scales both garrison bonuses.
        Dim tpow As Integer = 1
        For f As Integer = 0 To MoveMatrixCounter
            Dim tid As Integer = MoveMatrixUnit(f)
            If game.Data.UnitObj(tid).IsHQ = False And game.Data.UnitObj(tid).TempGroup = -1 Then tpow += game.HandyFunctionsObj.GetPowerPtsAbsolute(tid, False, True)
        Next

        ' d picks the list and the categories scored on it: 0 takes category 1, plus category 4
        ' when the engineer list is empty; 1 takes categories 2 and 5; 2 takes category 3; 3 takes
        ' category 4 only when engineer markers exist. So a category-4 unit is scored on exactly
        ' one of lists 0 and 3.
        For d As Integer = 0 To 3
            Dim mlist As SimpleList
            If d = 0 Then mlist = MarkerList
            If d = 1 Then mlist = ArtMarkerList
            If d = 2 Then mlist = AirMarkerList
            If d = 3 Then mlist = EngineerMarkerList
            For i As Integer = 0 To mlist.Counter
                ' startsit and enddist sum the start and end distances of units that got closer,
                ' and closecount counts those units. allowcount counts every eligible assigned
                ' unit not marked TempAttacked. ratio counts closers that started where tArea is 0
                ' or less while the marker's Data5 is positive.
                Dim startsit As Integer = 0
                Dim enddist As Integer = 0
                Dim ratio As Integer = 0
                Dim closecount As Integer = 0
                Dim allowcount As Integer = 0
                For e As Integer = 0 To tempMove.Counter
                    ptid = MoveMatrixUnit(tempMove.Data1(e))
                    Dim allow As Integer = 0
                    If d = 0 AndAlso (game.Data.UnitObj(ptid).TempCategory = 1 Or (EngineerMarkerList.Counter = -1 And game.Data.UnitObj(ptid).TempCategory = 4)) Then allow = 1
                    If d = 1 And game.Data.UnitObj(ptid).TempCategory = 2 Then allow = 1
                    If d = 1 And game.Data.UnitObj(ptid).TempCategory = 5 Then allow = 1
                    If d = 2 And game.Data.UnitObj(ptid).TempCategory = 3 Then allow = 1
                    If d = 3 And game.Data.UnitObj(ptid).TempCategory = 4 And EngineerMarkerList.Counter > -1 Then allow = 1
                    ' A strategic-mode unit whose candidate hex has no road is excluded from every
                    ' list, overriding the category match.
                    If game.Data.UnitObj(ptid).TempStrategic = True And game.HandyFunctionsObj.HasHexRoad(game.Data.UnitObj(ptid).TempX, game.Data.UnitObj(ptid).TempY, 0) = False Then allow = 0


                    If allow = 1 Then
                        ' Only the marker named in Data2 counts, so a unit feeds at most one
                        ' marker per list.
                        If tempMove.Data2(e) = i Then
                            If game.Data.UnitObj(ptid).TempAttacked = False Then
                                ' dif is measured from the current position and rat from the
                                ' candidate hex. A unit adds to startsit and enddist only when rat
                                ' is smaller, so holding still or moving away earns nothing for
                                ' the marker.
                                Dim dif As Integer = game.HandyFunctionsObj.Distance(game.Data.UnitObj(ptid).X, game.Data.UnitObj(ptid).Y, 0, mlist.Data1(i), mlist.Data2(i), 0, 9999)
                                Dim rat As Integer = game.HandyFunctionsObj.Distance(game.Data.UnitObj(ptid).TempX, game.Data.UnitObj(ptid).TempY, 0, mlist.Data1(i), mlist.Data2(i), 0, 9999)

                                allowcount += 1
                                If dif > rat Then
                                    startsit += dif : enddist += rat : closecount += 1
                                    If tArea(game.Data.UnitObj(ptid).X, game.Data.UnitObj(ptid).Y) <= 0 And mlist.Data5(i) > 0 Then ratio += 1
                                End If
                            End If
                        End If
                    End If
                Next

                Dim thisscore As Integer
                If mlist.Data5(i) > -1 Then
                    ' The base grows with the marker's Data5 and the square root of allowcount:
                    ' Data5 40 with 4 units gives Sqrt(40*10*2) = 28.28, stored as 28. A Data5
                    ' below 0 gives 0.
                    thisscore = Math.Sqrt(mlist.Data5(i) * 10 * Math.Sqrt(allowcount))
                Else
                    thisscore = 0
                End If
                ' Values above 100 are compressed: 200 becomes 100 + CInt(Sqrt(100)*3) = 130.
                If thisscore > 100 Then thisscore = 100 + CInt(Math.Sqrt(thisscore - 100) * 3)
                ' ratio never exceeds closecount, so the factor is CInt(10 * share), from 0 to 10.
                ' One of 2 closers qualifying gives 5, while 1 of 30 rounds to 0 and wipes the
                ' score.
                If ratio > 0 Then thisscore = thisscore * CInt(10 * (ratio / closecount))

                ' startsit is positive exactly when closecount is, because each closer adds dif >
                ' rat >= 0. So with no closer the marker scores 0, and otherwise startsit >
                ' enddist always holds below.
                If startsit = 0 Then
                    thisscore = 0
                Else
                    If startsit > enddist Then
                        If thisscore > 0 Then
                            ' Keeps the share of summed distance closed: startsit 10 and enddist 4
                            ' keep 60%. A positive score that rounds to 0 is lifted to 1, so any
                            ' approach counts.
                            thisscore = CInt(thisscore * (1 - (enddist / startsit)))
                            If thisscore = 0 Then thisscore = 1
                        End If
                        ' Attack style 3 takes the square root here and adjusts for position;
                        ' other styles take it just after this block. ptid here still holds the
                        ' unit of the last tempMove entry from the loop above, not necessarily a
                        ' unit that approached this marker.
                        If game.Data.UnitObj(thq).AIAttackStyle = 3 Then
                            thisscore = CInt(Math.Sqrt(thisscore))
                            If game.Data.UnitObj(ptid).TempCategory <> 3 Then
                                ' When the unit starts and ends in the frontline area, a score
                                ' toward an own or allied hex is flattened: 25 becomes Sqrt(25*3),
                                ' rounded to 9. Every such score is then divided by 8. A unit
                                ' starting off the frontline instead multiplies by its distance
                                ' from the frontline, at most 8.
                                If Me.FrontlineArea(game.Data.UnitObj(ptid).TempX, game.Data.UnitObj(ptid).TempY) = 1 And Me.FrontlineArea(game.Data.UnitObj(ptid).X, game.Data.UnitObj(ptid).Y) = 1 Then
                                    If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.Turn, game.Data.MapObj(0).HexObj(mlist.Data1(i), mlist.Data2(i)).Regime, False) = True Then thisscore = CInt(Math.Sqrt(thisscore * Math.Min(3, thisscore)))
                                    thisscore = CInt(thisscore / 8)
                                Else
                                    If Me.FrontlineArea(game.Data.UnitObj(ptid).X, game.Data.UnitObj(ptid).Y) = 0 Then thisscore = thisscore * Math.Min(8, Me.DistFromFrontline(game.Data.UnitObj(ptid).X, game.Data.UnitObj(ptid).Y))
                                End If

                                ' The inner test repeats the outer one, so approaching an
                                ' AIDefend-area marker from outside that area multiplies by 6 in
                                ' total.
                                If Me.AreaMatrixNarrow(mlist.Data1(i), mlist.Data2(i)) = game.Data.UnitObj(thq).AIDefend And Not (Me.AreaMatrixNarrow(game.Data.UnitObj(ptid).X, game.Data.UnitObj(ptid).Y) = game.Data.UnitObj(thq).AIDefend) Then
                                    thisscore = thisscore * 2
                                    If Me.AreaMatrixNarrow(game.Data.UnitObj(ptid).X, game.Data.UnitObj(ptid).Y) <> game.Data.UnitObj(thq).AIDefend Then thisscore = thisscore * 3
                                End If
                            End If
                            ' Ending in a hex whose regime matches the start hex's regime halves
                            ' the score.
                            If GetRegime(game.Data.MapObj(0).HexObj(game.Data.UnitObj(ptid).TempX, game.Data.UnitObj(ptid).TempY).Regime) = GetRegime(game.Data.MapObj(0).HexObj(game.Data.UnitObj(ptid).X, game.Data.UnitObj(ptid).Y).Regime) Then thisscore = CInt(thisscore / 2)

                        End If
                        If Not game.Data.UnitObj(thq).AIAttackStyle = 3 And thisscore > 0 Then thisscore = Math.Sqrt(thisscore)
                        ' With more than one closer, the score is multiplied by their number:
                        ' three closers triple it.
                        If closecount > 1 Then thisscore = thisscore * closecount

                        ' Starting where tArea is below 1, toward a marker in the HQ's defend or
                        ' fallback area, multiplies by 10. The x5 on the next test is checked
                        ' separately, so both multiply when both hold.
                        If tArea(game.Data.UnitObj(ptid).X, game.Data.UnitObj(ptid).Y) < 1 AndAlso (Me.AreaMatrixNarrow(mlist.Data1(i), mlist.Data2(i)) = game.Data.UnitObj(thq).AIDefend Or Me.AreaMatrixNarrow(mlist.Data1(i), mlist.Data2(i)) = game.Data.UnitObj(thq).AIFallback) Then thisscore = thisscore * 10

                        If Me.AreaMatrixNarrow(game.Data.UnitObj(ptid).X, game.Data.UnitObj(ptid).Y) = game.Data.UnitObj(thq).AIFallback AndAlso Me.AreaMatrixNarrow(mlist.Data1(i), mlist.Data2(i)) = game.Data.UnitObj(thq).AIDefend Then thisscore = thisscore * 5

                        If makelog = True Then AddLog("Normal Marker #" & Str(i) & ", startsit=" & Str(startsit) & "hex , enddist=" & Str(enddist) & "hex, closecount=" & Str(closecount) & " MOVING IN SCORE =" & Str(thisscore))
                    End If
                End If

                If thisscore > 0 Then thisscore = thisscore
                ' Every marker of every list adds its score, zeros included.
                GetScoreForMovingIn += thisscore
            Next
        Next

        ' Garrison pass over the move matrix, limited to non-HQ category-1 units with no TempGroup
        ' and a hex speed of at most 6.
        For e As Integer = 0 To MoveMatrixCounter
            ptid = MoveMatrixUnit(e)
            If game.Data.UnitObj(ptid).TempCategory = 1 And Not game.Data.UnitObj(ptid).IsHQ And game.Data.UnitObj(ptid).TempGroup = -1 Then
                If GetHexSpeedofUnit(ptid, True) <= 6 Then 'We don't want truck units
                    If game.Data.UnitObj(thq).AIDefend > -1 Then
                        ' A unit now on the defend area's centre counts as Left when its candidate
                        ' hex differs and as Stay when it is the same; the two are exclusive.
                        If game.Data.UnitObj(ptid).X = AreaCenter(game.Data.UnitObj(thq).AIDefend).x And game.Data.UnitObj(ptid).Y = AreaCenter(game.Data.UnitObj(thq).AIDefend).y Then
                            If Not (game.Data.UnitObj(ptid).TempX = AreaCenter(game.Data.UnitObj(thq).AIDefend).x And game.Data.UnitObj(ptid).TempY = AreaCenter(game.Data.UnitObj(thq).AIDefend).y) Then
                                tFortDef_Left += game.HandyFunctionsObj.GetPowerPtsAbsolute(ptid, False, True)
                                If makelog Then Me.AddLog("DEFEND GARRISON: Unit Left = " & game.Data.UnitObj(ptid).Name.ToString)
                            End If
                            If game.Data.UnitObj(ptid).TempX = AreaCenter(game.Data.UnitObj(thq).AIDefend).x And game.Data.UnitObj(ptid).TempY = AreaCenter(game.Data.UnitObj(thq).AIDefend).y Then
                                tFortDef_Stay += game.HandyFunctionsObj.GetPowerPtsAbsolute(ptid, False, True)
                                If makelog Then Me.AddLog("DEFEND GARRISON: Unit Stayed = " & game.Data.UnitObj(ptid).Name.ToString)
                            End If
                        End If
                        ' Units whose FinalX/FinalY is the centre add full power to Cumtarget.
                        ' They add power divided by a third of the remaining distance (rounded, at
                        ' least 1) to Bonus: power 60 at 7 hexes adds 60/2 = 30, so nearer units
                        ' weigh more.
                        If game.Data.UnitObj(ptid).FinalX = AreaCenter(game.Data.UnitObj(thq).AIDefend).x And game.Data.UnitObj(ptid).FinalY = AreaCenter(game.Data.UnitObj(thq).AIDefend).y Then
                            Dim dis As Integer = game.HandyFunctionsObj.Distance(game.Data.UnitObj(ptid).TempX, game.Data.UnitObj(ptid).TempY, 0, game.Data.UnitObj(ptid).FinalX, game.Data.UnitObj(ptid).FinalY, 0, 9999)
                            dis = CInt(dis / 3)
                            If dis <= 0 Then dis = 1
                            tFortDef_Cumtarget += game.HandyFunctionsObj.GetPowerPtsAbsolute(ptid, False, True)
                            tFortDef_Bonus += CInt(game.HandyFunctionsObj.GetPowerPtsAbsolute(ptid, False, True) / dis)
                            If makelog Then Me.AddLog("DEFEND GARRISON: Unit Approaches / Is present = " & game.Data.UnitObj(ptid).Name.ToString)
                        End If
                    End If
                    ' Same accounting for the fallback area centre, into the tFortFal totals.
                    If game.Data.UnitObj(thq).AIFallback > -1 Then
                        If game.Data.UnitObj(ptid).X = AreaCenter(game.Data.UnitObj(thq).AIFallback).x And game.Data.UnitObj(ptid).Y = AreaCenter(game.Data.UnitObj(thq).AIFallback).y Then
                            If Not (game.Data.UnitObj(ptid).TempX = AreaCenter(game.Data.UnitObj(thq).AIFallback).x And game.Data.UnitObj(ptid).TempY = AreaCenter(game.Data.UnitObj(thq).AIFallback).y) Then
                                tFortFal_Left += game.HandyFunctionsObj.GetPowerPtsAbsolute(ptid, False, True)
                                If makelog Then Me.AddLog("FALLBACK GARRISON: Unit Left = " & game.Data.UnitObj(ptid).Name.ToString)
                            End If
                            If game.Data.UnitObj(ptid).TempX = AreaCenter(game.Data.UnitObj(thq).AIFallback).x And game.Data.UnitObj(ptid).TempY = AreaCenter(game.Data.UnitObj(thq).AIFallback).y Then
                                tFortFal_Stay += game.HandyFunctionsObj.GetPowerPtsAbsolute(ptid, False, True)
                                If makelog Then Me.AddLog("FALLBACK GARRISON: Unit Stayed = " & game.Data.UnitObj(ptid).Name.ToString)
                            End If
                        End If
                        If game.Data.UnitObj(ptid).FinalX = AreaCenter(game.Data.UnitObj(thq).AIFallback).x And game.Data.UnitObj(ptid).FinalY = AreaCenter(game.Data.UnitObj(thq).AIFallback).y Then
                            Dim dis As Integer = game.HandyFunctionsObj.Distance(game.Data.UnitObj(ptid).TempX, game.Data.UnitObj(ptid).TempY, 0, game.Data.UnitObj(ptid).FinalX, game.Data.UnitObj(ptid).FinalY, 0, 9999)
                            dis = CInt(dis / 3)
                            If dis <= 0 Then dis = 1
                            tFortFal_Cumtarget += game.HandyFunctionsObj.GetPowerPtsAbsolute(ptid, False, True)
                            tFortFal_Bonus += CInt(game.HandyFunctionsObj.GetPowerPtsAbsolute(ptid, False, True) / dis)
                            If makelog Then Me.AddLog("FALLBACK GARRISON: Unit Approaches / Is present = " & game.Data.UnitObj(ptid).Name.ToString)
                        End If
                    End If
                End If
            End If
        Next

        ' The cap portmaxbase is 15% of tpow, limited to 1.5 r, and nothing is scored unless it is
        ' at least r.
        If game.Data.UnitObj(thq).AIDefend > -1 Then
            Dim portmaxbase As Integer = CInt(tpow * 0.15)
            If portmaxbase > r * 1.5 Then portmaxbase = CInt(r * 1.5)
            If portmaxbase >= r Then
                ' Leaving power is capped, then offset by staying power and floored at 0.
                ' portreleased is the targeting power beyond that net loss, so when positive,
                ' Cumtarget is positive too.
                If portmaxbase < tFortDef_Left Then tFortDef_Left = portmaxbase
                If tFortDef_Stay > 0 Then tFortDef_Left -= tFortDef_Stay : If tFortDef_Left < 0 Then tFortDef_Left = 0
                Dim portreleased As Integer = tFortDef_Cumtarget - tFortDef_Left
                If portreleased > 0 Then
                    If portreleased > portmaxbase Then portreleased = portmaxbase
                    ' Worked: tpow 1001 and r 100 give cap 150. Left 200 becomes 150, then 100
                    ' after Stay 50. Cumtarget 180 releases 80, and with Bonus 120,
                    ' CInt(0.4*1001*(80/150)*(120/180)) = 142.
                    portscore = CInt(0.4 * tpow * (portreleased / portmaxbase) * (tFortDef_Bonus / tFortDef_Cumtarget))
                    GetScoreForMovingIn += portscore
                End If
                If makelog = True Then AddLog("DEFEND GARRISON. pts leaving=" & Trim(Str(tFortDef_Left)) & ", pts targetting " & Trim(Str(tFortDef_Cumtarget)) & ", pts being there " & Trim(Str(tFortDef_Stay)) & "... SCORE BONUS =" & Str(portscore))
            End If
        End If

        ' The fallback cap is 7.5% of tpow limited to r, so the next test passes only when the cap
        ' ends exactly at r; the weight is 0.2 instead of 0.4.
        If game.Data.UnitObj(thq).AIFallback > -1 Then
            Dim portmaxbase As Integer = CInt(tpow * 0.075)
            If portmaxbase > r * 1 Then portmaxbase = r * 1
            If portmaxbase >= r Then
                If portmaxbase < tFortFal_Left Then tFortFal_Left = portmaxbase
                If tFortFal_Stay > 0 Then tFortFal_Left -= tFortFal_Stay : If tFortFal_Left < 0 Then tFortFal_Left = 0
                Dim portreleased As Integer = tFortFal_Cumtarget - tFortFal_Left
                If portreleased > 0 Then
                    If portreleased > portmaxbase Then portreleased = portmaxbase
                    portscore = CInt(0.2 * tpow * (portreleased / portmaxbase) * (tFortFal_Bonus / tFortFal_Cumtarget))
                    GetScoreForMovingIn += portscore
                End If
                If makelog = True Then AddLog("FALLBACK GARRISON. pts leaving=" & Trim(Str(tFortFal_Left)) & ", pts targetting " & Trim(Str(tFortFal_Cumtarget)) & ", pts being there " & Trim(Str(tFortFal_Stay)) & "... SCORE BONUS =" & Str(portscore))
            End If
        End If

        If makelog Then Me.AddLog("DIVISIONAL STAY-CLOSE BONUS REWARD")
        ' Every move-matrix unit, index 0 included, with a positive prognosis adds bonus/10 of its
        ' power: bonus 5 and power 40 add 20.
        For f As Integer = 0 To MoveMatrixCounter
            Dim tid As Integer = MoveMatrixUnit(f)
            Dim bonus As Integer = game.HandyFunctionsObj.GetDivBonusPrognosis(tid)
            If bonus > 0 Then
                bonus = CInt(bonus / 10 * game.HandyFunctionsObj.GetPowerPtsAbsolute(tid, False, True))
                If makelog Then Me.AddLog(game.Data.UnitObj(tid).Name & " gets +" & bonus.ToString & " DIV BONUS")
                GetScoreForMovingIn += bonus
            End If
        Next

    End Function

    ''' <summary>
    ''' Returns pts minus HQ penalties. Each moved AI-group HQ is charged for supply, roads and
    ''' advance axis at its candidate hex; then two shortfall penalties come from the HQ power of
    ''' units under the group HQ.
    ''' </summary>
    Public Function getscoreforhexoccupation_hq(ByVal pts As Integer, ByVal makelog As Boolean) As Integer
        Dim thq As Integer = GetGroupHQ(OpGroup)
        With Me
            ' Starting at 1 skips move-matrix entry 0; num is never negative.
            For f As Integer = 1 To MoveMatrixCounter
                Dim num As Integer = f
                If num > -1 Then
                    Dim r As Integer
                    Dim tid As Integer = MoveMatrixUnit(num)
                    Dim x1 As Integer = game.Data.UnitObj(tid).X
                    Dim y1 As Integer = game.Data.UnitObj(tid).Y
                    Dim x2 As Integer = game.Data.UnitObj(tid).TempX
                    Dim y2 As Integer = game.Data.UnitObj(tid).TempY
                    If game.Data.UnitObj(tid).IsHQ = True And game.Data.UnitObj(tid).AIGroup > -1 Then
                        r = 0
                        ' Up to RuleVar(51) the penalty is half the SupplyMatrixReal value. Above
                        ' it, 200, 500 and 1250 are added for each of RuleVar(51), (52) and (53)
                        ' exceeded.
                        If SupplyMatrixReal(x2, y2) <= game.Data.RuleVar(51) Then r += CInt(SupplyMatrixReal(x2, y2) / 2)
                        If SupplyMatrixReal(x2, y2) > game.Data.RuleVar(51) Then r += 200
                        If SupplyMatrixReal(x2, y2) > game.Data.RuleVar(52) Then r += 500
                        If SupplyMatrixReal(x2, y2) > game.Data.RuleVar(53) Then r += 1250
                        ' No road adds 1000. AdvanceAxisMatrix adds 50 when negative, 50 per point
                        ' when positive and nothing at 0. Above RuleVar(51) and (52) but not (53),
                        ' with no road and axis 2: 700+1000+100 = 1800, and RuleVar(365) of 50
                        ' halves it to 900.
                        If game.HandyFunctionsObj.HasHexRoad(x2, y2, 0) = False Then r += 1000
                        If AdvanceAxisMatrix(x2, y2) < 0 Then r += 50
                        If AdvanceAxisMatrix(x2, y2) > 0 Then r += (50 * AdvanceAxisMatrix(x2, y2))
                        If game.Data.RuleVar(365) > 0 Then r = CInt(r * game.Data.RuleVar(365) / 100)
                        pts -= r
                        If makelog = True Then Me.AddLog(" After supply+advance penalties = " & Str(pts))
                    End If
                End If
            Next


            Dim hq_divcount As Integer = 0
            Dim hq_divpow As Integer = 0
            Dim hq_divpowthreat As Integer = 0
            ' Every unit in the game whose HQ is thq, except category 3, feeds two sums: its
            ' current HQ power and its HQ power with thq as HQ.
            For hqid As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(hqid).HQ = thq And game.Data.UnitObj(hqid).TempCategory <> 3 Then
                    hq_divcount += 1

                    Dim downgrade As Integer = game.HandyFunctionsObj.Gethqpow(hqid, True)
                    Dim upgrade_a As Integer = downgrade
                    hq_divpow += upgrade_a
                    If thq > -1 Then
                        Dim tdhq As Integer = game.HandyFunctionsObj.Gethqpowifhqis(hqid, thq, True)
                        ' A projected value below 1 becomes minus 10 per hex to the group HQ, so 4
                        ' hexes gives -40 and far units pull the average below 0.
                        If tdhq < 1 Then tdhq = 0 - (10 * game.HandyFunctionsObj.Distance(game.Data.UnitObj(hqid).X, game.Data.UnitObj(hqid).Y, 0, game.Data.UnitObj(thq).X, game.Data.UnitObj(thq).Y, 0, 9999))
                        hq_divpowthreat += tdhq
                    End If
                End If
            Next

            ' The first penalty takes the missing share of the current average from the group's
            ' power: power 500 with average 60 costs 500 - 300 = 200. An average of 100 or more,
            ' or no such units, costs nothing.
            Dim hqadjust As Integer = 0
            Dim hqpow As Integer
            If OpGroup = 1 Then thq = thq
            hqpow = game.HandyFunctionsObj.GetGroupPowerPoints(thq)
            Me.TempAverageHQPower = 0
            If hq_divcount > 0 Then
                Me.TempAverageHQPower = CInt(hq_divpow / hq_divcount)

                hq_divpow = CInt(hq_divpow / hq_divcount)
                If hq_divpow < 100 Then
                    hqadjust = hqpow - CInt(hqpow * (hq_divpow / 100))
                Else
                    hqadjust = 0
                End If
            End If

            ' RuleVar(366), when positive, rescales both shortfall penalties as a percentage.
            If game.Data.RuleVar(366) > 0 Then hqadjust = CInt(hqadjust * game.Data.RuleVar(366) / 100)
            pts -= hqadjust

            If makelog = True Then .AddLog(Str(pts) & " penalty points due to REAL HQ (" & Str(hq_divpow) & " average hqpow)")

            ' The second penalty uses half the group power and the projected average. A negative
            ' average adds its size as a percentage: 250 with -30 costs 325, more than any
            ' non-negative average. From 0 to 99 it costs the missing share, and at 100 or more
            ' nothing.
            If thq > -1 And hq_divcount > 0 Then
                hqpow = CInt(hqpow / 2)
                hq_divpowthreat = CInt(hq_divpowthreat / hq_divcount)
                If hq_divpowthreat < 0 Then
                    hqadjust = CInt(hqpow + hqpow * (Math.Abs(hq_divpowthreat) / 100))
                ElseIf hq_divpowthreat < 100 Then
                    hqadjust = hqpow - CInt(hqpow * (hq_divpowthreat / 100))
                Else
                    hqadjust = 0
                End If

                If game.Data.RuleVar(366) > 0 Then hqadjust = CInt(hqadjust * game.Data.RuleVar(366) / 100)
                pts -= hqadjust

                If makelog = True Then .AddLog(Str(pts) & " penalty points due to OPTIMAL OWN GROUP HQ (" & Str(hq_divpowthreat) & " average hqpow)")
            End If


        End With

        Return pts

    End Function

    ''' <summary>
    ''' For each moved unit except category 3, from index 1, it walks the path back from the
    ''' candidate hex toward the start. It raises HexOccupyMatrix and sets TempOwner to
    ''' GetGameDataTurn() on non-own path hexes, and on non-own neighbours with no defending power
    ''' around them.
    ''' </summary>
    Public Sub getscoreforhexoccupation_setmove()
        With Me
            For f As Integer = 1 To MoveMatrixCounter
                Dim num As Integer = f
                If num > -1 Then
                    Dim x1 As Integer
                    Dim y1 As Integer
                    Dim x2 As Integer
                    Dim y2 As Integer
                    Dim tid As Integer = MoveMatrixUnit(num)
                    x1 = game.Data.UnitObj(tid).X
                    y1 = game.Data.UnitObj(tid).Y
                    x2 = game.Data.UnitObj(tid).TempX
                    y2 = game.Data.UnitObj(tid).TempY
                    ' A unit with no candidate hex is treated as staying put; with no map position
                    ' either, the program shows a message and stops with End.
                    If x2 = -1 Then
                        x2 = game.Data.UnitObj(tid).X
                        y2 = game.Data.UnitObj(tid).Y
                        If x2 = -1 Then MsgBox("-1 in getscorehexoccup_setmove") : End
                    End If

                    If game.Data.UnitObj(tid).TempCategory <> 3 Then
                        Dim end_enemyhex As Coordinate
                        Dim temp_enemyhex1 As Coordinate
                        ' The flag is cleared once before the walk, so after the loop it holds
                        ' the last enemy-held hex found on the way back.
                        end_enemyhex.onmap = False
                        ' Walking back from the destination, the last enemy hex kept is the one
                        ' nearest the start. The walk stops on reaching the start, without
                        ' examining it, or when the current or next hex has no on-map
                        ' MoveMatrixCameFrom.
                        Do
                            If GetRegime(game.Data.MapObj(0).HexObj(x2, y2).Regime) <> GetGameDataTurn() AndAlso game.Data.MapObj(0).HexObj(x2, y2).UnitCounter > -1 Then
                                end_enemyhex.x = x2
                                end_enemyhex.y = y2
                                end_enemyhex.onmap = True
                            End If

                            Dim cfrom As sCoordinate = MoveMatrixCameFrom(num, x2, y2)
                            temp_enemyhex1.x = cfrom.x
                            temp_enemyhex1.y = cfrom.y
                            temp_enemyhex1.onmap = cfrom.onmap
                            x2 = temp_enemyhex1.x
                            y2 = temp_enemyhex1.y
                        Loop Until temp_enemyhex1.onmap = False Or MoveMatrixCameFrom(num, x2, y2).onmap = False Or (x1 = x2 And y1 = y2)


                        x2 = game.Data.UnitObj(tid).TempX
                        y2 = game.Data.UnitObj(tid).TempY
                        If x2 = -1 Then
                            x2 = game.Data.UnitObj(tid).X
                            y2 = game.Data.UnitObj(tid).Y
                            If x2 = -1 Then MsgBox("-1 in getscorehexoccup_setmove 2") : End
                        End If
                        ' While a recorded enemy hex lies ahead, hexes are skipped. Reaching it
                        ' clears the flag while leaving that hex unclaimed, and claiming resumes
                        ' between it and the start; with no enemy hex, every visited hex is
                        ' processed.
                        Do
                            If end_enemyhex.onmap = False Then
                                If GetRegime(game.Data.MapObj(0).HexObj(x2, y2).Regime) <> GetGameDataTurn() Then
                                    .HexOccupyMatrix(x2, y2) += 1
                                    .TempOwner(x2, y2) = GetGameDataTurn()
                                End If
                                ' A neighbour is claimed only if its Location is -1 or less and
                                ' the defending power on it and its non-own neighbours sums to 0.
                                ' Neighbours of several path hexes get raised more than once.
                                For h As Integer = 1 To 6
                                    Dim freehex As Coordinate = game.HandyFunctionsObj.HexNeighbour(x2, y2, 0, h)
                                    If freehex.onmap = True Then
                                        If GetRegime(game.Data.MapObj(0).HexObj(freehex.x, freehex.y).Regime) <> GetGameDataTurn() Then


                                            Dim adjenemypow As Integer = Me.GetCurrentDefendingPowerPointsOn(freehex.x, freehex.y, False, False, False)

                                            For j As Integer = 1 To 6
                                                Dim adjhex As Coordinate = game.HandyFunctionsObj.HexNeighbour(freehex.x, freehex.y, 0, j)
                                                If adjhex.onmap = True Then
                                                    If GetRegime(game.Data.MapObj(0).HexObj(adjhex.x, adjhex.y).Regime) <> GetGameDataTurn() Then
                                                        adjenemypow += Me.GetCurrentDefendingPowerPointsOn(adjhex.x, adjhex.y, False, False, False)
                                                    End If
                                                End If
                                            Next


                                            If adjenemypow = 0 And game.Data.MapObj(0).HexObj(freehex.x, freehex.y).Location <= -1 Then
                                                .HexOccupyMatrix(freehex.x, freehex.y) += 1
                                                .TempOwner(freehex.x, freehex.y) = GetGameDataTurn()
                                            End If

                                        End If
                                    End If
                                Next
                            Else
                                If x2 = end_enemyhex.x And y2 = end_enemyhex.y Then end_enemyhex.onmap = False
                            End If

                            Dim cfrom As sCoordinate = MoveMatrixCameFrom(num, x2, y2)
                            temp_enemyhex1.x = cfrom.x
                            temp_enemyhex1.y = cfrom.y
                            temp_enemyhex1.onmap = cfrom.onmap
                            x2 = temp_enemyhex1.x
                            y2 = temp_enemyhex1.y
                        Loop Until temp_enemyhex1.onmap = False Or MoveMatrixCameFrom(num, x2, y2).onmap = False Or (x1 = x2 And y1 = y2)
                    End If
                End If
            Next
        End With
    End Sub


    ''' <summary>
    ''' Returns pts minus penalties for HQ and category-3 units, from index 1, whose candidate hex
    ''' lies near qualifying enemy units or is a port.
    ''' </summary>
    Public Function getscoreforhexoccupation_enemydistance(ByVal pts As Integer, ByVal makelog As Boolean) As Integer
        Dim tharmourpow As Integer = Me.GetAverageEnemyUnitPowerPointsAbsolute

        With Me
            For f As Integer = 1 To MoveMatrixCounter
                Dim tid As Integer = MoveMatrixUnit(f)
                ' Only units with an AI group can get the distance penalty; the port penalty
                ' applies to every checked unit.
                If game.Data.UnitObj(tid).IsHQ = True Or game.Data.UnitObj(tid).TempCategory = 3 Then
                    Dim closest As Integer = 0
                    Dim enemypow As Integer = 0
                    Dim dista As Integer = 0
                    Dim maxdist As Integer
                    ' The search radius is 10 when the group type is above 5. Otherwise it is 6
                    ' for category 3 and 4 for others, and positive RuleVar(361) and RuleVar(362)
                    ' replace 6 and 4.
                    If game.Data.UnitObj(tid).AIGroup > -1 Then
                        If Me.GroupType(game.Data.UnitObj(tid).AIGroup) > 5 Then
                            maxdist = 10
                        Else
                            If game.Data.UnitObj(tid).TempCategory = 3 Then
                                maxdist = 6
                                If game.Data.RuleVar(361) > 0 Then maxdist = CInt(game.Data.RuleVar(361))
                            Else
                                maxdist = 4
                                If game.Data.RuleVar(362) > 0 Then maxdist = CInt(game.Data.RuleVar(362))
                            End If
                        End If
                    Else
                        maxdist = 4
                        If game.Data.RuleVar(362) > 0 Then maxdist = CInt(game.Data.RuleVar(362))
                    End If
                    ' closest starts at 99 as none found. The square scan box can reach hexes
                    ' farther than maxdist in hex distance, so closest is tested against maxdist
                    ' afterwards.
                    closest = 99
                    For x As Integer = game.Data.UnitObj(tid).TempX - maxdist To game.Data.UnitObj(tid).TempX + maxdist
                        For y As Integer = game.Data.UnitObj(tid).TempY - maxdist To game.Data.UnitObj(tid).TempY + maxdist
                            ' The bounds let x reach MapWidth and y reach MapHeight inclusive.
                            If x > -1 And y > -1 And x <= game.Data.MapObj(0).MapWidth And y <= game.Data.MapObj(0).MapHeight Then
                                If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) <> GetGameDataTurn() AndAlso game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                                    enemypow = 0
                                    For h As Integer = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                                        ' A hex counts when one unit exceeds a tenth of the
                                        ' average enemy power and has SupplyConsume above 50. A
                                        ' weaker unit still counts when the scoring unit's AIGroup
                                        ' type is above 5.
                                        If GetUnitPower(game.Data.MapObj(0).HexObj(x, y).UnitList(h), False, -1, -1, -1, -1, False, 5, False, False, False) > tharmourpow / 10 Then
                                            If game.Data.UnitObj(game.Data.MapObj(0).HexObj(x, y).UnitList(h)).SupplyConsume > 50 Then
                                                ' Exit For stops at the first qualifying unit; a
                                                ' strong unit with SupplyConsume of 50 or less only
                                                ' resets the flag, and the scan goes on.
                                                enemypow = 1
                                                Exit For
                                            Else
                                                enemypow = 0
                                            End If
                                        Else
                                            If game.Data.UnitObj(tid).AIGroup > -1 Then
                                                If Me.GroupType(game.Data.UnitObj(tid).AIGroup) > 5 Then
                                                    enemypow = 1
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next
                                    If enemypow = 1 Then
                                        ' Only hexes with a qualifying unit update closest, which
                                        ' keeps the smallest hex distance found.
                                        dista = game.HandyFunctionsObj.Distance(game.Data.UnitObj(tid).TempX, game.Data.UnitObj(tid).TempY, 0, x, y, 0, 9999)
                                        If dista < closest Then closest = dista
                                    End If
                                End If
                            End If
                        Next
                    Next


                    If closest <= maxdist Then
                        If game.Data.UnitObj(tid).AIGroup > -1 Then
                            If Me.GroupType(game.Data.UnitObj(tid).AIGroup) > 5 Then
                                ' The rate is 600, doubled when the candidate hex's narrow area is
                                ' neither the unit's own AIDefend nor AIFallback area, and
                                ' replaced by a positive RuleVar(363). The penalty is (maxdist + 1
                                ' - closest) * thicc: maxdist 10 and closest 3 outside those areas
                                ' cost 8 * 1200 = 9600.
                                Dim thicc As Integer = 600
                                If Not Me.AreaMatrixNarrow(game.Data.UnitObj(tid).TempX, game.Data.UnitObj(tid).TempY) = game.Data.UnitObj(tid).AIDefend And Not Me.AreaMatrixNarrow(game.Data.UnitObj(tid).TempX, game.Data.UnitObj(tid).TempY) = game.Data.UnitObj(tid).AIFallback Then thicc = thicc * 2
                                If game.Data.RuleVar(363) > 0 Then thicc = CInt(game.Data.RuleVar(363))
                                If closest <= maxdist Then
                                    pts -= ((maxdist + 1 - closest) * thicc)
                                    If makelog = True Then AddLog("HQ Distance to Enemy penalty. dist= " & Str(closest) & " , penalty = " & Str(((maxdist + 1 - closest) * thicc)))
                                End If
                            Else
                                ' Other grouped units use 400, tripled outside those areas.
                                ' maxdist 4 and closest 2 cost 3 * 1200 = 3600; an enemy at
                                ' distance 0 costs the most.
                                Dim thicc As Integer = 400
                                If Not Me.AreaMatrixNarrow(game.Data.UnitObj(tid).TempX, game.Data.UnitObj(tid).TempY) = game.Data.UnitObj(tid).AIDefend And Not Me.AreaMatrixNarrow(game.Data.UnitObj(tid).TempX, game.Data.UnitObj(tid).TempY) = game.Data.UnitObj(tid).AIFallback Then thicc = thicc * 3
                                If game.Data.RuleVar(363) > 0 Then thicc = CInt(game.Data.RuleVar(363))
                                If closest <= maxdist Then
                                    pts -= ((maxdist + 1 - closest) * thicc)
                                    If makelog = True Then AddLog("HQ/Air Distance to Enemy penalty. dist= " & Str(closest) & " , penalty = " & Str(((maxdist + 1 - closest) * thicc)))
                                End If
                            End If
                        End If
                    End If
                    ' Ending in a port hex costs 100, or RuleVar(364) when it is positive.
                    If game.HandyFunctionsObj.IsHexPort(game.Data.UnitObj(tid).TempX, game.Data.UnitObj(tid).TempY, 0) = True Then
                        If makelog = True Then AddLog("HQ or Air unit in port hex. ")
                        Dim tport As Integer = 100
                        If game.Data.RuleVar(364) > 0 Then tport = CInt(game.Data.RuleVar(364))
                        pts -= tport
                    End If
                End If
            Next f
        End With
        Return pts
    End Function

#End Region
#End Region

End Class
