' Builds a rectangular working window over the game map for one front and converts columns between
' window and map coordinates, wrapping on looping maps via GetRealX and GetMatrixX.
' SetEnemyMoveCost collects the enemy units inside the window and runs a move prediction for each
' one with an AP budget scaled by the front's stance and strength. It records per-unit reach
' costs, per-side arrival counts in enemyMoveFrom, and a power-weighted BaseEnemyMoveLimit. The
' scoring functions read these and other matrices in window coordinates to rate hexes for attack,
' pick the best river side and count units that share a Historical value. The window (Left, Top,
' Width, Height) must be set before any matrix is built or any column is converted, because every
' AIMatrix here is created with those values.
Partial Public Class AITheater

    ''' <summary>
    ''' Works in two passes. The first pass stores the AI id of every unit on a hex whose Owner
    ''' value is 2. The second pass predicts each of those units' moves and copies the resulting
    ''' costs into EnemyMoveCost(i), indexed the same way as EnemyUnitId.
    ''' </summary>
    Public Sub SetEnemyMoveCost(extraAP As Integer, maxAp As Integer)
        Dim x, y As Integer
        Dim unitSlot As Integer
        Dim lowestAp As Integer
        Dim rdn As Integer
        Dim xtargetcheck, ytargetcheck As Integer
        Dim z As Integer
        Dim i, r, X2 As Integer
        Dim tempAP As Integer
        Dim GoesMech, GoesMechInf As Integer
        Dim num As Integer
        Dim tn As Coordinate

        ' Starting at -1 makes the counter end on the last used index. A value of -1 means no
        ' enemy unit was found, and the cost array is then left as it was.
        EnemyUnitCounter = -1
        Me.enemyUnitsInFrontArea = 0

        ' ReDim without Preserve discards any ids left over from an earlier call. The array has
        ' 1000 slots.
        ReDim EnemyUnitId(999)
        For x = 0 To Width
            For y = 0 To Height
                ' x and y are window indices, so GetRealX and the Top offset turn them into the
                ' map hex that is read below.
                xtargetcheck = GetRealX(x)
                ytargetcheck = y + Top
                If Owner.Value(x, y) = 2 Then 'enemy
                    For unitSlot = 0 To ai.game.Data.MapObj(0).HexObj(xtargetcheck, ytargetcheck).UnitCounter
                        z = ai.game.Data.MapObj(0).HexObj(xtargetcheck, ytargetcheck).UnitList(unitSlot)
                        ' This count only runs under stance 3 with an average strength of at least
                        ' 4.2. Enemies in this front's FrontArea at friendly distance 1 to 4 are
                        ' added to enemyUnitsInFrontArea. Every enemy unit still gets an id slot
                        ' below, whether or not it was counted.
                        If front.Stance = 3 And front.AverageStrength >= 4.2 Then
                            If FrontArea.Value(GetMatrixX(ai.game.Data.UnitObj(z).X), ai.game.Data.UnitObj(z).Y - Top) = front.FrontID Then
                                If ai.friendlyDistance.Value(ai.game.Data.UnitObj(z).X, ai.game.Data.UnitObj(z).Y) > 0 Then
                                    If ai.friendlyDistance.Value(ai.game.Data.UnitObj(z).X, ai.game.Data.UnitObj(z).Y) < 5 Then
                                        enemyUnitsInFrontArea += 1
                                    End If
                                End If
                            End If
                        End If
                        EnemyUnitCounter = EnemyUnitCounter + 1
                        EnemyUnitId(EnemyUnitCounter) = ai.game.Data.UnitObj(z).AIid
                    Next
                End If
            Next
        Next

        ' The array is only resized when at least one enemy exists. Otherwise the per-unit loop
        ' below runs zero times.
        If EnemyUnitCounter > -1 Then
            ReDim EnemyMoveCost(EnemyUnitCounter)
        End If

        ' There are six layers, one per hex side. Counts from all enemy units add into them, so
        ' they are recreated on every call.
        For x = 0 To 5
            enemyMoveFrom(x) = New AIMatrix(ai, Width, Height, Top, Left)
        Next

        For i = 0 To EnemyUnitCounter
            'For each enemy unit
            EnemyMoveCost(i) = New AIMatrix(ai, Width, Height, Top, Left)
            ' A unit whose AI id no longer resolves (r = -1) keeps its freshly created cost matrix
            ' and adds nothing to enemyMoveFrom.
            r = ai.game.HandyFunctionsObj.GetUnitByAIid(EnemyUnitId(i))
            If r > -1 Then
                ' The budget is the larger of the lowest AP and the GetAverageRdn value plus 20,
                ' capped at maxAp, minus the lowest AP. Example: lowestAp 40 and rdn 50 give 70,
                ' which stays 70 under a maxAp of 100, then 70 − 40 = 30.
                lowestAp = ai.game.HandyFunctionsObj.GetLowestAp(r, False)
                tempAP = lowestAp
                rdn = ai.game.HandyFunctionsObj.GetAverageRdn(r)
                rdn = rdn + 20
                If rdn > tempAP Then tempAP = rdn
                If maxAp < tempAP Then
                    tempAP = maxAp
                End If

                tempAP = tempAP - lowestAp

                ' A positive ProdBonus for the current turn's regime adds 25 to the budget.
                If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 Then
                    tempAP = tempAP + 25
                End If

                ' The budget is averaged with a copy scaled by strengthModifier. Example: 30 with
                ' a modifier of 50 gives (30 + 15) / 2 = 22.5, which is stored in the Integer as
                ' 22 because VB rounds halves to even.
                If front.strengthModifier < 100 And ai.VAR_ZONES_TYPE = 1 And front.Stance = 3 Then
                    tempAP = (tempAP + CInt((front.strengthModifier / 100) * tempAP)) / 2
                End If

                ' Under stance 3 the budget shrinks by strength band, and stronger fronts shrink
                ' it more. Zone type 1 uses factors from 0.4 to 0.7, and other zone types use 0.6
                ' to 0.9. Example: 22 at strength 4.1 under zone type 1 becomes 22 × 0.5 = 11.
                If ai.VAR_ZONES_TYPE = 1 And front.Stance = 3 Then
                    If front.AverageStrength >= 4.5 Then
                        tempAP = tempAP * 0.4
                    ElseIf front.AverageStrength >= 4 Then
                        tempAP = tempAP * 0.5
                    ElseIf front.AverageStrength >= 3.5 Then
                        tempAP = tempAP * 0.6
                    Else
                        tempAP = tempAP * 0.7
                    End If
                ElseIf front.Stance = 3 Then
                    If front.AverageStrength >= 4.5 Then
                        tempAP = tempAP * 0.6
                    ElseIf front.AverageStrength >= 4 Then
                        tempAP = tempAP * 0.7
                    ElseIf front.AverageStrength >= 3.5 Then
                        tempAP = tempAP * 0.8
                    Else
                        tempAP = tempAP * 0.9
                    End If
                End If

                x = ai.game.Data.UnitObj(r).X
                y = ai.game.Data.UnitObj(r).Y
                GoesMechInf = 0
                ' Runs the prediction from the unit's own hex with tempAP passed in. The results
                ' are read from EditObj.TempValue(0) and TempCameFrom(0) straight after the call,
                ' before the next unit's prediction.
                ai.game.HandyFunctionsObj.MakeMovePrediction3(r, x, y, 0, True, False, False, False, True, tempAP, True, True, False, False, False, False, False, -1, 0, Nothing, 9999, Nothing)

                For x = 0 To Width
                    For y = 0 To Height

                        ' A cost of 999 or more means the hex is unreached. Only reached hexes
                        ' whose predecessor is on the map and inside the window add to an arrival
                        ' layer.
                        Me.EnemyMoveCost(i).Value(x, y) = ai.game.EditObj.TempValue(0).Value(GetRealX(x), Top + y)
                        If ai.game.EditObj.TempValue(0).Value(GetRealX(x), Top + y) < 999 Then
                            If ai.game.EditObj.TempCameFrom(0).Value(GetRealX(x), Top + y).onmap Then
                                xtargetcheck = GetMatrixX(ai.game.EditObj.TempCameFrom(0).Value(GetRealX(x), Top + y).x)
                                ytargetcheck = ai.game.EditObj.TempCameFrom(0).Value(GetRealX(x), Top + y).y - Top
                                If xtargetcheck >= 0 And ytargetcheck >= 0 And xtargetcheck <= Width And ytargetcheck <= Height Then
                                    ' Both hexes are given in map coordinates. HexFacing's result
                                    ' minus one selects the enemyMoveFrom layer, and results at or
                                    ' below 0 add nothing.
                                    GoesMech = ai.game.HandyFunctionsObj.HexFacing(GetRealX(x), Top + y, 0, GetRealX(xtargetcheck), ytargetcheck + Top, 0) - 1
                                    If GoesMech > -1 Then
                                        enemyMoveFrom(GoesMech).Value(x, y) = enemyMoveFrom(GoesMech).Value(x, y) + 1
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next


                ' Under stance 2, each neighbour of the unit that the prediction left unreached is
                ' given cost 75. The arrival is counted on side X2 + 3 wrapped into 1 to 6.
                ' Example: X2 = 5 gives 8 − 6 = 2, which is layer 1.
                If front.Stance = 2 Then
                    For X2 = 1 To 6
                        x = ai.game.Data.UnitObj(r).X
                        y = ai.game.Data.UnitObj(r).Y
                        tn = ai.game.HandyFunctionsObj.HexNeighbour(Me.GetMatrixX(x), y - Me.Top, 0, X2)
                        If tn.onmap Then
                            If tn.x >= 0 And tn.y >= 0 And tn.x <= Width And tn.y <= Height Then
                                If Me.EnemyMoveCost(i).Value(tn.x, tn.y) >= 999 Then
                                    Me.EnemyMoveCost(i).Value(tn.x, tn.y) = 75
                                    GoesMech = X2 + 3
                                    If GoesMech > 6 Then GoesMech = GoesMech - 6
                                    enemyMoveFrom(GoesMech - 1).Value(tn.x, tn.y) = enemyMoveFrom(GoesMech - 1).Value(tn.x, tn.y) + 1
                                End If
                            End If
                        End If
                    Next
                End If

            End If

        Next

        ' For every hex an enemy reaches, this adds the unit's TempUnitPower weighted by 100 minus
        ' the cost, with the weight floored at 10. Example: power 200 at cost 30 adds 200 × 70 /
        ' 100 = 140, and at cost 95 the weight is 10, so it adds 20. Percentify runs once, after
        ' all units are summed.
        BaseEnemyMoveLimit = New AIMatrix(ai, Width, Height, Top, Left)
        If EnemyUnitCounter > -1 Then
            For i = 0 To EnemyUnitCounter


                r = ai.game.HandyFunctionsObj.GetUnitByAIid(EnemyUnitId(i))

                x = ai.game.Data.UnitObj(r).X
                y = ai.game.Data.UnitObj(r).Y

                GoesMech = 1
                If GoesMech = 1 Then
                    For x = 0 To Width
                        For y = 0 To Height
                            If EnemyMoveCost(i).Value(x, y) < 999 Then
                                num = 100 - EnemyMoveCost(i).Value(x, y)
                                If 10 > num Then num = 10

                                BaseEnemyMoveLimit.Value(x, y) = BaseEnemyMoveLimit.Value(x, y) + CInt(ai.game.Data.UnitObj(r).TempUnitPower * num / 100)
                            End If
                        Next
                    Next
                End If
            Next
        End If
        BaseEnemyMoveLimit.Percentify()
    End Sub

    ''' <summary>
    ''' The window covers the whole map. Width and Height are last indices, because every loop runs
    ''' 0 To Width.
    ''' </summary>
    Public Sub SetMatrixDimensionsAir()
        Left = 0
        Top = 0
        Right = map.MapWidth
        Bottom = map.MapHeight
        Width = (Right - Left)
        Height = (Bottom - Top)

    End Sub
    ''' <summary>
    ''' On non-looping maps the window is the bounding box of the front's units, the coordinates of
    ''' a type 6 front, its artillery units, and the frontMatrix cells of this front and its target
    ''' front. The box is then padded by move range, a 2-hex edge and a front-type extra, and
    ''' finally clamped to the map. Looping maps use the gap search in
    ''' SetMatrixDimensionsWithMapLoop instead.
    ''' </summary>
    Public Sub SetMatrixDimensions()
        If map.MapLoop = True Then
            SetMatrixDimensionsWithMapLoop()
        Else
            Dim counter As Integer
            Dim r As Integer, x As Integer, y As Integer
            ' Inverted starting bounds let the first point set both edges. If no point is found,
            ' Left stays greater than Right and triggers the whole-map fallback.
            Left = (map.MapWidth)
            Top = (map.MapHeight)
            Right = 0
            Bottom = 0
            For counter = 0 To front.units.counter 'For each unit (supplied)
                r = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(counter))

                If r > -1 Then
                    If ai.game.Data.UnitObj(r).X > -1 Then
                        x = ai.game.Data.UnitObj(r).X
                        y = ai.game.Data.UnitObj(r).Y
                        If Left > x Then Left = x
                        If Right < x Then Right = x
                        If Top > y Then Top = y
                        If Bottom < y Then Bottom = y
                    End If
                End If
            Next counter

            If front.FrontType = 6 Then
                If front.coordCount > -1 Then
                    For counter = 0 To front.coordCount 'For each unit (supplied)
                        x = front.Coords(counter).x
                        y = front.Coords(counter).y
                        If Left > x Then Left = x
                        If Right < x Then Right = x
                        If Top > y Then Top = y
                        If Bottom < y Then Bottom = y
                    Next counter
                End If
            End If
            ' The fallback to the whole map happens before the artillery and frontMatrix scans, so
            ' those scans can only widen the box further.
            If front.units.counter = -1 Or Left > Right Or Top > Bottom Then
                Left = 0
                Top = 0
                Right = map.MapWidth
                Bottom = map.MapHeight
            End If

            For counter = 0 To front.artUnits.counter 'For each unit (supplied)
                r = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(counter))
                If r > -1 Then
                    If ai.game.Data.UnitObj(r).X > -1 Then
                        x = ai.game.Data.UnitObj(r).X
                        y = ai.game.Data.UnitObj(r).Y
                        If Left > x Then Left = x
                        If Right < x Then Right = x
                        If Top > y Then Top = y
                        If Bottom < y Then Bottom = y
                    End If
                End If
            Next counter


            ' Clamping to the map and swapping reversed edges keep Left ≤ Right and Top ≤ Bottom
            ' before the full-map scan.
            If 0 > Left Then Left = 0
            If 0 > Top Then Top = 0
            If Right > ai.map.MapWidth Then Right = ai.map.MapWidth
            If Bottom > ai.map.MapHeight Then Bottom = ai.map.MapHeight

            If Right < Left Then
                counter = Left
                Left = Right
                Right = counter
            End If

            If Bottom < Top Then
                counter = Top
                Top = Bottom
                Bottom = counter
            End If

            ' This scans every map cell. Cells belonging to this front, or to the target front
            ' when TargetFrontID is positive, widen the box.
            For x = 0 To ai.map.MapWidth
                For y = 0 To ai.map.MapHeight

                    If ai.frontMatrix.Value(x, y) = front.FrontID Then

                        If Left > x Then Left = x
                        If Right < x Then Right = x
                        If Top > y Then Top = y
                        If Bottom < y Then Bottom = y
                    End If

                    If front.TargetFrontID > 0 Then

                        If ai.frontMatrix.Value(x, y) = front.TargetFrontID Then

                            If Left > x Then Left = x
                            If Right < x Then Right = x
                            If Top > y Then Top = y
                            If Bottom < y Then Bottom = y
                        End If
                    End If
                Next
            Next

            ' The padding r is VAR_MOVE_MAXIMUM_RANGE, halved when ProdBonus is 0, with the
            ' Integer result rounding halves to even. Example: a range of 10 with no bonus gives r
            ' = 5. A type 12 front adds CInt(2.5) = 2 more, so each side grows by 5 + 2 + 2 = 9.
            r = ai.VAR_MOVE_MAXIMUM_RANGE
            If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus = 0 Then
                r = r * 0.5
            End If

            Left = Left - r
            Right = Right + r
            Top = Top - r
            Bottom = Bottom + r

            'add a two wide wall around the edge.. mostly used to calc rear stuff at the moment
            Left = Left - 2
            Right = Right + 2
            Top = Top - 2
            Bottom = Bottom + 2

            If front.FrontType = 2 Then ' rear front, add further distance. 
                Left = Left - 1 * r
                Right = Right + 1 * r
                Top = Top - 1 * r
                Bottom = Bottom + 1 * r
            ElseIf front.FrontType = 12 Then

                Left = Left - 1 * CInt(r / 2)
                Right = Right + 1 * CInt(r / 2)
                Top = Top - 1 * CInt(r / 2)
                Bottom = Bottom + 1 * CInt(r / 2)

            End If

            If map.MapLoop = True And (Left <= 0 Or Right > map.MapWidth) Then
                Left = 0
                Top = 0
                Right = map.MapWidth
                Bottom = map.MapHeight
                Width = (Right - Left)
                Height = (Bottom - Top)
            Else

                ' After clamping, an odd Left or Top steps back by one. Example: Left 7 becomes 6,
                ' so window column 0 falls on an even map column. Width and Height are
                ' differences, so they are last indices.
                Left = Math.Max(0, Left)
                Top = Math.Max(0, Top)
                Right = Math.Min(map.MapWidth, Right)
                Bottom = Math.Min(map.MapHeight, Bottom)
                If (Left + 2) Mod 2 > 0 Then Left -= 1
                If (Top + 2) Mod 2 > 0 Then Top -= 1

                Width = (Right - Left)
                Height = (Bottom - Top)
            End If


        End If
    End Sub

    ''' <summary>
    ''' Rows come from a bounding box, as in SetMatrixDimensions. For columns, xempty(x) is set True
    ''' for each column holding a front unit, a front coordinate, an artillery unit or a front cell.
    ''' The longest cyclic run of columns left False is then treated as the part of the map to leave
    ''' out of the window.
    ''' </summary>
    Public Sub SetMatrixDimensionsWithMapLoop()
        Dim i, x, y, supply As Integer
        Dim r As Integer, rx As Integer, ry As Integer
        Dim xempty() As Boolean
        ReDim xempty(map.MapWidth)
        Left = (map.MapWidth)
        Top = (map.MapHeight)
        Right = 0
        Bottom = 0
        For i = 0 To front.units.counter 'For each unit (supplied)
            r = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))

            If r > -1 Then
                If ai.game.Data.UnitObj(r).X > -1 Then
                    rx = ai.game.Data.UnitObj(r).X
                    ry = ai.game.Data.UnitObj(r).Y
                    xempty(rx) = True

                    If Top > ry Then Top = ry
                    If Bottom < ry Then Bottom = ry
                End If
            End If
        Next i

        If front.FrontType = 6 Then
            If front.coordCount > -1 Then
                For i = 0 To front.coordCount 'For each unit (supplied)
                    rx = front.Coords(i).x
                    ry = front.Coords(i).y
                    xempty(rx) = True
                    If Top > ry Then Top = ry
                    If Bottom < ry Then Bottom = ry
                Next i
            End If
        End If

        For i = 0 To front.artUnits.counter 'For each unit (supplied)
            r = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(i))
            If r > -1 Then
                If ai.game.Data.UnitObj(r).X > -1 Then
                    rx = ai.game.Data.UnitObj(r).X
                    ry = ai.game.Data.UnitObj(r).Y
                    xempty(rx) = True
                    If Top > ry Then Top = ry
                    If Bottom < ry Then Bottom = ry
                End If
            End If
        Next i


        ' Only the rows fall back to the whole map here. The columns are settled by the gap search
        ' below.
        If front.units.counter = -1 Or Top > Bottom Then
            Top = 0
            Bottom = map.MapHeight
        End If

        If 0 > Top Then Top = 0
        If Bottom > ai.map.MapHeight Then Bottom = ai.map.MapHeight

        If Bottom < Top Then
            i = Top
            Top = Bottom
            Bottom = i
        End If


        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight

                If ai.frontMatrix.Value(x, y) = front.FrontID Then
                    xempty(x) = True
                    If Top > y Then Top = y
                    If Bottom < y Then Bottom = y
                End If

                If front.TargetFrontID > 0 Then

                    If ai.frontMatrix.Value(x, y) = front.TargetFrontID Then

                        xempty(x) = True
                        If Top > y Then Top = y
                        If Bottom < y Then Bottom = y
                    End If
                End If
            Next
        Next

        ' Rows are padded by the full move range with no halving, and clamped to the map further
        ' down.
        Top -= ai.VAR_MOVE_MAXIMUM_RANGE
        Bottom += ai.VAR_MOVE_MAXIMUM_RANGE

        ' For each marked column i, this counts the consecutive unmarked columns to its right,
        ' wrapping past MapWidth. The longest run and its start are kept in maxsupply and supply,
        ' and ties keep the first one. Example: with MapWidth 9 and marked columns 2 and 4, column
        ' 2 gives a run of 1 and column 4 gives 7 (columns 5 to 9, 0 and 1), so supply = 4 and
        ' maxsupply = 7.
        supply = -1
        Dim maxsupply As Integer = 0
        Dim supplyCounter As Integer
        Dim xcon As Integer
        For i = 0 To map.MapWidth
            If xempty(i) = True Then
                supplyCounter = 0
                For xcon = i + 1 To i + map.MapWidth
                    x = xcon
                    If x > map.MapWidth Then x = x - (map.MapWidth + 1)
                    If xempty(x) = False Then
                        supplyCounter += 1
                        If supplyCounter > maxsupply Then
                            maxsupply = supplyCounter
                            supply = i
                        End If
                    Else
                        Exit For
                    End If
                Next
            End If
        Next

        ' The window begins just past the gap and spans the other MapWidth − maxsupply columns,
        ' padded by range on both sides. Continuing the example with range 2: Left = 12 − 10 = 2,
        ' Right = 4, and the padded window is 0 to 6. With range 3, Left becomes −1, so both edges
        ' shift by 10, giving 9 to 17. GetRealX wraps columns 10 to 17 back onto 0 to 7.
        If maxsupply > ai.VAR_MOVE_MAXIMUM_RANGE * 2 And supply > -1 Then
            Left = supply + maxsupply + 1
            If Left > map.MapWidth Then
                Left = Left - (map.MapWidth + 1)
            End If
            Right = Left + (map.MapWidth - maxsupply)
            Left -= ai.VAR_MOVE_MAXIMUM_RANGE
            If Left < 0 Then
                Left = map.MapWidth + Left + 1
                Right = map.MapWidth + Right + 1
            End If
            Right = Right + ai.VAR_MOVE_MAXIMUM_RANGE
        Else
            Left = 0
            Right = map.MapWidth
        End If


        ' Left is not clamped here because it is already a valid column, and Right may
        ' deliberately exceed MapWidth on wrapped windows.
        Top = Math.Max(0, Top)
        Bottom = Math.Min(map.MapHeight, Bottom)
        If (Left + 2) Mod 2 > 0 Then Left -= 1
        If (Top + 2) Mod 2 > 0 Then Top -= 1


        Width = (Right - Left)
        Height = (Bottom - Top)

    End Sub

    ''' <summary>
    ''' Converts a window column to a map column. On looping maps it subtracts MapWidth + 1 up to
    ''' twice. Example: with MapWidth 9 and Left 9, index 8 gives 17, which wraps to 7.
    ''' </summary>
    Public Function GetRealX(tx As Integer) As Integer
        If map.MapLoop = False Then
            tx = tx + Left
        ElseIf map.MapLoop = True Then

            tx = tx + Left
            If tx > map.MapWidth Then
                tx = tx - (map.MapWidth + 1)
                If tx > map.MapWidth Then
                    tx = tx - (map.MapWidth + 1)
                End If
            End If
        End If

        Return tx
    End Function

    ''' <summary>
    ''' This is the inverse of GetRealX. On looping maps a column left of Left is treated as
    ''' wrapped. Example: with Left 9, map column 7 becomes 17 − 9 = 8. On non-looping maps the
    ''' result can fall outside 0 to Width, and callers such as SetEnemyMoveCost range-check it.
    ''' </summary>
    Public Function GetMatrixX(tx As Integer) As Integer

        If map.MapLoop = False Then
            tx = tx - Left
        ElseIf map.MapLoop = True Then
            If tx < Left Then
                tx = tx + map.MapWidth + 1
            End If
            tx = tx - Left
        End If

        Return tx
    End Function

    ''' <summary>
    ''' The base score is TroopsReach plus 1.5 × Advance, and Advance is added once more under
    ''' stance 3. Multipliers then follow for HQs and low supply use in the hex, unguarded VP hexes
    ''' and the number of friendly-usable neighbours.
    ''' </summary>
    Public Function HexAttackOpportunity(x As Integer, y As Integer) As Integer
        Dim total As Integer
        Dim hqinhex As Integer
        Dim unitcount As Integer
        Dim unitSupply As Integer
        Dim moveCounter, moveUnr, moveCounter2 As Integer
        Dim nhex As Coordinate

        total = total + TroopsReach.Value(x, y)
        total = total + CInt(1.5 * Advance.Value(x, y))

        If front.Stance = 3 Then
            total = total + Advance.Value(x, y)
        End If

        ' UnitCounter is the last index, so an empty hex (-1) runs no iterations and leaves
        ' unitcount at 0.
        For moveCounter = 0 To ai.game.Data.MapObj(0).HexObj(GetRealX(x), Top + y).UnitCounter
            moveUnr = ai.game.Data.MapObj(0).HexObj(GetRealX(x), Top + y).UnitList(moveCounter)
            unitcount = unitcount + 1
            unitSupply += ai.game.Data.UnitObj(moveUnr).SupplyConsume
            If ai.game.Data.UnitObj(moveUnr).IsHQ = True Then
                hqinhex = hqinhex + 1
            End If
        Next

        ' Front type 12 skips both the HQ and the supply multipliers. Each HQ adds 100, and the
        ' total is then multiplied by the HQ count plus 1. Example: 40 with one HQ becomes 140 × 2
        ' = 280.
        If front.FrontType <> 12 Then

            If hqinhex > 0 Then
                total = total + (100 * hqinhex)
                total = total * (hqinhex + 1)
            End If

            If unitcount > 0 Then
                ' These bands use the average SupplyConsume of the hex's units. Up to 10 gives (t
                ' + 50) × 20, up to 33 gives (t + 30) × 10, and up to 66 gives (t + 20) × 3.
                ' Values from 67 to 75 leave the total unchanged. Above 75 the total only changes
                ' when enemySupply exceeds VAR_SUPPLY_25PERCENT_RANGE. Example: 280 at an average
                ' of 20 becomes 310 × 10 = 3100.
                unitSupply = unitSupply / unitcount
                If unitSupply <= 10 Then
                    total = total + 50
                    total = total * 20
                ElseIf unitSupply <= 33 Then
                    total = total + 30
                    total = total * 10
                ElseIf unitSupply <= 66 Then
                    total = total + 20
                    total = total * 3

                ElseIf unitSupply > 75 And enemySupply.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE And ai.VAR_HAMMER_OUT_POCKETS = True Then
                    total = total + 10
                    total = total * 2
                ElseIf unitSupply > 75 And enemySupply.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE And ai.VAR_HAMMER_OUT_POCKETS = False Then
                    total = total / 6
                End If
            End If


        End If

        ' A hex with zero troopsstrength that carries map VP or AIVP for the current regime has
        ' its score tripled.
        If troopsstrength.Value(x, y) = 0 AndAlso (ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP > 0 Or ai.game.Data.RegimeObj(ai.game.Data.Turn).AIVP(0).Value(GetRealX(x), y + Top) > 0) Then
            total = total * 3
        End If

        ' A neighbour is counted once if its Owner value is 1, or if it is empty and at least one
        ' front unit can reach it with a MoveCostMove cost below 999. The count is floored at 1
        ' and only applied when troopsstrength is positive, as a square root: 4 neighbours
        ' multiply the score by 2.
        unitcount = 0
        For moveCounter = 0 To 5
            nhex = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, moveCounter + 1)
            If nhex.onmap = True And nhex.x <= Width And nhex.y <= Height Then
                If Owner.Value(nhex.x, nhex.y) = 1 Then 'hmm.. equal across borders ok?
                    unitcount = unitcount + 1
                Else
                    If ai.game.Data.MapObj(0).HexObj(GetRealX(nhex.x), nhex.y + Top).UnitCounter = -1 Then
                        For moveCounter2 = 0 To front.units.counter
                            If MoveCostMove(moveCounter2).Value(nhex.x, nhex.y) < 999 Then
                                unitcount = unitcount + 1
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        Next

        If unitcount = 0 Then unitcount = 1

        If troopsstrength.Value(x, y) > 0 Then
            total = total * Math.Sqrt(unitcount)
        End If

        Return total
    End Function

    ''' <summary>
    ''' Checks each of the six sides whose neighbour has a different owner value from this hex, and
    ''' keeps the river type with the highest TempDefenseBonus. Because the best bonus starts at 0
    ''' and a strict comparison is used, the function returns -1 when no river has a positive bonus.
    ''' On equal bonuses the earliest side wins.
    ''' </summary>
    Public Function GetBestRiver(x As Integer, y As Integer, owner As AIMatrix) As Integer
        Dim moveCounter, riverType As Integer
        Dim tn As Coordinate

        Dim bestForUnit As Integer = 0
        Dim bestRiver As Integer = -1


        For moveCounter = 0 To 5
            tn = ai.TempHexNeighbour(x, y, moveCounter)
            If tn.onmap = True And tn.x <= owner.Width And tn.y <= owner.Height Then
                If owner.Value(tn.x, tn.y) <> owner.Value(x, y) Then
                    If map.HexObj(GetRealX(x), y + owner.Top).RiverType(moveCounter) > -1 Then
                        riverType = ai.game.Data.RiverTypeObj(map.HexObj(GetRealX(x), y + owner.Top).RiverType(moveCounter)).TempDefenseBonus
                        If riverType > bestForUnit Then
                            bestForUnit = riverType
                            bestRiver = map.HexObj(GetRealX(x), y + owner.Top).RiverType(moveCounter)
                        End If
                    End If
                End If
            End If
        Next

        Return bestRiver
    End Function

    ''' <summary>
    ''' Only the part of each bottleneck value above its threshold counts: 5 for the two broad
    ''' matrices and 10 for the own-front-only ones. Example: values 12, 8, 9 and 15 give 7 + 0 + 4
    ''' + 5 = 16.
    ''' </summary>
    Public Function HexAttackImportance(x As Integer, y As Integer) As Integer
        Dim total, totalA, totalB, totalC, totalD, totalE As Integer

        total = FriendlyBottleneckIdeal.Value(x, y) - 5
        If total <= 0 Then
            total = 0
        End If
        totalA = FriendlyBottleneckIdealOwnFrontOnly.Value(x, y) - 10
        If totalA > 0 Then
            total = total + totalA
        End If
        totalB = EnemyBottleneck.Value(x, y) - 5
        If totalB > 0 Then
            total = total + totalB
        End If
        totalC = EnemyBottleneckOwnFrontOnly.Value(x, y) - 10
        If totalC > 0 Then
            total = total + totalC
        End If


        ' A hex beyond enemy supply range that has troops adds 300 times its share of the front's
        ' enemy power. Example: allTroops 50 against enemyPower 200 adds 75. The enemyPower > 0
        ' check keeps the division defined.
        If enemySupply.Value(x, y) > ai.VAR_SUPPLY_MAXIMUM_RANGE And allTroops.Value(x, y) > 0 And front.enemyPower > 0 Then

            totalE = (300 * (allTroops.Value(x, y) / front.enemyPower))
            total = total + totalE
        End If
        ' The VP value is multiplied by the custom theater modifier when custom calls exist, and
        ' the result is then halved.
        totalD = vpMatrix.Value(x, y)

        If ai.CustomCalls.HasCustumCalls = True Then totalD = totalD * ai.CustomCalls.CustomRuleTheaterModifiers_VpModifier(x, y)

        totalD = totalD / 2

        total = total + totalD

        ' Only hexes in this front's FrontAreaForAttack under stance 3 get an advance bonus. Mode
        ' 2 adds 1.5 × Advance plus a tiered origAdvance bonus, so Advance 60 with origAdvance 72
        ' adds 90 + 150. Mode 1 adds half of Advance.
        If front.Stance = 3 Then
            If FrontAreaForAttack.Value(x, y) = front.FrontID Then
                If ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 2 Then
                    total = total + CInt(Advance.Value(x, y) * 1.5)

                    If origAdvance.Value(x, y) >= 100 Then
                        total = total + 300
                    ElseIf origAdvance.Value(x, y) >= 85 Then
                        total = total + 200
                    ElseIf origAdvance.Value(x, y) >= 70 Then
                        total = total + 150
                    ElseIf origAdvance.Value(x, y) >= 55 Then
                        total = total + 100
                    ElseIf origAdvance.Value(x, y) >= 40 Then
                        total = total + 65
                    ElseIf origAdvance.Value(x, y) >= 25 Then
                        total = total + 25
                    End If
                ElseIf ai.VAR_OFFENSIVE_ZONE_IS_ALL_OUT_MODE = 1 Then
                    total = total + CInt(Advance.Value(x, y) * 0.5)
                End If

            End If
        End If

        Return total
    End Function

    ''' <summary>
    ''' Returns the share of the unit's subformation quantity whose type has a positive
    ''' AIRoleScore(10). Example: 30 out of 120 gives 0.25. SFCount is a last index.
    ''' </summary>
    Public Function UnitOffensiveModifier(unr As Integer) As Single
        Dim counter, SFr, SFtype, offensunits, allunits As Integer
        Dim retVal As Single

        For counter = 0 To ai.game.Data.UnitObj(unr).SFCount
            SFr = ai.game.Data.UnitObj(unr).SFList(counter)
            SFtype = ai.game.Data.SFObj(SFr).Type
            If ai.game.Data.SFTypeObj(SFtype).AIRoleScore(10) > 0 Then 'unit type automatically makes it an offensive role
                allunits = allunits + ai.game.Data.SFObj(SFr).Qty
                offensunits = offensunits + ai.game.Data.SFObj(SFr).Qty
            Else
                allunits = allunits + ai.game.Data.SFObj(SFr).Qty
            End If
        Next

        retVal = offensunits / allunits

        Return retVal
    End Function

    ''' <summary>
    ''' UL.unr holds unit numbers directly, so no AI-id lookup is needed before comparing
    ''' Historical.
    ''' </summary>
    Public Function CountUnitsWithSameHistoricalPresent(his As Integer, UL As UnitList) As Integer
        Dim counter, unr, total As Integer

        total = 0

        For counter = 0 To UL.counter
            unr = UL.unr(counter)
            If ai.game.Data.UnitObj(unr).Historical = his Then
                total = total + 1
            End If
        Next

        Return total
    End Function
    ''' <summary>
    ''' Each other front unit sharing forunr's Historical adds 2 within distance 1 of (forx, fory),
    ''' or 1 at distance 2. The sum is halved, and the Integer return rounds halves to even: a sum
    ''' of 3 gives 2, and a sum of 5 gives 2.
    ''' </summary>
    Public Function CountUnitsWithSameHistoricalNearHex(forunr As Integer, forx As Integer, fory As Integer) As Integer
        Dim counter, unr, total, dist As Integer
        total = 0
        For counter = 0 To front.units.counter
            unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(counter))
            If unr > -1 And unr <> forunr Then
                If ai.game.Data.UnitObj(unr).Historical = ai.game.Data.UnitObj(forunr).Historical Then
                    dist = ai.game.HandyFunctionsObj.Distance(ai.game.Data.UnitObj(unr).X, ai.game.Data.UnitObj(unr).Y, 0, forx, fory, 0, 9999)
                    If dist <= 1 Then
                        total = total + 2
                    ElseIf dist <= 2 Then
                        total = total + 1
                    End If
                End If
            End If
        Next
        Return total / 2
    End Function
End Class
