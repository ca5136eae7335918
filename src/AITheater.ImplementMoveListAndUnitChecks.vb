' Keeps the AI theater's grid view of the planned turn up to date and holds helper calculations
' for a front's combat values. ImplementMoveList reads MoveList and moves each ground unit's
' TempUnitPowerAbs in allTroops from its current cell to its destination cells, marking the route
' in Owner. It uses the per-unit MoveCostMove and MoveFromMove matrices, found by the unit's index
' in front.units. It then adds each attacker's power to the cell it attacks. ResetOwner
' flood-fills an ownership matrix outward from anchored hexes, first along roads and then across
' any neighbour. The modifier functions give a subformation-weighted combat modifier with supply
' and fuel penalties, and the isUnit functions sort units into protected and protecting roles.
Imports System.Math
Partial Public Class AITheater
    ''' <summary>
    ''' Works in two passes over MoveList and always converts between map and matrix coordinates
    ''' with GetMatrixX/GetRealX and an offset of Top. The first pass shifts power into destination
    ''' cells and marks path cells as Owner 1. The second pass puts attacking power into target
    ''' cells. MoveCostMove(b) and MoveFromMove(b) must already hold data for each front unit index
    ''' b that appears in the list.
    ''' </summary>
    Public Sub ImplementMoveList()
        Dim i, ua, j, ub As Integer
        Dim a As Boolean
        Dim m As Integer
        Dim b, c As Integer
        Dim d As AIMove
        Dim y As Coordinate
        Dim tpos As Coordinate
        Dim uf As Boolean
        Dim po, pt As Integer
        Dim tryUnit As Boolean
        Dim ui, uj, mdx, mdy, ur As Integer
        Dim unr As Integer
        Dim a1, a2 As Integer
        ' The upper bound is read once, so the outer loop covers the list exactly as it stood on
        ' entry.
        c = Me.MoveList.Counter
        For j = 0 To c
            b = -1
            m = -1
            d = Me.MoveList.Move(j)
            a = False
            ' a becomes True when the same unit has a later on-map move in the list. Only the
            ' unit's last on-map move changes allTroops below, while every qualifying move still
            ' marks its path in Owner.
            For i = j + 1 To Me.MoveList.Counter
                If Me.MoveList.Move(i).UnitAIid = d.UnitAIid Then
                    If Me.MoveList.Move(i).MoveTo.onmap And d.MoveTo.onmap Then
                        ui = Me.ai.game.HandyFunctionsObj.GetUnitByAIid(Me.MoveList.Move(i).UnitAIid)
                        a = True
                        If Me.ai.game.Data.MapObj(0).HexObj(Me.ai.game.Data.UnitObj(ui).X, Me.ai.game.Data.UnitObj(ui).Y).UnitCounter = 0 Then
                            a = a
                        End If
                    End If
                End If
            Next
            ' b ends as the last front.units index whose AIid matches. If it stays -1 the unit is
            ' not in this front and the move is skipped.
            For i = 0 To Me.front.units.counter
                If Me.front.units.AIid(i) = Me.MoveList.Move(j).UnitAIid Then
                    b = i
                End If
            Next
            If Not IsNothing(d.MoveTo) And b > -1 Then
                If d.MoveTo.onmap Then
                    ui = Me.ai.game.HandyFunctionsObj.GetUnitByAIid(d.UnitAIid)
                    po = Me.GetMatrixX(Me.ai.game.Data.UnitObj(ui).X)
                    pt = Me.ai.game.Data.UnitObj(ui).Y - Me.Top
                    ' Only ground units whose current hex lies inside the matrix qualify, with
                    ' Width and Height inclusive.
                    If ui > -1 And (d.IsAir = False) And po <= Me.Width And (pt <= Me.Height) And (po >= 0) And (pt >= 0) Then
                        'make sure unit didn't stay put
                        If po <> Me.GetMatrixX(d.MoveTo.x) Or pt <> d.MoveTo.y - Me.Top Then
                            '"Displace" unit from it's originating hex...
                            ur = 0
                            If b > -1 Then
                                If Me.GetMatrixX(d.MoveTo.x) >= 0 And Me.GetMatrixX(d.MoveTo.x) <= Me.Width Then
                                    If d.MoveTo.y - Me.Top >= 0 And d.MoveTo.y - Me.Top <= Me.Height Then
                                        ' ur = 1 only if the destination cell lies inside the
                                        ' matrix and the unit's lowest AP is at least the cost
                                        ' stored for that cell in MoveCostMove(b). That bounds
                                        ' check is what guards the MoveTo indexing further down.
                                        If Me.ai.game.HandyFunctionsObj.GetLowestAp(ui, False) >= Me.MoveCostMove(b).Value(Me.GetMatrixX(d.MoveTo.x), d.MoveTo.y - Me.Top) Then
                                            'Unit is sure to reach it's first moveto before spending more Ap or MPs
                                            ur = 1
                                        End If
                                    End If
                                End If
                            End If
                            If ur = 1 Then
                                ' a1 is the power that moves with the unit. a2 becomes the most
                                ' power that can still be left in the origin hex once all listed
                                ' moves are done.
                                a1 = Me.ai.game.Data.UnitObj(ui).TempUnitPowerAbs
                                'calculate average offensive power available inside hex (but "remove" stack - for the moment)
                                a2 = 0
                                ' This sum counts units now in the origin hex that have no on-map
                                ' move to a different hex. A listed move back onto the origin hex
                                ' does not exclude a unit.
                                For ub = 0 To Me.ai.game.Data.MapObj(0).HexObj(Me.ai.game.Data.UnitObj(ui).X, Me.ai.game.Data.UnitObj(ui).Y).UnitCounter
                                    unr = Me.ai.game.Data.MapObj(0).HexObj(Me.ai.game.Data.UnitObj(ui).X, Me.ai.game.Data.UnitObj(ui).Y).UnitList(ub)
                                    uf = True
                                    For i = 0 To Me.MoveList.Counter
                                        If unr = Me.ai.game.HandyFunctionsObj.GetUnitByAIid(Me.MoveList.Move(i).UnitAIid) Then
                                            If Me.MoveList.Move(i).MoveTo.onmap Then
                                                If Not (Me.MoveList.Move(i).MoveTo.x = Me.GetRealX(po) And Me.MoveList.Move(i).MoveTo.y = pt + Me.Top) Then
                                                    uf = False
                                                End If
                                            End If
                                        End If
                                    Next
                                    If uf = True Then
                                        a2 = a2 + Me.ai.game.Data.UnitObj(unr).TempUnitPowerAbs
                                    End If
                                Next
                                'calculate average offensive power available inside hex (but "add" stack - for the moment)
                                For i = 0 To Me.MoveList.Counter
                                    uf = False
                                    ' This sum adds other units whose move ends in the origin hex.
                                    ' Each counts only if none of its later entries leads
                                    ' elsewhere, and the moving unit ui is never counted.
                                    unr = Me.ai.game.HandyFunctionsObj.GetUnitByAIid(Me.MoveList.Move(i).UnitAIid)
                                    If Me.MoveList.Move(i).MoveTo.onmap Then
                                        If ui <> unr Then
                                            If Me.MoveList.Move(i).MoveTo.x = Me.GetRealX(po) And Me.MoveList.Move(i).MoveTo.y = pt + Me.Top Then
                                                Dim aa As Boolean
                                                aa = False
                                                ' Only later entries are checked, so an earlier move
                                                ' away is treated as replaced by this one.
                                                For ub = i + 1 To Me.MoveList.Counter
                                                    If Me.ai.game.HandyFunctionsObj.GetUnitByAIid(Me.MoveList.Move(ub).UnitAIid) = unr Then
                                                        If Not (Me.MoveList.Move(ub).MoveTo.x = Me.GetRealX(po) And Me.MoveList.Move(ub).MoveTo.y = pt + Me.Top) Then
                                                            aa = True
                                                        End If
                                                    End If
                                                Next
                                                If aa = False Then
                                                    uf = True
                                                End If
                                            End If
                                        End If
                                    End If
                                    If uf = True Then
                                        a2 = a2 + Me.ai.game.Data.UnitObj(unr).TempUnitPowerAbs
                                    End If
                                Next
                                ' For example, origin 20, a1 7 and a2 10 give 13 after the
                                ' subtraction, then a cap of 10. A negative result is floored to
                                ' 0.
                                If a = False Then
                                    If d.finalTo.onmap Then
                                        Me.allTroops.Value(po, pt) = Me.allTroops.Value(po, pt) - a1
                                        If Me.allTroops.Value(po, pt) > a2 Then Me.allTroops.Value(po, pt) = a2
                                        If 0 > Me.allTroops.Value(po, pt) Then Me.allTroops.Value(po, pt) = 0
                                        ' Half the power goes to the first stop and half to the
                                        ' final stop. CInt rounds halves to even, so a1 = 7 adds
                                        ' CInt(3.5) = 4 to each cell (8 in total), while a1 = 5
                                        ' adds 2 to each (4 in total).
                                        Me.allTroops.Value(Me.GetMatrixX(d.MoveTo.x), d.MoveTo.y - Me.Top) = Me.allTroops.Value(Me.GetMatrixX(d.MoveTo.x), d.MoveTo.y - Me.Top) + CInt(a1 / 2)
                                        Me.allTroops.Value(Me.GetMatrixX(d.finalTo.x), d.finalTo.y - Me.Top) = Me.allTroops.Value(Me.GetMatrixX(d.finalTo.x), d.finalTo.y - Me.Top) + CInt(a1 / 2)
                                    Else
                                        Me.allTroops.Value(po, pt) = Me.allTroops.Value(po, pt) - a1
                                        If Me.allTroops.Value(po, pt) > a2 Then Me.allTroops.Value(po, pt) = a2
                                        If 0 > Me.allTroops.Value(po, pt) Then Me.allTroops.Value(po, pt) = 0
                                        ' With no final stop, the whole power lands on the first
                                        ' stop.
                                        Me.allTroops.Value(Me.GetMatrixX(d.MoveTo.x), d.MoveTo.y - Me.Top) = Me.allTroops.Value(Me.GetMatrixX(d.MoveTo.x), d.MoveTo.y - Me.Top) + a1
                                    End If
                                End If
                                ' The path walk starts at finalTo when it is on the map, otherwise
                                ' at MoveTo.
                                y.x = Me.GetMatrixX(d.MoveTo.x)
                                y.y = d.MoveTo.y - Me.Top
                                y.onmap = True
                                If d.finalTo.onmap Then
                                    y.x = Me.GetMatrixX(d.finalTo.x)
                                    y.y = d.finalTo.y - Me.Top
                                    y.onmap = True
                                End If
                                Dim ctr3 As Integer = 0
                                ' Follows the MoveFromMove(b) predecessor chain back toward the
                                ' origin, setting Owner = 1 on each visited cell. The walk stops
                                ' on an off-map predecessor, on leaving the matrix, on reaching
                                ' the origin (which is not marked) or after 1000 steps.
                                Do While y.onmap
                                    ctr3 += 1
                                    mdx = y.x
                                    mdy = y.y
                                    If mdx <= Me.Width And mdy <= Me.Height Then
                                        Me.Owner.Value(mdx, mdy) = 1
                                        y = Me.MoveFromMove(b).Value(y.x, y.y)
                                    Else
                                        'something wrong (or stack has retreated over map edge?)
                                        y.onmap = False
                                    End If
                                    If y.x = po And y.y = pt Then y.onmap = False 'break loop
                                    If ctr3 > 999 Then Exit Do 'safeguard
                                Loop
                            End If
                        End If
                    End If
                End If
            End If
        Next
        'if the troops have stopped in the hex where enemy is, then apply all offensive power in that one hex
        For j = 0 To Me.MoveList.Counter
            ' Second pass over every listed move that attacks an on-map hex.
            d = Me.MoveList.Move(j)
            If Not IsNothing(d.AttackOn) Then
                If d.AttackOn.onmap Then
                    If d.AttackOn.x = 19 And d.AttackOn.y = 7 Then
                        j = j
                    End If
                    ' The first attacker of a hex still owned by 2 clears its power and sets Owner
                    ' to 1. Later attackers of the same hex see Owner 1 and just add, so the hex
                    ' ends with the sum of its attackers plus anything added afterwards.
                    If Me.Owner.Value(Me.GetMatrixX(d.AttackOn.x), d.AttackOn.y - Me.Top) = 2 Then
                        Me.allTroops.Value(Me.GetMatrixX(d.AttackOn.x), d.AttackOn.y - Me.Top) = 0
                        Me.Owner.Value(Me.GetMatrixX(d.AttackOn.x), d.AttackOn.y - Me.Top) = 1
                    End If
                    ui = Me.ai.game.HandyFunctionsObj.GetUnitByAIid(d.UnitAIid)
                    po = Me.GetMatrixX(Me.ai.game.Data.UnitObj(ui).X)
                    pt = Me.ai.game.Data.UnitObj(ui).Y - Me.Top
                    ' Air moves change nothing here beyond the owner reset above.
                    If d.IsAir = False Then
                        a1 = Me.ai.game.Data.UnitObj(ui).TempUnitPowerAbs
                        If po >= 0 And pt >= 0 And po <= Me.Width And pt <= Me.Height Then
                            ' The attacker's own cell is only floored at 0; its power is not taken
                            ' away there.
                            If Me.allTroops.Value(po, pt) < 0 Then
                                Me.allTroops.Value(po, pt) = 0
                            End If
                        End If
                        ' The full power is added to the target cell whatever the first pass
                        ' already did for this unit.
                        po = Me.GetMatrixX(d.AttackOn.x)
                        pt = d.AttackOn.y - Me.Top
                        If po >= 0 And pt >= 0 And po <= Me.Width And pt <= Me.Height Then
                            Me.allTroops.Value(po, pt) = Me.allTroops.Value(po, pt) + a1
                        End If
                    End If
                End If
            End If
        Next
    End Sub
#Region "Functions for partial classes to determine the parameters for the fronts as such"
    ''' <summary>
    ''' Takes the average OffMod over subformations, weighted by Qty * PowerPts. Unless rule 434 is
    ''' below 1 or Product is below 6, it then applies a supply percentage and optionally a fuel
    ''' percentage, and adds (percentage - 100) to that average.
    ''' </summary>
    Public Function GetAverageOffensiveMod2(ByVal unr As Integer) As Integer
        'returns average offensive modifier relative to defensive modifier (=100)
        Dim avroff, i, j, jg, tr, tfuel, tr2, targetsup As Integer
        Dim tempAvgOffMod As Single
        Dim tempAvgStarMod As Single
        Dim tempAvgOoFMod As Single
        Dim trOut, tr2out, tr2all, tsupStar As Integer
        ' SFCount of -1 means the unit has no subformations, which gives 0.
        If Me.ai.game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To Me.ai.game.Data.UnitObj(unr).SFCount
                j = Me.ai.game.Data.UnitObj(unr).SFList(i)
                avroff = avroff + Me.ai.game.Data.SFObj(j).Qty * Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).PowerPts * Me.ai.game.Data.SFObj(j).OffMod
                trOut = trOut + Me.ai.game.Data.SFObj(j).Qty * Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).PowerPts
            Next
            ' Guards the division below. With no weight avroff is also 0, so the result is 0.
            If trOut = 0 Then trOut = 1
            If Me.ai.game.Data.RuleVar(434) < 1 Or Me.ai.game.Data.Product < 6 Then
                Return CInt(avroff / trOut)
            Else
                For i = 0 To Me.ai.game.Data.UnitObj(unr).SFCount
                    j = Me.ai.game.Data.UnitObj(unr).SFList(i)
                    ' CInt(10 * 1.25) = CInt(12.5) = 12 because of round-half-to-even, so tr is 12
                    ' for every subformation.
                    tr = 10
                    tr = CInt(tr * 1.25)
                    ' tr2 is the subformation's weight for the penalty averages: Qty times 100
                    ' times its average attack combat value.
                    tr2 = CInt(Me.ai.game.Data.SFObj(j).Qty * 100 * Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).TempAvgCombatMatrixAtt)
                    ' Supply needed per subformation is SupplyForAttack * 10 / 12 per item. For
                    ' example, SupplyForAttack 6 and Qty 4 give CInt(60 / 12 * 4) = 20.
                    targetsup = targetsup + CInt((Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).SupplyForAttack * 10) / tr * Me.ai.game.Data.SFObj(j).Qty)
                    ' Only fuel-using subformations add to the fuel need, the out-of-fuel average
                    ' and the fuel-user weight tr2out.
                    If Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).FuelForAttack > 0 Then
                        tfuel = tfuel + (Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).FuelForAttack * tr * Me.ai.game.Data.SFObj(j).Qty)
                        tempAvgOoFMod = tempAvgOoFMod + Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).OutOfFuelAttack * tr2
                        tr2out = tr2out + tr2
                    End If
                    tempAvgOffMod = tempAvgOffMod + Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).OutOfFuelAttack * tr2
                    tr2all = tr2all + tr2
                Next
                ' trOut is reused to hold the rounded plain weighted average OffMod.
                trOut = CInt(avroff / trOut)
                If tr2all > 0 Then
                    tempAvgOffMod = tempAvgOffMod / tr2all
                End If
                If tr2out > 0 Then
                    tempAvgOoFMod = tempAvgOoFMod / tr2out
                End If
                If targetsup > 0 Then
                    ' jg is the supply percentage, capped at 100 when Supply meets or exceeds the
                    ' need.
                    jg = CInt(100 * Min(1, Me.ai.game.Data.UnitObj(unr).Supply / targetsup))
                Else
                    jg = 100
                End If
                If jg < 100 Then
                    ' Part of the shortfall is restored by the weighted average. For example, jg
                    ' 50 with an average of 0.4 gives 50 + CInt(20) = 70.
                    jg = jg + CInt((100 - jg) * tempAvgOffMod)
                End If
                If Me.ai.game.Data.RuleVar(435) > 0 And tfuel > 0 Then
                    If jg < 80 And jg > 30 Then
                        jg = jg
                    End If
                    ' tempAvgStarMod is the fuel users' share of the total weight, scaled by their
                    ' out-of-fuel average when that share is below 1.
                    tempAvgStarMod = tr2out / tr2all
                    If tempAvgStarMod < 1 Then tempAvgStarMod *= tempAvgOoFMod
                    tsupStar = jg
                    ' Blends the fuel-affected share with the rest. With a share of 1, jg 70 and
                    ' half the needed fuel, the result is CInt(70 * 0.5) + 0 = 35.
                    jg = CInt(tempAvgStarMod * tsupStar * Min(1, Me.ai.game.Data.UnitObj(unr).Fuel / tfuel))
                    jg = jg + CInt((1 - tempAvgStarMod) * tsupStar)
                End If
                ' A percentage of 100 leaves the average unchanged. With an average of 100 and jg
                ' 35, the result is 35.
                trOut = trOut + jg - 100
                Return trOut
            End If
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Same method as the offensive version, built from DefMod, TempAvgCombatMatrixDef and the
    ''' defensive supply and fuel fields.
    ''' </summary>
    Public Function GetAverageDefensiveMod2(ByVal unr As Integer) As Integer
        Dim avroff, i, j, jg, tr, tfuel, tr2, targetsup As Integer
        Dim tempAvgDefMod As Single
        Dim tempAvgStarMod As Single
        Dim tempAvgOoFMod As Single
        Dim trOut, tr2out, tr2all, tsupStar As Integer
        ' No subformations gives 0.
        If Me.ai.game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To Me.ai.game.Data.UnitObj(unr).SFCount
                j = Me.ai.game.Data.UnitObj(unr).SFList(i)
                avroff = avroff + Me.ai.game.Data.SFObj(j).Qty * Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).PowerPts * Me.ai.game.Data.SFObj(j).DefMod
                trOut = trOut + Me.ai.game.Data.SFObj(j).Qty * Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).PowerPts
            Next
            ' Guards the division; a unit with zero total weight then yields 0.
            If trOut = 0 Then trOut = 1
            If Me.ai.game.Data.RuleVar(434) < 1 Or Me.ai.game.Data.Product < 6 Then
                Return CInt(avroff / trOut)
            Else
                For i = 0 To Me.ai.game.Data.UnitObj(unr).SFCount
                    j = Me.ai.game.Data.UnitObj(unr).SFList(i)
                    ' tr stays 10 here, with no 1.25 factor.
                    tr = 10
                    tr2 = CInt(Me.ai.game.Data.SFObj(j).Qty * 100 * Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).TempAvgCombatMatrixDef)
                    ' Supply need works out to SupplyForAttackDef * 20 / 10, that is twice
                    ' SupplyForAttackDef per item of Qty.
                    targetsup = targetsup + CInt((Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).SupplyForAttackDef * 20) / tr * Me.ai.game.Data.SFObj(j).Qty)
                    If Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).FuelForAttackDef > 0 Then
                        tfuel = tfuel + (Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).FuelForAttackDef * tr * Me.ai.game.Data.SFObj(j).Qty)
                        tempAvgOoFMod = tempAvgOoFMod + Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).OutOfFuelDefense * tr2
                        tr2out = tr2out + tr2
                    End If
                    ' The supply weighting uses OutOfSupplyDefense, while the fuel weighting uses
                    ' OutOfFuelDefense.
                    tempAvgDefMod = tempAvgDefMod + Me.ai.game.Data.SFTypeObj(Me.ai.game.Data.SFObj(j).Type).OutOfSupplyDefense * tr2
                    tr2all = tr2all + tr2
                Next
                trOut = CInt(avroff / trOut)
                If tr2all > 0 Then
                    tempAvgDefMod = tempAvgDefMod / tr2all
                End If
                If tr2out > 0 Then
                    tempAvgOoFMod = tempAvgOoFMod / tr2out
                End If
                If targetsup > 0 Then
                    jg = CInt(100 * Min(1, Me.ai.game.Data.UnitObj(unr).Supply / targetsup))
                Else
                    jg = 100
                End If
                If jg < 100 Then
                    ' Part of the supply shortfall is restored by the weighted OutOfSupplyDefense
                    ' average.
                    jg = jg + CInt((100 - jg) * tempAvgDefMod)
                End If
                If Me.ai.game.Data.RuleVar(435) > 0 And tfuel > 0 Then
                    ' Fuel users' weight share, scaled by their out-of-fuel average when below 1,
                    ' then blended with the fuel percentage as in the offensive version.
                    tempAvgStarMod = tr2out / tr2all
                    If tempAvgStarMod < 1 Then tempAvgStarMod *= tempAvgOoFMod
                    tsupStar = jg
                    jg = CInt(tempAvgStarMod * tsupStar * Min(1, Me.ai.game.Data.UnitObj(unr).Fuel / tfuel))
                    jg = jg + CInt((1 - tempAvgStarMod) * tsupStar)
                End If
                trOut = trOut + jg - 100
                Return trOut
            End If
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Rebuilds towner in place. Anchored owned hexes are kept, every other cell is cleared, and
    ''' owners then flood outward in waves: first along roads while halving useTroopsMat, then
    ''' across any neighbour. useTroopsMat is changed by the road fill.
    ''' </summary>
    Public Sub ResetOwner(ByRef towner As AIMatrix, ByRef useTroopsMat As AIMatrix)
        Dim ctr, ctr2, bsx, bsy, xw, yl, ne As Integer
        Dim ue, uf, ug, uh, uj, uk As Integer
        Dim ui As Coordinate
        Dim a, b As Boolean
        Dim c, d, e, f As Integer
        Dim tempowner(,) As Integer
        xw = towner.Width
        yl = towner.Height
        ' In prognosis mode 2 both matrices are left untouched.
        If Me.ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 2 Then Exit Sub
        a = True
        ReDim tempowner(xw, yl)
        c = -1
        Dim attackedHex(,) As Integer
        For bsx = 0 To xw
            For bsy = 0 To yl
                ue = Me.GetRealX(bsx)
                uf = bsy + Me.Top
                tempowner(bsx, bsy) = 0
                uj = 0
                uk = 0
                c = 0
                ' A hex with a supply base or supply source location, victory points, or landscape
                ' with FuzzyOwnerAssured keeps its owner.
                If Me.ai.game.Data.MapObj(0).HexObj(ue, uf).Location2 > -1 Then
                    If Me.ai.game.Data.LocTypeObj(Me.ai.game.Data.LocObj(Me.ai.game.Data.MapObj(0).HexObj(ue, uf).Location2).Type).isSupplyBase Then
                        uj = 1
                    End If
                    If Me.ai.game.Data.LocTypeObj(Me.ai.game.Data.LocObj(Me.ai.game.Data.MapObj(0).HexObj(ue, uf).Location2).Type).isSupplySource Then
                        uj = 1
                    End If
                End If
                If Me.ai.game.Data.MapObj(0).HexObj(ue, uf).VP > 0 Then
                    uj = 1
                ElseIf Me.ai.game.Data.LandscapeTypeObj(Me.ai.game.Data.MapObj(0).HexObj(ue, uf).LandscapeType).FuzzyOwnerAssured Then
                    uj = 1
                ElseIf useTroopsMat.Value(bsx, bsy) > 0 And towner.Value(bsx, bsy) = 1 Then
                    c = 1
                    uj = 1
                    uk = c
                ElseIf useTroopsMat.Value(bsx, bsy) > 0 Then
                    c = 2
                    uj = 1
                    uk = c
                End If
                ' Cells that are not anchored, or whose towner is 0, start unowned.
                If uj = 1 Then
                    If towner.Value(bsx, bsy) > 0 Then
                        tempowner(bsx, bsy) = towner.Value(bsx, bsy)
                        If uk > 0 Then tempowner(bsx, bsy) = uk
                    End If
                End If
            Next
        Next
        ctr = 0
        b = True
        ctr2 = -1
        ' attackedHex stores the wave in which a cell was claimed. It is 0 for both untouched and
        ' originally owned cells, so every starting owner spreads in wave 0.
        ReDim attackedHex(xw, yl)
        xw = xw
        Dim cs, ct As Integer
        Do While b
            ctr2 = ctr2 + 1
            ' Each loop pass is one wave; b records whether any cell was claimed in it.
            b = False
            For f = 1 To 2 'process in two phases: first pass - non-owner hexes and OWNER hexes that have no troops are made to have the same owner as any neighbouring EGO hex (to stop owner flip flop when player moves once again -> thus giving the OWNER of the hex where the user WANTS TO MOVE UP TO time to react). The second phase - Owner hexes where the user has troops - get EGO hexes converted into human control
                For cs = 0 To xw
                    For ct = 0 To yl
                        ue = Me.GetRealX(cs)
                        uf = ct + Me.Top
                        If (attackedHex(cs, ct) = ctr2) Then
                            If (tempowner(cs, ct) > 0) Then
                                ' In each wave, owners other than 1 spread first (f = 1) and owner
                                ' 1 second (f = 2), so a neighbour both could reach goes to the
                                ' other owner.
                                If tempowner(cs, ct) = 1 And f = 2 Or tempowner(cs, ct) <> 1 And f = 1 Then
                                    ' TempHexNeighbour gives matrix coordinates for the six hex
                                    ' directions 0 to 5.
                                    For uj = 1 To 6
                                        ui = Me.ai.TempHexNeighbour(cs, ct, uj - 1)
                                        If ui.onmap And ui.x <= Me.Width And ui.y <= Me.Height Then
                                            ' Only neighbours that are unclaimed in this fill and
                                            ' still unowned can be taken.
                                            If (attackedHex(ui.x, ui.y) = 0 And (f = 1 Or f = 2)) Then
                                                If ((tempowner(ui.x, ui.y) = 0 And (f = 1)) Or (f = 2 And tempowner(ui.x, ui.y) = 0)) Then
                                                    ' The road check is made on the source hex in the
                                                    ' direction of the neighbour.
                                                    If Me.ai.game.Data.MapObj(0).HexObj(ue, uf).RoadType(uj - 1) > -1 Then
                                                        tempowner(ui.x, ui.y) = tempowner(cs, ct)
                                                        b = True
                                                        ' Marking with ctr2 + 1 means a newly claimed cell
                                                        ' spreads only in the next wave.
                                                        attackedHex(ui.x, ui.y) = ctr2 + 1
                                                        ' Troop value is split between the two cells. For
                                                        ' example, 9 leaves CInt(4.5) = 4 in both.
                                                        useTroopsMat.Value(ui.x, ui.y) = CInt(useTroopsMat.Value(cs, ct) / 2)
                                                        useTroopsMat.Value(cs, ct) = useTroopsMat.Value(ui.x, ui.y)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                Next
            Next
            ' Prognosis mode 1 stops after waves 0, 1 and 2, so owners reach at most three hexes
            ' from their start.
            If Me.ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 1 And ctr2 >= 2 Then
                Exit Do
            End If
            ' Hard cap on the number of waves.
            If ctr2 > 9999 Then
                Exit Do
            End If
        Loop
        ' The second fill starts fresh from the road-fill result, ignoring roads and leaving troop
        ' values alone, so unowned cells still reachable get an owner.
        a = True
        ctr2 = -1
        ReDim attackedHex(xw, yl)
        Do While a
            ctr2 = ctr2 + 1
            a = False
            For f = 1 To 2 'process in two phases: first pass - non-owner hexes and OWNER hexes that have no troops are made to have the same owner as any neighbouring EGO hex (to stop owner flip flop when player moves once again -> thus giving the OWNER of the hex where the user WANTS TO MOVE UP TO time to react). The second phase - Owner hexes where the user has troops - get EGO hexes converted into human control
                For cs = 0 To xw
                    For ct = 0 To yl
                        ue = cs + Me.Left
                        uf = ct + Me.Top
                        If (attackedHex(cs, ct) = ctr2) Then
                            If (tempowner(cs, ct) > 0) Then
                                If tempowner(cs, ct) = 1 And f = 2 Or tempowner(cs, ct) <> 1 And f = 1 Then
                                    For uj = 1 To 6
                                        ui = Me.ai.TempHexNeighbour(cs, ct, uj - 1)
                                        If ui.onmap And ui.x <= Me.Width And ui.y <= Me.Height Then
                                            If (attackedHex(ui.x, ui.y) = 0 And (f = 1 Or f = 2)) Then
                                                If ((tempowner(ui.x, ui.y) = 0 And (f = 1)) Or (f = 2 And tempowner(ui.x, ui.y) = 0)) Then
                                                    tempowner(ui.x, ui.y) = tempowner(cs, ct)
                                                    a = True
                                                    attackedHex(ui.x, ui.y) = ctr2 + 1
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                Next
            Next
            If Me.ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 1 And ctr2 >= 2 Then
                Exit Do
            End If
            If ctr2 > 9999 Then
                Exit Do
            End If
        Loop
        ' Writes the result back into the caller's matrix.
        For bsx = 0 To xw
            For bsy = 0 To yl
                towner.Value(bsx, bsy) = tempowner(bsx, bsy)
            Next
        Next
    End Sub
    ''' <summary>
    ''' True for units with TempCategory 2, 5 or 14, with TempCategory2 14, or marked TempTopUnit.
    ''' </summary>
    Public Function isUnitThatNeedsProtection(ByVal unr As Integer) As Boolean
        If Me.ai.game.Data.UnitObj(unr).TempCategory = 2 Then Return True
        If Me.ai.game.Data.UnitObj(unr).TempCategory = 5 Then Return True
        If Me.ai.game.Data.UnitObj(unr).TempCategory2 = 14 Then Return True
        If Me.ai.game.Data.UnitObj(unr).TempCategory = 14 Then Return True
        If Me.ai.game.Data.UnitObj(unr).TempTopUnit = True Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Same categories as isUnitThatNeedsProtection, but a TempTopUnit flag alone does not qualify.
    ''' </summary>
    Public Function isUnitThatReallyNeedsProtection(ByVal unr As Integer) As Boolean
        If Me.ai.game.Data.UnitObj(unr).TempCategory = 2 Then Return True
        If Me.ai.game.Data.UnitObj(unr).TempCategory = 5 Then Return True
        If Me.ai.game.Data.UnitObj(unr).TempCategory2 = 14 Then Return True
        If Me.ai.game.Data.UnitObj(unr).TempCategory = 14 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' A unit never protects itself. A top unit is protected by category-5 units, even if they are
    ''' top units too, and by any unit outside the protected categories that is not a top unit. Any
    ''' other unit is protected by every unit outside the protected categories, top units included.
    ''' </summary>
    Public Function isUnitThatProtects(ByVal protectsUnr As Integer, ByVal unr As Integer) As Boolean
        If protectsUnr = unr Then Return False
        If Me.ai.game.Data.UnitObj(protectsUnr).TempTopUnit Then
            If Me.ai.game.Data.UnitObj(unr).TempCategory = 5 Then Return True
            If Me.ai.game.Data.UnitObj(unr).TempCategory = 2 Then Return False
            If Me.ai.game.Data.UnitObj(unr).TempCategory2 = 14 Then Return False
            If Me.ai.game.Data.UnitObj(unr).TempCategory = 14 Then Return False
            If Me.ai.game.Data.UnitObj(unr).TempTopUnit = True Then Return False
        Else
            If Me.ai.game.Data.UnitObj(unr).TempCategory = 2 Then Return False
            If Me.ai.game.Data.UnitObj(unr).TempCategory = 5 Then Return False
            If Me.ai.game.Data.UnitObj(unr).TempCategory2 = 14 Then Return False
            If Me.ai.game.Data.UnitObj(unr).TempCategory = 14 Then Return False
        End If
        Return True
    End Function
#End Region
End Class
