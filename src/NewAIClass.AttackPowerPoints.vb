' Estimates, for the AI, how much land or air attack power, or how many stack points, can be
' brought against one target hex (x, y), either by other regimes' units or by the AI's own OpGroup
' units. Land estimates look for units on the six neighbours of the target, whether by
' TempX/TempY, by real X/Y or by the EnemyMatrix and MoveMatrix reach tables. They sum
' GetUnitPower for each qualifying unit, then scale the sum by concentric and division bonuses and
' by a stack-limit ratio. The bonus and stack-limit helpers read the target and the unit list from
' game.EditObj, so each estimate fills TargetX/TargetY and TempUnitList before calling them. Air
' estimates price a flight as hex distance times GetSlowestAirSpeed, and split power by role
' through GetAIRolePercent. The prognosed variants read EnemyMatrix/MoveMatrix, their counters and
' unit tables, and each unit's TempX, TempY and TempSlot, all of which must be filled before these
' functions are called.
Partial Public Class NewAIClass

    ''' <summary>
    ''' Returns the estimated power with which units of regimes other than the one whose turn it is
    ''' could strike hex (x, y). With UseTempCoord it scans every unit whose TempX/TempY lies on a
    ''' neighbour of the target. Otherwise it walks the EnemyMatrix slots and discounts each unit by
    ''' the cost of its last step. The raw sum is then scaled by the concentric bonus and by a
    ''' stack-limit blend; OptimisticStack chooses the milder blend.
    ''' </summary>
    Public Function GetPrognosedEnemyLandAttackPowerPointsOn(x As Integer, y As Integer, Optional UseTempCoord As Boolean = False, Optional OptimisticStack As Boolean = False, Optional LeaveFrontLineEmptyPenalty As Boolean = False) As Integer
        Dim i As Integer, a As Integer, b As Integer, c As Integer, popavnorm As Integer, defendingstack As Integer
        Dim stackarea As Coordinate, neighbor As Coordinate, power As Integer, attstack As Integer
        Dim enemyunits As New UnitList

        ' A coordinate of -1, or one beyond MapWidth/MapHeight, gives 0 before any table is
        ' indexed with it.
        If (x = -1 Or y = -1) Or x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then Return 0
        power = 0
        If UseTempCoord Then
            For i = 0 To game.Data.UnitCounter
                ' Only units whose PreDef is -1 are counted.
                If game.Data.UnitObj(i).PreDef <> -1 Then Continue For
                ' Units of the regime whose turn it is are skipped, so only other regimes count as
                ' the enemy here.
                If Not GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn Then
                    ' TempSlot is used as the EnemyMatrix row index below, so a unit without a
                    ' slot (-1) cannot be evaluated.
                    If game.Data.UnitObj(i).TempSlot > -1 Then
                        stackarea.x = game.Data.UnitObj(i).TempX
                        stackarea.y = game.Data.UnitObj(i).TempY
                        If stackarea.x > -1 And stackarea.y > -1 Then
                            ' The six directions are tried in turn; the matching direction a is
                            ' passed to GetUnitPower as the 0-based a - 1.
                            For a = 1 To 6
                                neighbor = game.HandyFunctionsObj.HexNeighbour(x, y, 0, a)
                                If neighbor.onmap Then
                                    If stackarea.x = neighbor.x And stackarea.y = neighbor.y Then
                                        ' Reach test: the unit's EnemyMatrix cost to the target
                                        ' must not exceed its average Rdn plus 30, capped at 120.
                                        ' Example: an average Rdn of 70 gives a limit of 100, so a
                                        ' cost of 95 passes and 105 fails; from an Rdn of 90
                                        ' upward the limit stays at 120.
                                        If Math.Min(120, game.HandyFunctionsObj.GetAverageRdn(i) + 30) - EnemyMatrix(game.Data.UnitObj(i).TempSlot, x, y) >= 0 Then
                                            popavnorm = GetUnitPower(i, True, x, y, a - 1, -1, False, 5.0F, False, True, False)
                                            ' Despite its name, defendingstack here sums the stack
                                            ' points of the attacking units; it is compared with
                                            ' attstack from maxAttackStackPrognosis further down.
                                            defendingstack += game.HandyFunctionsObj.GetUnitStackPts(i)
                                            power += popavnorm
                                            enemyunits.add(i, -1, -1, -1)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        Else
            ' EnemyMatrixUnit maps slot c (counted from 1) to a unit index; the same c indexes
            ' EnemyMatrix and EnemyMatrixCameFrom.
            For c = 1 To EnemyMatrixCounter
                i = EnemyMatrixUnit(c)
                ' Same reach limit as the temporary-coordinate branch: cost at most min(120, Rdn +
                ' 30).
                If Math.Min(120, game.HandyFunctionsObj.GetAverageRdn(i) + 30) - EnemyMatrix(c, x, y) >= 0 Then
                    popavnorm = GetUnitPower(i, True, x, y, a - 1, -1, False, 5.0F, False, True, False)
                    defendingstack += game.HandyFunctionsObj.GetUnitStackPts(i)
                    ' This writes the hex from which the unit would step into (x, y) into its
                    ' TempX/TempY, so each call overwrites these fields with the last target
                    ' evaluated, and any later UseTempCoord pass reads those positions.
                    game.Data.UnitObj(i).TempX = EnemyMatrixCameFrom(c, x, y).x
                    game.Data.UnitObj(i).TempY = EnemyMatrixCameFrom(c, x, y).y
                    ' A unit whose attack hex is its real position keeps full power; only a unit
                    ' that must move first gets the step discount.
                    If game.Data.UnitObj(i).TempX <> game.Data.UnitObj(i).X Or game.Data.UnitObj(i).TempY <> game.Data.UnitObj(i).Y Then
                        ' b is the matrix cost of the final step, from the came-from hex into the
                        ' target, plus 30. Example: a step costing 10 gives b = 40, so power 700
                        ' loses 700 * 40 / 70 = 400 and keeps 300. A step costing 0 gives b = 30
                        ' and keeps 4/7. Any b of 70 or more, or of 0 or less, zeroes the unit.
                        b = EnemyMatrix(c, x, y) - EnemyMatrix(c, game.Data.UnitObj(i).TempX, game.Data.UnitObj(i).TempY)
                        b = b + 30
                        If b > 0 And b < 70 Then
                            popavnorm -= CInt(popavnorm * (b / 70))
                        Else
                            popavnorm = 0
                        End If
                        ' Pulling a unit out of a hex marked in EnemyFrontlineArea costs it two
                        ' thirds of its remaining power when this penalty is requested.
                        If LeaveFrontLineEmptyPenalty Then
                            If EnemyFrontlineArea(game.Data.UnitObj(i).TempX, game.Data.UnitObj(i).TempY) > 0 Then
                                popavnorm = CInt(popavnorm / 3)
                            End If
                        End If
                    End If
                    ' A unit left at zero power is not added to the unit list used by the bonus
                    ' helpers, but its stack points have already gone into defendingstack, since
                    ' that sum is taken before the discount.
                    If popavnorm > 0 Then
                        power += popavnorm
                        enemyunits.add(i, -1, -1, -1)
                    End If
                End If
            Next
        End If

        ' The prognosis helpers take the target and the attacking units from EditObj, so these
        ' fields are filled first. TargetX/TargetY are set back to -1 afterwards, while
        ' OrderX/OrderY and TempUnitList keep the values set here.
        If power > 0 Then
            game.EditObj.OrderX = x
            game.EditObj.OrderY = y
            game.EditObj.TargetX = x
            game.EditObj.TargetY = y
            game.EditObj.TempUnitList = enemyunits
            power = CInt(power * game.HandyFunctionsObj.GetConcentricBonus2Prognosis(False, False))
            attstack = game.HandyFunctionsObj.maxAttackStackPrognosis(False)
            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1
            ' When the attackers exceed the stack limit, part of the power is scaled by attstack /
            ' defendingstack. Example: power 1000, attstack 100, defendingstack 200 gives 0.15 *
            ' 1000 + 0.85 * 500 = 575 by default, and 0.25 * 1000 + 0.75 * 500 = 625 with
            ' OptimisticStack.
            If defendingstack > attstack Then
                If Not OptimisticStack Then
                    power = CInt(0.15 * power + 0.85 * CInt(power * (attstack / defendingstack)))
                Else
                    If defendingstack > attstack Then
                        power = CInt(0.25 * power + 0.75 * CInt(power * (attstack / defendingstack)))
                    End If
                End If
            End If
        End If
        Return power
    End Function

    ''' <summary>
    ''' Returns only the summed stack points of enemy units that can reach (x, y), using the same
    ''' two branches as the attack-power estimate. The reach test here uses GetAverageRdn without
    ''' the +30 and without the 120 cap, so it is stricter: with an Rdn of 70, a cost of 95 passes
    ''' for attack power but fails here.
    ''' </summary>
    Public Function GetPrognosedEnemyStackPointsOn(x As Integer, y As Integer, Optional UseTempCoord As Boolean = False, Optional OptimisticStack As Boolean = False) As Integer
        Dim i As Integer, a As Integer, b As Integer, c As Integer, popavnorm As Integer, defendingstack As Integer
        Dim unr As Integer, stackarea As Coordinate, neighbor As Coordinate, power As Integer, attstack As Integer
        Dim enemyunits As New UnitList

        If (x = -1 Or y = -1) Or x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then Return 0
        power = 0
        If UseTempCoord Then
            For unr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(unr).PreDef <> -1 Then Continue For
                ' As in the attack-power estimate, the regime whose turn it is is excluded and
                ' TempSlot must point at an EnemyMatrix row.
                If Not GetRegime(game.Data.UnitObj(unr).Regime) = GetGameDataTurn Then
                    If game.Data.UnitObj(unr).TempSlot > -1 Then
                        stackarea.x = game.Data.UnitObj(unr).TempX
                        stackarea.y = game.Data.UnitObj(unr).TempY
                        If stackarea.x > -1 And stackarea.y > -1 Then
                            For a = 1 To 6
                                neighbor = game.HandyFunctionsObj.HexNeighbour(x, y, 0, a)
                                If neighbor.onmap Then
                                    If stackarea.x = neighbor.x And stackarea.y = neighbor.y Then
                                        If game.HandyFunctionsObj.GetAverageRdn(unr) - EnemyMatrix(game.Data.UnitObj(unr).TempSlot, x, y) >= 0 Then
                                            defendingstack += game.HandyFunctionsObj.GetUnitStackPts(unr)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        Else
            ' Here the loop variable a is the EnemyMatrix slot, not a hex direction.
            For a = 1 To EnemyMatrixCounter
                unr = EnemyMatrixUnit(a)
                If game.HandyFunctionsObj.GetAverageRdn(unr) - EnemyMatrix(a, x, y) >= 0 Then
                    defendingstack += game.HandyFunctionsObj.GetUnitStackPts(unr)
                End If
            Next
        End If

        Return defendingstack
    End Function

    ''' <summary>
    ''' Returns the percentage of a unit's strength that serves role rolenr, truncated to a whole
    ''' number. Strength per subformation is Qty * PowerPts, and the role part is weighted by
    ''' AIRoleScore / 100. Example: two subformations of 10 * 5 = 50 points each, scored 100 and 50,
    ''' give 50 + 25 = 75 out of 100, so the result is 75. A unit with zero total strength returns
    ''' 0, which avoids a division by zero.
    ''' </summary>
    Public Function GetAIRolePercent(unr As Integer, rolenr As Integer) As Integer
        Dim sf As Integer, sfnr As Integer, sftype As Integer, strengthscore As Integer, totalstrengthscore As Integer

        ' SFList is read from index 0 through SFCount inclusive.
        For sf = 0 To game.Data.UnitObj(unr).SFCount
            sfnr = game.Data.UnitObj(unr).SFList(sf)
            sftype = game.Data.SFObj(sfnr).Type
            totalstrengthscore += game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(sftype).PowerPts
            ' A score of zero or below adds nothing to the role part, while the subformation still
            ' counts in the total.
            If game.Data.SFTypeObj(sftype).AIRoleScore(rolenr) > 0 Then
                ' Each subformation's share is rounded by CInt before it is summed, so small
                ' shares can round to 0.
                strengthscore += CInt(game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(sftype).PowerPts * (game.Data.SFTypeObj(sftype).AIRoleScore(rolenr) / 100))
            End If
        Next

        If totalstrengthscore = 0 Then
            Return 0
        Else
            Return CInt(Int((100 * strengthscore) / totalstrengthscore))
        End If
    End Function

    ''' <summary>
    ''' Same percentage as GetAIRolePercent, except that a subformation counts in full when its
    ''' ReinforcementType equals rolenr and not at all otherwise. Example: 30 of 120 strength points
    ''' matching gives 25. Zero total strength returns 0.
    ''' </summary>
    Public Function GetReinforcementTypePercent(unr As Integer, rolenr As Integer) As Integer
        Dim sf As Integer, sfnr As Integer, sftype As Integer, strengthscore As Integer, totalstrengthscore As Integer

        For sf = 0 To game.Data.UnitObj(unr).SFCount
            sfnr = game.Data.UnitObj(unr).SFList(sf)
            sftype = game.Data.SFObj(sfnr).Type
            totalstrengthscore += game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(sftype).PowerPts
            If game.Data.SFTypeObj(sftype).ReinforcementType = rolenr Then
                strengthscore += CInt(game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(sftype).PowerPts)
            End If
        Next

        ' The guard keeps a unit with no strength, or no subformations with PowerPts, from
        ' dividing by zero.
        If totalstrengthscore = 0 Then
            Return 0
        Else
            Return CInt(Int((100 * strengthscore) / totalstrengthscore))
        End If
    End Function


    ''' <summary>
    ''' Estimates the attack power of the AI's own OpGroup land units: TempCategory 1, not an HQ,
    ''' and part of the marker for (x, y). Each unit must stand by TempX/TempY on a neighbour of the
    ''' target and have enough AP left to make the attack. The sum is scaled by the concentric and
    ''' division bonuses, then by a stack-limit blend whose strength depends on CorpsTopRatio.
    ''' </summary>
    Public Function GetPrognosedLandAttackPowerPointsOn(x As Integer, y As Integer, Optional AdjustedForAp As Boolean = False, Optional FullAp As Boolean = False, Optional ForContainment As Boolean = False) As Integer
        Dim stackpoints As New UnitList
        Dim i As Integer, a As Integer, b As Integer, c As Integer, t As Single
        Dim ap As Integer, pathcost As Integer, oldap As Integer, popavnorm As Integer
        Dim stackarea As Coordinate, neighbor As Coordinate, unr As Integer
        Dim power As Integer, attstack As Integer, defendingstack As Integer

        For i = 1 To 6
            neighbor = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
            If neighbor.onmap Then
                For c = 1 To MoveMatrixCounter
                    unr = MoveMatrixUnit(c)
                    If ((game.Data.UnitObj(unr).TempX = neighbor.x And game.Data.UnitObj(unr).TempY = neighbor.y) AndAlso IsUnitPartOfMarker(unr, x, y)) AndAlso game.Data.UnitObj(unr).TempSlot > -1 AndAlso (game.Data.UnitObj(unr).TempCategory = 1 AndAlso game.Data.UnitObj(unr).AIGroup = OpGroup AndAlso Not game.Data.UnitObj(unr).IsHQ) Then
                        ' The readiness bar is 70 * (1 + min(1, t)) / 2, with t taken from
                        ' AIConservative. Example: t = 0 gives 35, t = 0.5 gives 52.5, and t of 1
                        ' or more gives 70. When RuleVar(813) is 0 or 2, t is forced to 1, so the
                        ' bar is 70.
                        t = game.Data.RegimeObj(GetGameDataTurn).AIConservative
                        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then t = 1
                        ' A unit with SupplyIn 0 passes whatever its Rdn.
                        If game.HandyFunctionsObj.GetAverageRdn(unr) >= 70 * ((1 + Math.Min(1, t)) / 2) Or game.Data.UnitObj(unr).SupplyIn = 0 Then
                            If Not FullAp Then
                                ' AP left after reaching the temporary position is the lowest AP
                                ' minus the MoveMatrix cost to that neighbour. With FullAp,
                                ' SupplyConsume is used as the AP budget instead.
                                ap = game.HandyFunctionsObj.GetLowestAp(unr, False) - MoveMatrix(game.Data.UnitObj(unr).TempSlot, neighbor.x, neighbor.y)
                            Else
                                ap = game.Data.UnitObj(unr).SupplyConsume
                            End If
                            ' pathcost is the x part of MoveApCostPreview for the single step from
                            ' the neighbour into the target; a unit qualifies when its AP equals
                            ' or exceeds it.
                            pathcost = game.HandyFunctionsObj.MoveApCostPreview(unr, neighbor.x, neighbor.y, neighbor.x, neighbor.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False).x
                            If ap >= pathcost Then
                                popavnorm = GetUnitPower(unr, True, x, y, i - 1, -1, False, 5.0F, False, False, False)
                                defendingstack += game.HandyFunctionsObj.GetUnitStackPts(unr)
                                ' With AdjustedForAp, power is scaled by (ap - 25) / ap, using the
                                ' AP left after moving. Example: 50 AP keeps half the power, 100
                                ' keeps three quarters, and 25 or less keeps none.
                                If AdjustedForAp Then
                                    oldap = ap
                                    If oldap <= 25 Then
                                        popavnorm = 0
                                    Else
                                        popavnorm = CInt(popavnorm * ((oldap - 25) / oldap))
                                    End If
                                End If
                                ' With ForContainment, a unit that consumes supply but gets under
                                ' a quarter of its SupplyInReq has its power multiplied by
                                ' 10.
                                If ForContainment AndAlso game.Data.UnitObj(unr).SupplyConsume > 0 AndAlso game.Data.UnitObj(unr).SupplyIn < game.Data.UnitObj(unr).SupplyInReq * 0.25 Then
                                    popavnorm *= 10
                                End If
                                power += popavnorm
                                stackpoints.add(unr, -1, -1, -1)
                            End If
                        End If
                    End If
                Next
            End If
        Next

        If power > 0 Then
            game.EditObj.OrderX = x
            game.EditObj.OrderY = y
            game.EditObj.TargetX = x
            game.EditObj.TargetY = y
            game.EditObj.TempUnitList = stackpoints
            power = CInt(power * game.HandyFunctionsObj.GetConcentricBonus2Prognosis(False, False))
            ' The division bonus is a percentage; for example, a bonus of 20 multiplies power by
            ' 1.2.
            power = CInt(power * ((100 + game.HandyFunctionsObj.GetDivBonusForAttackPrognosis(x, y)) / 100))
            attstack = game.HandyFunctionsObj.maxAttackStackPrognosis(False)
            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1
            ' BattleStack for the current turn is added to the attackers' own stack points before
            ' they are compared with the limit.
            defendingstack += game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)
            If defendingstack > attstack Then
                ' A higher CorpsTopRatio keeps more of the raw power when over the stack limit.
                ' Example: power 1000, attstack 100, defendingstack 200 gives 0.8 * 1000 + 0.2 *
                ' 500 = 900 above 9, 0.5 * 1000 + 0.5 * 500 = 750 above 2, and 0.4 * 1000 + 0.6 *
                ' 500 = 700 at 1.5 or below.
                If CorpsTopRatio(OpGroup) > 9 Then
                    power = CInt(0.8 * power + 0.2 * power * (attstack / defendingstack))
                ElseIf CorpsTopRatio(OpGroup) > 6 Then
                    power = CInt(0.7 * power + 0.3 * power * (attstack / defendingstack))
                ElseIf CorpsTopRatio(OpGroup) > 4 Then
                    power = CInt(0.6 * power + 0.4 * power * (attstack / defendingstack))
                ElseIf CorpsTopRatio(OpGroup) > 3 Then
                    power = CInt(0.55 * power + 0.45 * power * (attstack / defendingstack))
                ElseIf CorpsTopRatio(OpGroup) > 2 Then
                    power = CInt(0.5 * power + 0.5 * power * (attstack / defendingstack))
                ElseIf CorpsTopRatio(OpGroup) > 1.5 Then
                    power = CInt(0.45 * power + 0.55 * power * (attstack / defendingstack))
                Else
                    power = CInt(0.4 * power + 0.6 * power * (attstack / defendingstack))
                End If
            End If
        End If

        Return power
    End Function

    ''' <summary>
    ''' Applies the same selection as GetPrognosedLandAttackPowerPointsOn, but scans every unit
    ''' instead of the MoveMatrix list. Its only output is one AddLog line naming each participant
    ''' and its remaining AP.
    ''' </summary>
    Public Sub GetPrognosedLandUnitOn(x As Integer, y As Integer)
        Dim stackpoints As New UnitList
        Dim i As Integer, a As Integer, b As Integer, c As Integer, t As Single
        Dim ap As Integer, pathcost As Integer, oldap As Integer, popavnorm As Integer, logline As String
        Dim stackarea As Coordinate, neighbor As Coordinate, unr As Integer
        Dim power As Integer, defendingstack As Integer

        logline = "PARTICIPANTS: "
        For i = 1 To 6
            neighbor = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
            If neighbor.onmap Then
                For c = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(c).PreDef <> -1 Then Continue For
                    If (game.Data.UnitObj(c).TempX = neighbor.x And game.Data.UnitObj(c).TempY = neighbor.y) AndAlso IsUnitPartOfMarker(c, x, y) AndAlso game.Data.UnitObj(c).TempSlot > -1 AndAlso (game.Data.UnitObj(c).TempCategory = 1 AndAlso game.Data.UnitObj(c).AIGroup = OpGroup AndAlso Not game.Data.UnitObj(c).IsHQ) Then
                        t = game.Data.RegimeObj(GetGameDataTurn).AIConservative
                        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then t = 1
                        If game.HandyFunctionsObj.GetAverageRdn(c) >= 70 * ((1 + Math.Min(1, t)) / 2) Or game.Data.UnitObj(c).SupplyIn = 0 Then
                            ap = game.HandyFunctionsObj.GetLowestAp(c, False) - MoveMatrix(game.Data.UnitObj(c).TempSlot, neighbor.x, neighbor.y)
                            ' Unlike the power estimate, the step is priced by MoveApCostPreview3,
                            ' and the unit must have strictly more AP than the cost.
                            pathcost = game.HandyFunctionsObj.MoveApCostPreview3(c, neighbor.x, neighbor.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, Nothing, 9999, Nothing)
                            If ap > pathcost Then
                                popavnorm = GetUnitPower(c, True, x, y, i - 1, -1, False, 5.0F, False, False, False)
                                defendingstack += game.HandyFunctionsObj.GetUnitStackPts(c)
                                ' Str puts a leading space before non-negative numbers, so an
                                ' entry reads like "Name ( 40ap), ".
                                logline &= game.Data.UnitObj(c).Name & " (" & Str(ap) & "ap), "
                                power += popavnorm
                                stackpoints.add(c, -1, -1, -1)
                            End If
                        End If
                    End If
                Next
            End If
        Next

        AddLog(logline)
    End Sub

    ''' <summary>
    ''' Returns the attackers' stack points plus the target hex's BattleStack in x, and the
    ''' prognosed attack stack limit in y, so callers can compare the two. Unit selection matches
    ''' GetPrognosedLandAttackPowerPointsOn, except that it scans every unit.
    ''' EditObj.TargetX/TargetY and TempUnitList are set whether or not any unit qualified, and they
    ''' stay at (x, y) after the return.
    ''' </summary>
    Public Function GetPrognosedLandAttackStackOn(x As Integer, y As Integer, Optional AdjustedForAp As Boolean = False, Optional FullAp As Boolean = False, Optional ForContainment As Boolean = False) As Coordinate
        Dim stackpoints As New UnitList
        Dim i As Integer, a As Integer, b As Integer, c As Integer, t As Single
        Dim ap As Integer, pathcost As Integer, oldap As Integer, popavnorm As Integer, attstack As Integer
        Dim stackarea As Coordinate, neighbor As Coordinate, unr As Integer, defendingstack As Integer
        Dim defendingP As Integer, attackP As Integer, retval As Coordinate, power As Integer

        For i = 1 To 6
            neighbor = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
            If neighbor.onmap Then
                For c = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(c).PreDef <> -1 Then Continue For
                    If (game.Data.UnitObj(c).TempX = neighbor.x And game.Data.UnitObj(c).TempY = neighbor.y) AndAlso IsUnitPartOfMarker(c, x, y) AndAlso game.Data.UnitObj(c).TempSlot > -1 AndAlso (game.Data.UnitObj(c).TempCategory = 1 AndAlso game.Data.UnitObj(c).AIGroup = OpGroup AndAlso Not game.Data.UnitObj(c).IsHQ) Then
                        t = game.Data.RegimeObj(GetGameDataTurn).AIConservative
                        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then t = 1
                        ' Same readiness bar as the land power estimate: 70 * (1 + min(1, t)) / 2,
                        ' or a pass when SupplyIn is 0.
                        If game.HandyFunctionsObj.GetAverageRdn(c) >= 70 * ((1 + Math.Min(1, t)) / 2) Or game.Data.UnitObj(c).SupplyIn = 0 Then
                            If Not FullAp Then
                                ap = game.HandyFunctionsObj.GetLowestAp(c, False) - MoveMatrix(game.Data.UnitObj(c).TempSlot, neighbor.x, neighbor.y)
                            Else
                                ap = game.Data.UnitObj(c).SupplyConsume
                            End If
                            pathcost = game.HandyFunctionsObj.MoveApCostPreview(c, neighbor.x, neighbor.y, neighbor.x, neighbor.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False).x
                            If ap >= pathcost Then
                                popavnorm = GetUnitPower(c, True, x, y, i - 1, -1, False, 5.0F, False, False, False)
                                defendingstack += game.HandyFunctionsObj.GetUnitStackPts(c)
                                If AdjustedForAp Then
                                    ' Here the AP scaling uses the unit's full lowest AP, not the
                                    ' AP left after moving as in
                                    ' GetPrognosedLandAttackPowerPointsOn.
                                    oldap = game.HandyFunctionsObj.GetLowestAp(c, False)
                                    If oldap <= 25 Then
                                        popavnorm = 0
                                    Else
                                        popavnorm = CInt(popavnorm * ((oldap - 25) / oldap))
                                    End If
                                End If
                                If ForContainment AndAlso game.Data.UnitObj(c).SupplyConsume > 0 AndAlso game.Data.UnitObj(c).SupplyIn < game.Data.UnitObj(c).SupplyInReq * 0.25 Then
                                    popavnorm *= 10
                                End If
                                power += popavnorm
                                stackpoints.add(c, -1, -1, -1)
                            End If
                        End If
                    End If
                Next
            End If
        Next

        game.EditObj.TargetX = x
        game.EditObj.TargetY = y
        game.EditObj.TempUnitList = stackpoints
        ' maxAttackStackPrognosis reads the TempUnitList and target set just above, so those
        ' assignments must come first.
        attstack = game.HandyFunctionsObj.maxAttackStackPrognosis(False)
        defendingstack += game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)
        retval.x = defendingstack
        retval.y = attstack
        Return retval
    End Function

    ''' <summary>
    ''' Estimates the attack power of the AI's own OpGroup air units (TempCategory 3) against (x, y)
    ''' from their temporary bases. A unit counts when its air AP, less the flight from its real to
    ''' its temporary position, covers the flight to the target. The sum may be reduced by the air
    ''' stack rule and by enemy fighters at the target.
    ''' </summary>
    Public Function GetPrognosedAirAttackPowerPointsOn(x As Integer, y As Integer, Optional AdjustedForAp As Boolean = False, Optional FullAp As Boolean = False, Optional ForContainment As Boolean = False) As Integer
        Dim stackpoints As New UnitList
        Dim a As Integer, b As Integer, c As Integer, ABC As Integer, tacmodifier As Single
        Dim ap As Integer, pathcost As Integer, oldap As Integer, popavnorm As Integer
        Dim unr As Integer, defendingstack As Integer, attstack As Integer, defairP As Integer, interAirP As Integer
        Dim interAirDP As Integer, power As Integer

        For c = 1 To MoveMatrixCounter
            unr = MoveMatrixUnit(c)
            If game.Data.UnitObj(unr).TempCategory = 3 AndAlso IsUnitPartOfMarker(unr, x, y) AndAlso game.Data.UnitObj(unr).TempSlot > -1 AndAlso (game.Data.UnitObj(unr).TempCategory = 3 AndAlso game.Data.UnitObj(unr).AIGroup = OpGroup) Then
                tacmodifier = game.Data.RegimeObj(GetGameDataTurn).AIConservative
                If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then tacmodifier = 1
                ' The air readiness bar is 80 * (2 + min(1, t)) / 3. Example: t = 0 gives about
                ' 53.3, and t of 1 or more gives 80.
                If game.HandyFunctionsObj.GetAverageAirRdn(unr, False) >= 80 * ((2 + Math.Min(1, tacmodifier)) / 3) Then
                    If Not FullAp Then
                        ' Flight cost is hex distance times the unit's slowest per-hex air cost.
                        ' This first cost covers the hop from the real position X/Y to the
                        ' temporary base, and it is taken off the air AP.
                        pathcost = game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, 9999) * GetSlowestAirSpeed(unr)
                        ap = game.HandyFunctionsObj.GetLowestAirAp(unr) - pathcost
                    Else
                        ap = game.Data.UnitObj(unr).SupplyConsume
                    End If
                    ' The second flight, from the temporary base to the target, must fit in what
                    ' is left. Example: a slowest cost of 10 and distance 3 need 30 AP.
                    pathcost = game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0, x, y, 0, 9999) * GetSlowestAirSpeed(unr)
                    If ap >= pathcost Then
                        popavnorm = GetUnitPower(unr, True, x, y, -1, -1, True, 2.0F, False, False, False)
                        ' Power is split by role share: the fighter part goes into interAirDP, and
                        ' the tactical and strategic bomber parts into interAirP. Example: 1000
                        ' power with 20% fighter and 50% tactical bomber share adds 200 and 500.
                        ' The split uses power before the AP adjustment.
                        interAirDP += CInt(popavnorm * (GetAIRolePercent(unr, ROLEFIGHTER) / 100))
                        interAirP += CInt(popavnorm * (GetAIRolePercent(unr, ROLETACTICALBOMBER) / 100))
                        interAirP += CInt(popavnorm * (GetAIRolePercent(unr, ROLESTRATEGICBOMBER) / 100))
                        If AdjustedForAp Then
                            oldap = game.HandyFunctionsObj.GetLowestAirAp(unr)
                            ' 10 AP is the threshold here. 40 AP keeps 30/40 of
                            ' power; 10 or less keeps none.
                            If oldap <= 10 Then
                                popavnorm = 0
                            Else
                                popavnorm = CInt(popavnorm * ((oldap - 10) / oldap))
                            End If
                        End If
                        defendingstack += game.HandyFunctionsObj.GetUnitairStackPts(unr)
                        power += popavnorm
                        stackpoints.add(unr, -1, -1, -1)
                    End If
                End If
            End If
        Next

        game.EditObj.TempUnitList = stackpoints
        defairP = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)
        defairP = defairP
        ' The air stack rule applies only when RuleVar(833) is positive, with RuleVar(834) as the
        ' limit. Example: power 1000, limit 100 and stack 200 give 0.3 * 1000 + 0.7 * 500 = 650.
        If power > 0 And defendingstack > 0 Then
            If game.Data.RuleVar(833) > 0 Then
                attstack = CInt(game.Data.RuleVar(834))
                defendingstack += game.Data.MapObj(0).HexObj(x, y).BattleStackAir(game.Data.Turn)
                If defendingstack > attstack Then
                    power = CInt(0.3 * power + 0.7 * power * (attstack / defendingstack))
                End If
            End If
        End If
        ' When FighterMatrix marks the target and bomber power is present, power is scaled by
        ' fighter power over bomber power, capped at 1. Example: 200 fighter against 500 bomber
        ' multiplies power by 0.4.
        If interAirP > 0 And FighterMatrix(x, y) > 0 Then
            power = CInt(power * Math.Min(1, (interAirDP / interAirP)))
        End If
        Return power
    End Function

    ''' <summary>
    ''' Sums the fighter-role share of OpGroup air units able to reach (x, y) and returns that
    ''' share, interAirDP. With Prognosis, flights run from the temporary base after the hop from
    ''' the real position; without it, from the real position with full air AP. The readiness bar is
    ''' a fixed 66, with no AIConservative scaling.
    ''' </summary>
    Public Function GetPrognosedorRealFighterPowerPointsOn(x As Integer, y As Integer, Optional AdjustedForAp As Boolean = False, Optional FullAp As Boolean = False, Optional ForContainment As Boolean = False, Optional Prognosis As Boolean = True) As Integer
        Dim stackpoints As New UnitList
        Dim a As Integer, b As Integer, c As Integer, ABC As Integer
        Dim ap As Integer, pathcost As Integer, oldap As Integer, popavnorm As Integer
        Dim unr As Integer, defairP As Integer, interAirDP As Integer, interAirP As Integer
        Dim power As Integer

        For c = 1 To MoveMatrixCounter
            unr = MoveMatrixUnit(c)
            If game.Data.UnitObj(unr).TempCategory = 3 AndAlso IsUnitPartOfMarker(unr, x, y) AndAlso game.Data.UnitObj(unr).TempSlot > -1 AndAlso (game.Data.UnitObj(unr).TempCategory = 3 AndAlso game.Data.UnitObj(unr).AIGroup = OpGroup) Then
                If game.HandyFunctionsObj.GetAverageAirRdn(unr, False) >= 66 Then
                    If Not FullAp Then
                        If Prognosis Then
                            pathcost = game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, 9999) * GetSlowestAirSpeed(unr)
                            ap = game.HandyFunctionsObj.GetLowestAirAp(unr) - pathcost
                        Else
                            ap = game.HandyFunctionsObj.GetLowestAirAp(unr)
                        End If
                    Else
                        ap = game.Data.UnitObj(unr).SupplyConsume
                    End If
                    If Prognosis Then
                        pathcost = game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY, 0, x, y, 0, 9999) * GetSlowestAirSpeed(unr)
                    Else
                        pathcost = game.HandyFunctionsObj.Distance(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, 0, x, y, 0, 9999) * GetSlowestAirSpeed(unr)
                    End If
                    If ap >= pathcost Then
                        popavnorm = GetUnitPower(unr, True, x, y, -1, -1, True, 5.0F, False, False, False)
                        If AdjustedForAp Then
                            ' The AP scaling here uses full air AP: (ap - 10) / ap, so 40 AP keeps
                            ' 30/40 and 10 or less keeps none.
                            ABC = game.HandyFunctionsObj.GetLowestAirAp(unr)
                            If ABC <= 10 Then
                                popavnorm = 0
                            Else
                                popavnorm = CInt(popavnorm * ((ABC - 10) / ABC))
                            End If
                        End If
                        ' Unlike the prognosed air attack estimate, the role split here is taken
                        ' after the AP adjustment, so the returned fighter share reflects it.
                        interAirDP += CInt(popavnorm * (GetAIRolePercent(unr, ROLEFIGHTER) / 100))
                        interAirP += CInt(popavnorm * (GetAIRolePercent(unr, ROLETACTICALBOMBER) / 100))
                        interAirP += CInt(popavnorm * (GetAIRolePercent(unr, ROLESTRATEGICBOMBER) / 100))
                        power += popavnorm
                        stackpoints.add(unr, -1, -1, -1)
                    End If
                End If
            End If
        Next

        defairP = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)
        defairP = defairP
        If defairP > power Then
            If power > 0 Then
                power = CInt(power * 0.25 + power * 0.75 * (power / defairP))
            End If
        End If
        If interAirP > 0 Then
            power = CInt(power * Math.Min(1, (interAirDP / interAirP)))
        End If
        Return interAirDP
    End Function

    ''' <summary>
    ''' Estimates air attack power from the current positions of OpGroup air units that are part of
    ''' the marker for (x, y). It scans every unit with PreDef -1 and prices the flight from the
    ''' real X/Y with full air AP. It uses the same readiness bar as the prognosed air estimate and
    ''' applies no stack or fighter scaling.
    ''' </summary>
    Public Function GetRealAirAttackPowerPointsOn(x As Integer, y As Integer, Optional AdjustedForAp As Boolean = False, Optional FullAp As Boolean = False, Optional ForContainment As Boolean = False) As Integer
        Dim stackpoints As New UnitList
        Dim a As Integer, b As Integer, c As Integer, ABC As Integer, tacmodifier As Single
        Dim ap As Integer, pathcost As Integer, oldap As Integer, popavnorm As Integer
        Dim defairP As Integer, unr As Integer, power As Integer

        For a = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(a).PreDef <> -1 Then Continue For
            If IsUnitPartOfMarker(a, x, y) AndAlso game.Data.UnitObj(a).TempSlot > -1 AndAlso (game.Data.UnitObj(a).TempCategory = 3 AndAlso game.Data.UnitObj(a).AIGroup = OpGroup) Then
                tacmodifier = game.Data.RegimeObj(GetGameDataTurn).AIConservative
                If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then tacmodifier = 1
                If game.HandyFunctionsObj.GetAverageAirRdn(a, False) >= 80 * ((2 + Math.Min(1, tacmodifier)) / 3) Then
                    If Not FullAp Then
                        ap = game.HandyFunctionsObj.GetLowestAirAp(a)
                    Else
                        ap = game.Data.UnitObj(a).SupplyConsume
                    End If
                    ' Flight cost is hex distance from the real position times the slowest per-hex
                    ' air cost.
                    pathcost = game.HandyFunctionsObj.Distance(game.Data.UnitObj(a).X, game.Data.UnitObj(a).Y, 0, x, y, 0, 9999) * GetSlowestAirSpeed(a)
                    If ap >= pathcost Then
                        popavnorm = GetUnitPower(a, True, x, y, -1, -1, False, 2.0F, False, False, False)
                        If AdjustedForAp Then
                            ABC = game.HandyFunctionsObj.GetLowestAirAp(a)
                            If ABC <= 10 Then
                                popavnorm = 0
                            Else
                                popavnorm = CInt(popavnorm * ((ABC - 10) / ABC))
                            End If
                        End If
                        power += popavnorm
                        stackpoints.add(a, -1, -1, -1)
                    End If
                End If
            End If
        Next

        ' A target coordinate of -1 returns 0, but only after the unit loop has run.
        If x > -1 And y > -1 Then
            defairP = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)
        Else
            Return 0
        End If

        defairP = defairP
        Return power
    End Function

    ''' <summary>
    ''' Returns the highest per-hex move cost among the unit's subformations whose type has Theater
    ''' 2. That cost is the plain landscape type 0 MoveCost for the move type, scaled by
    ''' MoveTypePenalty percent. Example: a MoveCost of 20 with a penalty of 150 gives 30. A unit
    ''' with no such subformation returns 999.
    ''' </summary>
    Public Function GetSlowestAirSpeed(unr As Integer) As Integer
        Dim sf As Integer, mpf As Integer, movetype As Integer
        Dim slowest As Integer = -1

        For sf = 0 To game.Data.UnitObj(unr).SFCount
            movetype = game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(sf)).Type).MoveType
            If game.Data.SFTypeObj(game.Data.SFObj(game.Data.UnitObj(unr).SFList(sf)).Type).Theater = 2 Then
                ' CInt rounds the scaled cost, so a cost that works out below 0.5 rounds to 0.
                mpf = CInt(game.Data.LandscapeTypeObj(0).MoveCost(movetype) * (game.Data.MoveTypePenalty(movetype) / 100))
                If mpf > slowest Then slowest = mpf
            End If
        Next

        ' Starting at -1 lets the 999 result mark a unit with no qualifying subformation, which
        ' makes any flight over a nonzero distance very costly.
        If slowest = -1 Then Return 999
        Return slowest
    End Function

    ''' <summary>
    ''' Estimates the attack power that OpGroup land units (not HQs) can deliver on (x, y) from
    ''' their real positions this turn. A unit counts when it stands on a neighbour of the target
    ''' and its full lowest AP covers the step in. The sum is scaled by the non-prognosis concentric
    ''' bonus, division bonus and attack stack limit.
    ''' </summary>
    Public Function GetRealLandAttackPowerPointsOn(x As Integer, y As Integer, Optional adjustedforap As Boolean = False) As Integer
        Dim stackpoints As New UnitList
        Dim i As Integer, a As Integer, b As Integer, c As Integer, t As Single
        Dim ap As Integer, pathcost As Integer, oldap As Integer, popavnorm As Integer
        Dim stackarea As Coordinate, neighbor As Coordinate, unr As Integer
        Dim power As Integer, defenderstack As Integer, attstack As Integer

        power = 0
        stackpoints = New UnitList
        For a = 1 To 6
            neighbor = game.HandyFunctionsObj.HexNeighbour(x, y, 0, a)
            If neighbor.onmap Then
                For b = 1 To MoveMatrixCounter
                    unr = MoveMatrixUnit(b)
                    ' MoveMatrixUnit entries of -1 are skipped before the unit table is indexed
                    ' with them.
                    If unr > -1 Then
                        If (game.Data.UnitObj(unr).X = neighbor.x And game.Data.UnitObj(unr).Y = neighbor.y) AndAlso IsUnitPartOfMarker(unr, x, y) AndAlso Not game.Data.UnitObj(unr).IsHQ AndAlso game.Data.UnitObj(unr).AIGroup = OpGroup AndAlso game.Data.UnitObj(unr).TempCategory = 1 Then
                            t = game.Data.RegimeObj(GetGameDataTurn).AIConservative
                            If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then t = 1
                            ' Same readiness bar as the prognosed land estimates: 70 * (1 + min(1,
                            ' t)) / 2, or a pass when SupplyIn is 0.
                            If game.HandyFunctionsObj.GetAverageRdn(unr) >= 70 * ((1 + Math.Min(1, t)) / 2) Or game.Data.UnitObj(unr).SupplyIn = 0 Then
                                If game.HandyFunctionsObj.GetLowestAp(unr, False) >= game.HandyFunctionsObj.MoveApCostPreview(unr, neighbor.x, neighbor.y, neighbor.x, neighbor.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False).x Then
                                    ' The unit joins the list used by the bonus and stack helpers
                                    ' before its power is computed, so even a unit scaled down to
                                    ' zero still counts there.
                                    stackpoints.add(unr, -1, -1, -1)
                                    popavnorm = GetUnitPower(unr, True, x, y, a - 1, -1, False, 5.0F, False, False, False)
                                    If adjustedforap Then
                                        oldap = game.HandyFunctionsObj.GetLowestAp(unr, False)
                                        ' AdjustedForAp scaling is (ap - 25) / ap on the full
                                        ' lowest AP. Example: 100 AP keeps three quarters, and 25
                                        ' or less keeps none.
                                        If oldap <= 25 Then
                                            popavnorm = 0
                                        Else
                                            popavnorm = CInt(popavnorm * ((oldap - 25) / oldap))
                                        End If
                                    End If
                                    power += popavnorm
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next

        If power > 0 Then
            game.EditObj.OrderX = x
            game.EditObj.OrderY = y
            game.EditObj.TargetX = x
            game.EditObj.TargetY = y
            game.EditObj.TempUnitList = stackpoints
            power = CInt(power * game.HandyFunctionsObj.GetConcentricBonus2())
            power = CInt(power * ((100 + game.HandyFunctionsObj.GetDivBonusForAttack(x, y, 0)) / 100))
            attstack = game.HandyFunctionsObj.maxAttackStack()
            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1
            ' defenderstack starts at 0 and receives only the hex's BattleStack for this turn.
            ' Example: BattleStack 150 with a limit of 100 gives 0.3 * power + 0.7 * power * 100 /
            ' 150, about 0.77 of power.
            defenderstack += game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)
            If defenderstack > attstack Then
                power = CInt(0.3 * power + 0.7 * power * (attstack / defenderstack))
            End If
        End If

        Return power
    End Function

End Class
