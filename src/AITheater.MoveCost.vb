' Builds per-unit movement and attack cost grids over the theater window for every unit listed on
' the current front, plus a direct-fire line-of-sight grid for regular units. SetMoveCost first
' refreshes each list's game unit numbers from their AI ids and, when extra AP is granted, may
' switch units into or out of march mode. It then runs the game's move prediction for each unit
' and copies the shared editobj temp grids (tempValue, tempCameFrom, tempAttack) into that unit's
' own AIMatrix and AICoordinateMatrix. Every prediction overwrites those shared grids, so each
' unit's copy must finish before the next prediction runs. Real map coordinates are turned into
' window coordinates (GetMatrixX, y - Top), and 9999 marks a cell as unreachable.
Partial Public Class AITheater




    ''' <summary>
    ''' Fills the per-unit cost and came-from matrices for regular, artillery and organisation
    ''' units. extraAP is passed to every movement prediction and, for regular units, capped at 50
    ''' for the attack prediction. front2mode adds extra skip rules for regular units only.
    ''' </summary>
    Sub SetMoveCost(Optional ByVal extraAP As Integer = 0, Optional ByVal front2mode As Boolean = False)


        If front.FrontID = 2802 Then
            Dim a As Integer = 1
        End If

        ' counter is the last valid index and is -1 for an empty list, so ReDim to counter gives
        ' counter + 1 slots. An empty list keeps its arrays at their old size, and the fill loops
        ' below then do not run for it.
        If front.units.counter > -1 Then

            ReDim MoveTempLos(front.units.counter)
            ReDim directInterceptFire(front.units.counter)

            ReDim MoveCostMove(front.units.counter)
            ReDim MoveFromMove(front.units.counter)

            ' The second dimension, 0 to 5, holds one grid per hex direction from which the target
            ' cell can be attacked.
            ReDim MoveCostAttack(front.units.counter, 5)
            ReDim MoveFromAttack(front.units.counter, 5)
        End If

        If front.artUnits.counter > -1 Then

            ReDim MoveCostArtMove(front.artUnits.counter)
            ReDim MoveFromArtMove(front.artUnits.counter)

            ReDim MoveCostArtAttack(front.artUnits.counter, 5)
            ReDim MoveFromArtAttack(front.artUnits.counter, 5)

        End If

        If front.orgUnits.counter > -1 Then

            ReDim MoveCostOrgMove(front.orgUnits.counter)
            ReDim MoveFromOrgMove(front.orgUnits.counter)

        End If

        ' Re-resolves each entry's game unit number from its AI id and drops entries whose unit no
        ' longer resolves (index below 0). The loop runs downward so a removal cannot shift an
        ' entry that is still to be visited. The arrays above were sized before these removals, so
        ' they can end up longer than the final counter.
        If front.units.counter > -1 Then
            For u = front.units.counter To 0 Step -1
                front.units.unr(u) = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(u))
                If front.units.unr(u) < 0 Then
                    front.units.removeAiId(front.units.AIid(u))
                End If
            Next
        End If


        If front.artUnits.counter > -1 Then
            For u = front.artUnits.counter To 0 Step -1
                front.artUnits.unr(u) = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(u))
                If front.artUnits.unr(u) < 0 Then
                    front.artUnits.removeAiId(front.artUnits.AIid(u))
                End If
            Next
        End If

        ' Organisation units are only re-resolved, never removed. Their fill loop later checks un
        ' > -1 itself.
        If front.orgUnits.counter > -1 Then
            For u = front.orgUnits.counter To 0 Step -1
                front.orgUnits.unr(u) = ai.game.HandyFunctionsObj.GetUnitByAIid(front.orgUnits.AIid(u))
            Next
        End If


        Dim x, y As Integer
        Dim ux, uy As Integer
        Dim frontStop As Byte = 0
        ' March-mode switching runs only when extraAP is positive and rule variable 848 is
        ' positive. Unit positions are converted to window coordinates so they can index
        ' enemyDistance and FrontArea.
        If extraAP > 0 AndAlso ai.game.data.RuleVar(848) > 0 Then
            For u = 0 To front.units.counter
                Dim un = front.units.unr(u)
                x = GetMatrixX(ai.game.data.UnitObj(un).X)
                y = ai.game.data.UnitObj(un).Y - Top

                Dim enemy_distance As Integer = 0
                ' Without an enemyDistance matrix the distance stays 0. That counts as outside
                ' every 1-to-n band below, so such a unit is never pulled out of march mode by
                ' distance.
                If IsNothing(enemyDistance) = False Then
                    enemy_distance = enemyDistance.Value(x, y)
                End If

                ' Units with TempCategory 2 have their distance halved. The Double result is
                ' rounded to the nearest even integer when stored: 5 becomes 2 (from 2.5), and 3
                ' also becomes 2 (from 1.5).
                If ai.game.data.UnitObj(un).TempCategory = 2 And enemy_distance > 1 Then
                    enemy_distance = enemy_distance / 2
                End If


                ' And binds tighter than Or, so each "FrontType = 1 And enemyPower = 0" acts as
                ' one term. A non-march unit switches to march when it is off this front cell or
                ' outside 1..6 hexes of the enemy, and also outside 1..2 hexes. Example: a unit on
                ' this front at distance 5 stays put. The same unit at distance 5 on another front
                ' marches. On a type-1 front with zero enemy power, every such unit marches.
                If TGame.Data.UnitObj(un).moveMode < 1 Then
                    If (ai.frontMatrix.Value(ai.game.data.UnitObj(un).X, ai.game.data.UnitObj(un).Y) <> front.FrontID Or _
                    (enemy_distance < 1 Or enemy_distance > 6) Or _
                    front.FrontType = 1 And front.enemyPower = 0) AndAlso _
                    (enemy_distance < 1 Or enemy_distance > 2 Or _
                    front.FrontType = 1 And front.enemyPower = 0) Then

                        TGame.ProcessingObj.GoToMarchMode(un)

                    End If
                ElseIf TGame.Data.UnitObj(un).moveMode = 1 AndAlso Not (front.FrontType = 1 And front.enemyPower = 0) Then

                    ' A marching unit leaves march mode when it sits in this front's area and is 1
                    ' or 2 hexes from the enemy. It also leaves when the front matrix at its real
                    ' position names this front. Type-1 fronts with no enemy power are excluded by
                    ' the ElseIf condition above.
                    If FrontArea.Value(x, y) = front.FrontID And enemy_distance > 0 And enemy_distance < 3 Then
                        ai.game.data.UnitObj(un).moveMode = 0
                    ElseIf FrontArea.Value(x, y) = front.FrontID And ai.frontMatrix.Value(ai.game.data.UnitObj(un).X, ai.game.data.UnitObj(un).Y) = front.FrontID Then
                        ai.game.data.UnitObj(un).moveMode = 0
                    End If
                End If

            Next


            ' Artillery uses the same scheme with wider bands and no halving or type-1 exception.
            ' It marches when off-front or outside 1..9 hexes, and also outside 1..4 hexes. It
            ' drops march mode within 1..4 hexes inside the front area.
            For arrUn = 0 To front.artUnits.counter
                Dim un As Integer
                un = front.artUnits.unr(arrUn)
                x = GetMatrixX(ai.game.data.UnitObj(un).X)
                y = ai.game.data.UnitObj(un).Y - Top

                Dim ue_enemy_distance As Integer = 0
                If IsNothing(enemyDistance) = False Then
                    ue_enemy_distance = enemyDistance.Value(x, y)
                End If

                If TGame.Data.UnitObj(un).moveMode < 1 Then
                    If (ai.frontMatrix.Value(ai.game.data.UnitObj(un).X, ai.game.data.UnitObj(un).Y) <> front.FrontID Or _
                    (ue_enemy_distance < 1 Or ue_enemy_distance > 9)) AndAlso (ue_enemy_distance < 1 Or ue_enemy_distance > 4) Then
                        TGame.ProcessingObj.GoToMarchMode(un)
                    End If


                ElseIf TGame.Data.UnitObj(un).moveMode = 1 Then

                    If FrontArea.Value(x, y) = front.FrontID And ue_enemy_distance > 0 And ue_enemy_distance < 5 Then
                        ai.game.data.UnitObj(un).moveMode = 0
                    ElseIf FrontArea.Value(x, y) = front.FrontID And ai.frontMatrix.Value(ai.game.data.UnitObj(un).X, ai.game.data.UnitObj(un).Y) = front.FrontID Then
                        ai.game.data.UnitObj(un).moveMode = 0
                    End If


                End If

            Next


        End If


        ' For regular units, all matrices are allocated fresh on every call, even for skipped or
        ' unresolved units, so no grid from an earlier call survives.
        For arrUn = 0 To front.units.counter

            MoveTempLos(arrUn) = New AIMatrix(ai, Width, Height, Top, Left)

            MoveCostMove(arrUn) = New AIMatrix(ai, Width, Height, Top, Left)
            MoveFromMove(arrUn) = New AICoordinateMatrix(ai, Width, Height, Top, Left)

            For SubUn = 0 To 5
                MoveCostAttack(arrUn, SubUn) = New AIMatrix(ai, Width, Height, Top, Left)
                MoveFromAttack(arrUn, SubUn) = New AICoordinateMatrix(ai, Width, Height, Top, Left)
            Next

            Dim un As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(arrUn))

            directInterceptFire(arrUn) = 0
            ' A unit gets an intercept-fire LOS grid only if it has a direct-fire range and at
            ' least 20 AP. directInterceptFire keeps that range, or 0.
            Dim drange As Integer = ai.game.HandyFunctionsObj.GetMaxDirectRange(un, -1)
            If drange > 0 AndAlso ai.game.HandyFunctionsObj.GetLowestAp(un, False) >= 20 Then

                ' SetTempLos writes into the shared editobj.tempLos(0) grid, which is read back
                ' straight away for this unit.
                ai.game.HandyFunctionsObj.SetTempLos(ai.game.data.UnitObj(un).X, ai.game.data.UnitObj(un).Y, drange, False, True)

                directInterceptFire(arrUn) = drange

                For i = 0 To Width
                    For j = 0 To Height
                        MoveTempLos(arrUn).Value(i, j) = 0

                        Dim cval As Integer = ai.game.editobj.tempLos(0).Value(GetRealX(i), j + Top)

                        ' A cell is kept only when its tempLos value is at least 10 and it lies
                        ' within drange of the unit. Every other cell stays 0.
                        If cval >= 10 AndAlso ai.game.HandyFunctionsObj.Distance(GetRealX(i), j + Top, 0, ai.game.data.UnitObj(un).X, ai.game.data.UnitObj(un).Y, 0, drange) <= drange Then
                            MoveTempLos(arrUn).Value(i, j) = cval
                        End If

                    Next

                Next

            Else
                directInterceptFire(arrUn) = 0
            End If




            If un = 106 Then
                Dim dummy As Integer = 1
            End If

            If un > -1 Then

                If un = 171 Or un = 125 Then
                    un = un
                End If

                ' LastAP is reset to -1 before any prediction is made for the unit.
                ai.game.data.UnitObj(un).LastAP = -1

                ' The order of the skip rules matters. A regime other than the current turn's
                ' skips the unit. The low-AP rule can then override that either way. The
                ' front2mode rules come last and can only add a skip.
                Dim skip As Boolean = False
                If ai.game.data.UnitObj(un).Regime <> ai.game.data.Turn Then
                    skip = True
                End If

                ' Below 10 AP, FreeCombatX alone decides: a value of 0 or more keeps the unit in,
                ' even if the regime check set skip. Example: 5 AP with FreeCombatX = 3 is not
                ' skipped.
                If ai.game.HandyFunctionsObj.GetLowestAp(un, False) < 10 Then
                    If ai.game.data.UnitObj(un).FreeCombatX < 0 Then
                        skip = True
                    Else
                        skip = False
                    End If
                End If

                ' In front2mode, units that already moved or attacked are skipped. So are units
                ' within 4 hexes of the enemy unless they have just arrived from reserve.
                If front2mode Then

                    If ai.game.data.UnitObj(un).DidMove Or ai.game.data.UnitObj(un).DidAttack Then
                        skip = True
                    End If

                    ' enemyDistance is read here without the IsNothing guard used in the
                    ' march-mode block.
                    If enemyDistance.Value(GetMatrixX(ai.game.data.UnitObj(un).X), ai.game.data.UnitObj(un).Y - Top) <= 4 And ai.game.data.UnitObj(un).TempJustArrivedFromReserve = False Then
                        skip = True
                    End If

                End If

                ' A skipped unit gets 9999 in every move and attack cell and no came-from
                ' coordinate, so later searches treat it as unable to reach anything.
                If skip Then


                    For i = 0 To Width
                        For j = 0 To Height

                            MoveCostMove(arrUn).Value(i, j) = 9999
                            MoveFromMove(arrUn).Value(i, j).onmap = False

                            For subun = 0 To 5
                                MoveCostAttack(arrUn, subun).Value(i, j) = 9999
                                MoveFromAttack(arrUn, subun).Value(i, j).onmap = False
                            Next

                        Next
                    Next


                Else

                    ux = ai.game.data.UnitObj(un).X
                    uy = ai.game.data.UnitObj(un).Y

                    ' frontStop ends as 1 for any extraAP of 0 or more. Only a negative extraAP
                    ' leaves it at 0.
                    frontStop = 0

                    If extraAP = 0 Then
                        frontStop = 1
                    End If
                    If extraAP > 0 Then
                        frontStop = 1

                        If front.FrontType <> 12 Then

                        End If

                    End If


                    ' The attack prediction runs when frontStop is 1 or the front type is 8 or 9,
                    ' with AP capped at 50 (extraAP 80 gives 50, 0 gives 0). Otherwise
                    ' RedimTempValue(9999) is called and the attack grids are read from whatever
                    ' temp grids that leaves.
                    If frontStop = 1 Or front.FrontType = 8 Or front.FrontType = 9 Then
                        ai.game.HandyFunctionsObj.MakeMovePrediction3(un, ux, uy, 0, True, False, False, False, True, Math.Min(50, extraAP), True, True, False, False, False, True, False, -1, 0, Nothing, 9999, Nothing)
                        un = un
                    Else
                        ai.game.HandyFunctionsObj.RedimTempValue(9999)
                    End If

                    For i = 0 To Width
                        For j = 0 To Height


                            ' For each window cell and each of the six directions, tempAttack(0)
                            ' tells whether the prediction can attack the cell from that
                            ' direction.
                            For hexDir = 0 To 5

                                Dim canAttackHex As Integer = 0
                                If IsNothing(ai.game.editobj.tempAttack(0)) = False AndAlso ai.game.editobj.tempAttack(0).Value(GetRealX(i), Top + j, hexDir) Then
                                    canAttackHex = 1
                                End If

                                If canAttackHex = 1 Then

                                    Dim dir2 As Integer = hexDir + 3
                                    If dir2 > 5 Then
                                        dir2 = dir2 - 6
                                    End If

                                    ' The prediction's reach cost and came-from for the target
                                    ' cell are copied first. They stay in place unless the
                                    ' neighbour step below replaces them.
                                    MoveCostAttack(arrUn, hexDir).Value(i, j) = ai.game.editobj.tempValue(0).Value(GetRealX(i), Top + j)
                                    MoveFromAttack(arrUn, hexDir).Value(i, j) = ai.game.editobj.tempCameFrom(0).Value(GetRealX(i), Top + j)


                                    ' The neighbour step runs only when the came-from hex lies
                                    ' inside the window and either its Owner value is not 1 or the
                                    ' target hex has no regime (-1).
                                    If MoveFromAttack(arrUn, hexDir).Value(i, j).onmap Then
                                        If GetMatrixX(MoveFromAttack(arrUn, hexDir).Value(i, j).x) <= Width AndAlso MoveFromAttack(arrUn, hexDir).Value(i, j).y - Top <= Height _
                                        AndAlso MoveFromAttack(arrUn, hexDir).Value(i, j).y - Top >= 0 AndAlso GetMatrixX(MoveFromAttack(arrUn, hexDir).Value(i, j).x) >= 0 Then

                                            If Owner.Value(GetMatrixX(MoveFromAttack(arrUn, hexDir).Value(i, j).x), MoveFromAttack(arrUn, hexDir).Value(i, j).y - Top) <> 1 OrElse _
                                            ai.map.hexobj(GetRealX(i), j + Top).Regime = -1 Then

                                                canAttackHex = canAttackHex

                                                Dim a As Integer = 9999
                                                Dim bx, by As Integer

                                                If i + Left = 15 And j + Top = 3 Then
                                                    i = i
                                                End If

                                                If ai.game.editobj.TempAttack(0).Value(GetRealX(i), Top + j, hexDir) Then
                                                    ' HexNeighbour is called with hexDir + 1, so its
                                                    ' direction argument runs 1 to 6 against this loop's
                                                    ' 0 to 5. The neighbour becomes the hex the attack
                                                    ' is launched from.
                                                    Dim hexNb = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(i), Top + j, 0, hexDir + 1)
                                                    If hexNb.onmap Then
                                                        If GetMatrixX(hexNb.x) >= 0 AndAlso hexNb.y - Top >= 0 _
                                                        AndAlso GetMatrixX(hexNb.x) <= Width AndAlso hexNb.y - Top <= Height Then
                                                            ' The neighbour's reach cost is read with real
                                                            ' coordinates. The bounds test just before uses
                                                            ' window coordinates only to keep the neighbour
                                                            ' inside the theater.
                                                            a = ai.game.editobj.tempValue(0).Value(hexNb.x, hexNb.y)
                                                            bx = hexNb.x
                                                            by = hexNb.y
                                                        End If
                                                    End If
                                                End If

                                                ' With a usable neighbour, the attack cost is the
                                                ' cost to reach that neighbour plus the AP preview
                                                ' for the step from it into the target. Example:
                                                ' reaching the neighbour for 30 with a preview of 12
                                                ' stores 42. If no neighbour is usable, a stays 9999
                                                ' and the direction is marked unreachable.
                                                If a < 9999 Then
                                                    MoveFromAttack(arrUn, hexDir).Value(i, j).onmap = True
                                                    MoveFromAttack(arrUn, hexDir).Value(i, j).x = bx
                                                    MoveFromAttack(arrUn, hexDir).Value(i, j).y = by
                                                    MoveCostAttack(arrUn, hexDir).Value(i, j) = ai.game.editobj.tempValue(0).Value(bx, by) + _
                                                    ai.game.HandyFunctionsObj.MoveApCostPreview(un, bx, by, bx, by, 0, GetRealX(i), j + Top, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False).x
                                                Else
                                                    MoveCostAttack(arrUn, hexDir).Value(i, j) = 9999
                                                    MoveFromAttack(arrUn, hexDir).Value(i, j).onmap = False
                                                End If


                                            End If

                                            ' The came-from coordinate is changed from real to
                                            ' window coordinates so it can index this theater's
                                            ' matrices. A negative result falls outside the window
                                            ' and clears onmap.
                                            MoveFromAttack(arrUn, hexDir).Value(i, j).x = GetMatrixX(MoveFromAttack(arrUn, hexDir).Value(i, j).x)
                                            MoveFromAttack(arrUn, hexDir).Value(i, j).y = MoveFromAttack(arrUn, hexDir).Value(i, j).y - Top

                                            If TGame.HandyFunctionsObj.Distance(MoveFromAttack(arrUn, hexDir).Value(i, j).x, MoveFromAttack(arrUn, hexDir).Value(i, j).y, 0, i, j, 0, 9999) > 1 Then
                                                i = i
                                            End If

                                            If MoveFromAttack(arrUn, hexDir).Value(i, j).x < 0 Or MoveFromAttack(arrUn, hexDir).Value(i, j).y < 0 Then
                                                MoveFromAttack(arrUn, hexDir).Value(i, j).onmap = False
                                            End If
                                        End If

                                    Else
                                        ' The direction is attackable but has no on-map came-from,
                                        ' so it is unreachable. The copied came-from is left as it
                                        ' was.
                                        MoveCostAttack(arrUn, hexDir).Value(i, j) = 9999
                                    End If

                                Else
                                    MoveCostAttack(arrUn, hexDir).Value(i, j) = 9999
                                End If


                            Next

                        Next
                    Next


                    ' The movement prediction runs with the full extraAP and no attack flags. It
                    ' overwrites the shared temp grids, which is why the attack matrices are
                    ' filled first.
                    ai.game.HandyFunctionsObj.MakeMovePrediction3(un, ux, uy, 0, True, False, False, False, False, extraAP, True, True, False, False, False, False, False, -1, 0, Nothing, 9999, Nothing)
                    For i = 0 To Width
                        For j = 0 To Height
                            ' The movement cost and came-from of every window cell are copied,
                            ' then each on-map came-from is shifted into window coordinates.
                            ' Came-from hexes left of or above the window are marked off-map.
                            MoveCostMove(arrUn).Value(i, j) = ai.game.editobj.tempValue(0).Value(GetRealX(i), Top + j)
                            MoveFromMove(arrUn).Value(i, j) = ai.game.editobj.tempCameFrom(0).Value(GetRealX(i), Top + j)

                            If MoveFromMove(arrUn).Value(i, j).onmap Then
                                MoveFromMove(arrUn).Value(i, j).x = GetMatrixX(MoveFromMove(arrUn).Value(i, j).x)
                                MoveFromMove(arrUn).Value(i, j).y = MoveFromMove(arrUn).Value(i, j).y - Top

                                If MoveFromMove(arrUn).Value(i, j).x < 0 Or MoveFromMove(arrUn).Value(i, j).y < 0 Then
                                    MoveFromMove(arrUn).Value(i, j).onmap = False
                                End If
                            End If
                        Next
                    Next


                End If


            End If


        Next



        ' Artillery gets two passes. The attack grids use one set of skip rules and the movement
        ' grids use another, stricter set.
        For arrUn = 0 To front.artUnits.counter

            ' The unit number is resolved here without the un > -1 check that guards the movement
            ' pass below.
            Dim un As Integer = DrawMod.TGame.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(arrUn))


            MoveCostArtMove(arrUn) = New AIMatrix(ai, Width, Height, Top, Left)
            MoveFromArtMove(arrUn) = New AICoordinateMatrix(ai, Width, Height, Top, Left)

            For SubUn = 0 To 5
                MoveCostArtAttack(arrUn, SubUn) = New AIMatrix(ai, Width, Height, Top, Left)
                MoveFromArtAttack(arrUn, SubUn) = New AICoordinateMatrix(ai, Width, Height, Top, Left)

            Next

            ai.game.data.UnitObj(un).LastAP = -1

            Dim skip As Boolean = False
            If ai.game.data.UnitObj(un).Regime <> ai.game.data.Turn Then
                skip = True
            End If

            ' Units that cannot move are skipped. So are units with an artillery range, which get
            ' no adjacent-attack grids.
            If ai.game.HandyFunctionsObj.CanUnitMove(un, False) = False Then
                skip = True
            End If
            If ai.game.HandyFunctionsObj.GetMaxArtRange(un, 0) > 0 Then
                skip = True
            End If

            ' As with regular units, below 10 AP FreeCombatX alone decides and overrides every
            ' earlier rule. Example: a ranged unit with 5 AP and FreeCombatX 0 still gets attack
            ' grids.
            If ai.game.HandyFunctionsObj.GetLowestAp(un, False) < 10 Then
                If ai.game.data.UnitObj(un).FreeCombatX < 0 Then
                    skip = True
                Else
                    skip = False
                End If
            End If

            If skip Then

                For i = 0 To Width
                    For j = 0 To Height
                        For subun = 0 To 5
                            MoveCostArtAttack(arrUn, subun).Value(i, j) = 9999
                            MoveFromArtAttack(arrUn, subun).Value(i, j).onmap = False
                        Next
                    Next
                Next

            Else


                ux = ai.game.data.UnitObj(un).X
                uy = ai.game.data.UnitObj(un).Y

                frontStop = 0

                If extraAP = 0 Then
                    frontStop = 1
                End If
                ' With extra AP, artillery standing on this front, or on the front's target front
                ' when TargetFrontID is positive, gets frontStop 0 and no attack prediction unless
                ' the front type is 8 or 9.
                If extraAP > 0 Then
                    frontStop = 1
                    If ai.frontMatrix.Value(ux, uy) = front.FrontID Then
                        frontStop = 0
                    End If
                    If front.TargetFrontID > 0 AndAlso ai.frontMatrix.Value(ux, uy) = front.TargetFrontID Then
                        frontStop = 0
                    End If

                End If

                If frontStop = 1 Or front.FrontType = 8 Or front.FrontType = 9 Then
                    ' Unlike regular units, the artillery attack prediction passes extraAP without
                    ' the cap of 50.
                    ai.game.HandyFunctionsObj.MakeMovePrediction3(un, ux, uy, 0, True, False, False, False, True, extraAP, True, True, False, False, False, True, False, -1, 0, Nothing, 9999, Nothing)

                Else
                    ai.game.HandyFunctionsObj.RedimTempValue(9999)

                End If


                For i = 0 To Width
                    For j = 0 To Height


                        For hexDir = 0 To 5

                            Dim canAttackHex As Integer = 0

                            If un = 82 And i + Left = 22 And j + Top = 8 Then
                                canAttackHex = canAttackHex
                            End If

                            ' This cell-by-direction loop mirrors the regular-unit attack loop and
                            ' writes the Art matrices.
                            If IsNothing(ai.game.editobj.tempAttack(0)) = False AndAlso ai.game.editobj.tempAttack(0).Value(GetRealX(i), Top + j, hexDir) Then
                                canAttackHex = 1
                            End If

                            If canAttackHex = 1 Then

                                Dim dir2 As Integer = hexDir + 3
                                If dir2 > 5 Then
                                    dir2 = dir2 - 6
                                End If

                                MoveCostArtAttack(arrUn, hexDir).Value(i, j) = ai.game.editobj.tempValue(0).Value(GetRealX(i), Top + j)
                                MoveFromArtAttack(arrUn, hexDir).Value(i, j) = ai.game.editobj.tempCameFrom(0).Value(GetRealX(i), Top + j)


                                If MoveFromArtAttack(arrUn, hexDir).Value(i, j).onmap Then
                                    If GetMatrixX(MoveFromArtAttack(arrUn, hexDir).Value(i, j).x) <= Width AndAlso MoveFromArtAttack(arrUn, hexDir).Value(i, j).y - Top <= Height _
                                    AndAlso MoveFromArtAttack(arrUn, hexDir).Value(i, j).y - Top >= 0 AndAlso GetMatrixX(MoveFromArtAttack(arrUn, hexDir).Value(i, j).x) >= 0 Then

                                        ' Here the neighbour step runs when the came-from hex's
                                        ' Owner value is 1 or the target hex has no regime. The
                                        ' regular-unit loop uses the opposite Owner test.
                                        If Owner.Value(GetMatrixX(MoveFromArtAttack(arrUn, hexDir).Value(i, j).x), MoveFromArtAttack(arrUn, hexDir).Value(i, j).y - Top) = 1 OrElse _
                                        ai.map.hexobj(GetRealX(i), j + Top).Regime = -1 Then

                                            canAttackHex = canAttackHex

                                            Dim a As Integer = 9999
                                            Dim bx, by As Integer

                                            If ai.game.editobj.TempAttack(0).Value(GetRealX(i), Top + j, hexDir) Then
                                                Dim hexNb = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(i), Top + j, 0, hexDir + 1)
                                                If hexNb.onmap AndAlso GetMatrixX(hexNb.x) >= 0 AndAlso hexNb.y - Top >= 0 AndAlso GetMatrixX(hexNb.x) <= Width AndAlso hexNb.y - Top <= Height Then
                                                    a = ai.game.editobj.tempValue(0).Value(hexNb.x, hexNb.y)
                                                    bx = hexNb.x
                                                    by = hexNb.y
                                                End If
                                            End If

                                            If a < 9999 Then
                                                MoveFromArtAttack(arrUn, hexDir).Value(i, j).onmap = True
                                                MoveFromArtAttack(arrUn, hexDir).Value(i, j).x = bx
                                                MoveFromArtAttack(arrUn, hexDir).Value(i, j).y = by
                                                ' As for regular units, the cost is the reach cost
                                                ' of the neighbour plus the AP preview for stepping
                                                ' from it into the target.
                                                MoveCostArtAttack(arrUn, hexDir).Value(i, j) = ai.game.editobj.tempValue(0).Value(bx, by) + _
                                                ai.game.HandyFunctionsObj.MoveApCostPreview(un, bx, by, bx, by, 0, GetRealX(i), j + Top, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False).x
                                            Else
                                                MoveCostArtAttack(arrUn, hexDir).Value(i, j) = 9999
                                                MoveFromArtAttack(arrUn, hexDir).Value(i, j).onmap = False
                                            End If


                                        End If

                                        MoveFromArtAttack(arrUn, hexDir).Value(i, j).x = GetMatrixX(MoveFromArtAttack(arrUn, hexDir).Value(i, j).x)
                                        MoveFromArtAttack(arrUn, hexDir).Value(i, j).y = MoveFromArtAttack(arrUn, hexDir).Value(i, j).y - Top

                                        If TGame.HandyFunctionsObj.Distance(MoveFromArtAttack(arrUn, hexDir).Value(i, j).x, MoveFromArtAttack(arrUn, hexDir).Value(i, j).y, 0, i, j, 0, 9999) > 1 Then
                                            i = i
                                        End If

                                        If MoveFromArtAttack(arrUn, hexDir).Value(i, j).x < 0 Or MoveFromArtAttack(arrUn, hexDir).Value(i, j).y < 0 Then
                                            MoveFromArtAttack(arrUn, hexDir).Value(i, j).onmap = False
                                        End If
                                    End If

                                Else
                                    MoveCostArtAttack(arrUn, hexDir).Value(i, j) = 9999
                                End If

                            Else
                                ' A cell that cannot be attacked from this direction is
                                ' unreachable. Its came-from is left as allocated.
                                MoveCostArtAttack(arrUn, hexDir).Value(i, j) = 9999
                            End If


                        Next

                    Next
                Next


            End If

            ' The unit is resolved again for the movement pass, and an unresolved unit leaves its
            ' movement grids as freshly allocated.
            un = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(arrUn))
            If un > -1 Then

                skip = False
                If ai.game.data.UnitObj(un).Regime <> ai.game.data.Turn Then
                    skip = True
                End If
                If ai.game.HandyFunctionsObj.CanUnitMove(un, False) = False Then
                    skip = True
                End If

                ' Movement grids need at least 20 AP, and there is no FreeCombatX override. With
                ' extra AP, any unit that already moved or attacked is also skipped.
                If ai.game.HandyFunctionsObj.GetLowestAp(un, False) < 20 Then
                    skip = True
                End If
                If ai.game.data.UnitObj(un).DidAttack And extraAP > 0 Then
                    skip = True
                End If
                If ai.game.data.UnitObj(un).DidMove And extraAP > 0 Then
                    skip = True
                End If

                If skip Then
                    For i = 0 To Width
                        For j = 0 To Height

                            MoveCostArtMove(arrUn).Value(i, j) = 9999
                            MoveFromArtMove(arrUn).Value(i, j).onmap = False

                        Next
                    Next

                Else


                    ux = ai.game.data.UnitObj(un).X
                    uy = ai.game.data.UnitObj(un).Y

                    If extraAP = 0 Then
                        frontStop = 1
                    End If
                    ' With extra AP, a unit standing on this front gets frontStop 0. It is then
                    ' not predicted, and its grids come from the state RedimTempValue(9999)
                    ' leaves. Front types 8 and 9 get no exception here.
                    If extraAP > 0 Then
                        frontStop = 1
                        If ai.frontMatrix.Value(ux, uy) = front.FrontID Then
                            frontStop = 0
                        End If
                        If front.TargetFrontID > 0 AndAlso ai.frontMatrix.Value(ux, uy) = front.FrontID Then
                            frontStop = 0
                        End If

                    End If

                    If frontStop = 1 Then
                        ai.game.HandyFunctionsObj.MakeMovePrediction3(un, ux, uy, 0, True, False, False, False, False, extraAP, True, True, False, False, False, False, False, -1, 0, Nothing, 9999, Nothing)
                        ux = ux
                    Else
                        ai.game.HandyFunctionsObj.RedimTempValue(9999)
                    End If


                    ' The movement copy and conversion to window coordinates work exactly as for
                    ' regular units.
                    For i = 0 To Width
                        For j = 0 To Height
                            MoveCostArtMove(arrUn).Value(i, j) = ai.game.editobj.tempValue(0).Value(GetRealX(i), Top + j)
                            MoveFromArtMove(arrUn).Value(i, j) = ai.game.editobj.tempCameFrom(0).Value(GetRealX(i), Top + j)

                            If MoveFromArtMove(arrUn).Value(i, j).onmap Then
                                MoveFromArtMove(arrUn).Value(i, j).x = GetMatrixX(MoveFromArtMove(arrUn).Value(i, j).x)
                                MoveFromArtMove(arrUn).Value(i, j).y = MoveFromArtMove(arrUn).Value(i, j).y - Top

                                If MoveFromArtMove(arrUn).Value(i, j).x < 0 Or MoveFromArtMove(arrUn).Value(i, j).y < 0 Then
                                    MoveFromArtMove(arrUn).Value(i, j).onmap = False
                                End If
                            End If
                        Next
                    Next

                End If


            End If


        Next


        ' Organisation units get only movement grids, filled with the same skip rules and
        ' frontStop logic as the artillery movement pass.
        For arrUn = 0 To front.orgUnits.counter


            MoveCostOrgMove(arrUn) = New AIMatrix(ai, Width, Height, Top, Left)
            MoveFromOrgMove(arrUn) = New AICoordinateMatrix(ai, Width, Height, Top, Left)

            ' Entries whose unit no longer resolves keep their freshly allocated grids.
            ' Organisation entries are never removed from the list.
            Dim un As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(front.orgUnits.AIid(arrUn))
            If un > -1 Then

                Dim skip As Boolean = False
                If ai.game.data.UnitObj(un).Regime <> ai.game.data.Turn Then
                    skip = True
                End If
                If ai.game.HandyFunctionsObj.CanUnitMove(un, False) = False Then
                    skip = True
                End If
                ' This uses the same 20-AP floor and extra-AP moved-or-attacked rule as artillery
                ' movement.
                If ai.game.HandyFunctionsObj.GetLowestAp(un, False) < 20 Then
                    skip = True
                End If
                If ai.game.data.UnitObj(un).DidAttack And extraAP > 0 Then
                    skip = True
                End If
                If ai.game.data.UnitObj(un).DidMove And extraAP > 0 Then
                    skip = True
                End If

                If skip Then
                    For i = 0 To Width
                        For j = 0 To Height

                            MoveCostOrgMove(arrUn).Value(i, j) = 9999
                            MoveFromOrgMove(arrUn).Value(i, j).onmap = False

                        Next
                    Next
                Else


                    ux = ai.game.data.UnitObj(un).X
                    uy = ai.game.data.UnitObj(un).Y

                    If extraAP = 0 Then
                        frontStop = 1
                    End If
                    If extraAP > 0 Then
                        frontStop = 1
                        If ai.frontMatrix.Value(ux, uy) = front.FrontID Then
                            frontStop = 0
                        End If
                        If front.TargetFrontID > 0 AndAlso ai.frontMatrix.Value(ux, uy) = front.FrontID Then
                            frontStop = 0
                        End If

                    End If

                    ' The prediction runs only when frontStop is 1. Otherwise RedimTempValue(9999)
                    ' is called before the temp grids are copied.
                    If frontStop = 1 Then
                        ai.game.HandyFunctionsObj.MakeMovePrediction3(un, ux, uy, 0, True, False, False, False, False, extraAP, True, True, False, False, False, False, False, -1, 0, Nothing, 9999, Nothing)
                    Else
                        ai.game.HandyFunctionsObj.RedimTempValue(9999)

                    End If


                    ' Cost and came-from are copied and converted to window coordinates, and any
                    ' came-from left of or above the window is marked off-map.
                    For i = 0 To Width
                        For j = 0 To Height
                            MoveCostOrgMove(arrUn).Value(i, j) = ai.game.editobj.tempValue(0).Value(GetRealX(i), Top + j)
                            MoveFromOrgMove(arrUn).Value(i, j) = ai.game.editobj.tempCameFrom(0).Value(GetRealX(i), Top + j)

                            If MoveFromOrgMove(arrUn).Value(i, j).onmap Then
                                MoveFromOrgMove(arrUn).Value(i, j).x = GetMatrixX(MoveFromOrgMove(arrUn).Value(i, j).x)
                                MoveFromOrgMove(arrUn).Value(i, j).y = MoveFromOrgMove(arrUn).Value(i, j).y - Top

                                If MoveFromOrgMove(arrUn).Value(i, j).x < 0 Or MoveFromOrgMove(arrUn).Value(i, j).y < 0 Then
                                    MoveFromOrgMove(arrUn).Value(i, j).onmap = False
                                End If
                            End If
                        Next
                    Next

                End If


            End If


        Next

    End Sub


End Class
