' Builds the AI's per-hex planning matrices and area scores for the regime whose turn it is, and
' places and removes temporary virtual copies of units. The area helpers total neighbours or
' victory points across an area's supply borders. The matrix builders run
' game.HandyFunctionsObj.MakeMovePrediction2 and then read its results from the shared
' game.EditObj.TempValue(0) and TempCameFrom(0) grids, so each read must follow its own prediction
' call before the next call overwrites those grids. MakeAdvanceAxisMatrix chains the operational
' group HQ's fallback, defend, attack and followup areas into hex paths, then spreads weights
' around them. AddVirtualUnits creates virtual units that removevirtualUnits later deletes by
' their IsVirtual flag.
Partial Public Class NewAIClass


    ''' <summary>
    ''' Sums AreaFuzzyVP over supply-border neighbours that share a real border (AreaBorder &gt; 0)
    ''' with area nr and are hostile to its owner. Owners are compared as raw AreaOwner values, not
    ''' through GetRegime.
    ''' </summary>
    Public Function GetAreaEnemyNeighbourCountFuzzyVP(nr As Integer) As Integer
        Dim j, iloc As Integer
        Dim value As Integer = 0
        ' The upper bound is inclusive, so AreaSupplyBorderCount holds the last valid index, not a
        ' count; a value of -1 skips the loop and returns 0.
        For j = 0 To AreaSupplyBorderCount(nr)
            If AreaBorder(nr, AreaSupplyBorder(nr, j)) > 0 Then
                iloc = AreaSupplyBorder(nr, j)
                If game.HandyFunctionsObj.IsHostileNotSelf2(AreaOwner(nr), AreaOwner(iloc)) Then
                    value += AreaFuzzyVP(iloc)
                End If
            End If
        Next
        Return value
    End Function

    ''' <summary>
    ''' Counts bordering supply neighbours whose owner, mapped through GetRegime, is exactly the
    ''' regime whose turn it is. Allies are not counted here.
    ''' </summary>
    Public Function GetAreaFriendlyNeighbourCount(nr As Integer) As Integer
        Dim i, j As Integer
        Dim Anew As Integer = 0
        For j = 0 To AreaSupplyBorderCount(nr)
            If AreaBorder(nr, AreaSupplyBorder(nr, j)) > 0 And GetGameDataTurn() = GetRegime(AreaOwner(AreaSupplyBorder(nr, j))) Then
                Anew += 1
            End If
        Next
        Return Anew
    End Function

    ''' <summary>
    ''' Same as GetAreaFriendlyNeighbourCount, but a neighbour also counts when its regime is allied
    ''' with the current turn's regime, as IsAlliedOrSelf decides.
    ''' </summary>
    Public Function GetAreaFriendlyNeighbourCount2(nr As Integer) As Integer
        Dim j As Integer
        Dim Anew As Integer = 0
        For j = 0 To AreaSupplyBorderCount(nr)
            If AreaBorder(nr, AreaSupplyBorder(nr, j)) > 0 And game.HandyFunctionsObj.IsAlliedOrSelf(GetGameDataTurn(), GetRegime(AreaOwner(AreaSupplyBorder(nr, j))), False) Then
                Anew += 1
            End If
        Next
        Return Anew
    End Function

    ''' <summary>
    ''' Uses the same exact-regime test as GetAreaFriendlyNeighbourCount but adds up each matching
    ''' neighbour's AreaFuzzyVP instead of counting it.
    ''' </summary>
    Public Function GetAreaFriendlyNeighbourFuzzyVPCount(nr As Integer) As Integer
        Dim j, i As Integer
        Dim Anew As Integer = 0
        For j = 0 To AreaSupplyBorderCount(nr)
            If AreaBorder(nr, AreaSupplyBorder(nr, j)) > 0 And GetGameDataTurn() = GetRegime(AreaOwner(AreaSupplyBorder(nr, j))) Then
                Anew += AreaFuzzyVP(AreaSupplyBorder(nr, j))
            End If
        Next
        Return Anew
    End Function

    ''' <summary>
    ''' True only when the hex at the area's centre belongs to the same regime as regnr after both
    ''' go through GetRegime, holds a location, and that location's type has MaxProd above zero.
    ''' </summary>
    Public Function IsAreaSupplySource(i As Integer, regnr As Integer) As Boolean
        Dim mloc As Integer = game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Location
        If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).Regime) = GetRegime(regnr) AndAlso mloc > -1 Then
            ' The LocObj lookup happens only after the AndAlso test above has confirmed mloc > -1.
            If game.Data.LocTypeObj(game.Data.LocObj(mloc).Type).MaxProd > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Scores how hex ownership changes between the current map and TempCounterOwner at up to four
    ''' slot-defined hexes. It returns a value from -8000 to 8000 in steps of 2000.
    ''' </summary>
    Public Function GetScoreForReconquestOfImportance() As Integer
        Dim value, i, j As Integer
        Dim oldregnr, newregnr As Integer
        value = 0
        If game.Data.RuleVar(335) > 0 Then
            For i = 0 To 3
                ' From the base index in rule variable 335, each group i holds four RegimeSlot
                ' entries: +0 is x, +1 is y, and +3 must be positive for the group to count. For
                ' example, with a base of 10, group 1 reads slots 14 and 15 for x and y and checks
                ' slot 17.
                If game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 3 + i * 4) > 0 Then
                    oldregnr = game.Data.MapObj(0).HexObj(game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 0 + i * 4), game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 1 + i * 4)).Regime
                    ' Each group compares the hex's current Regime (old) with TempCounterOwner
                    ' (new). Going from non-allied to allied/self adds 2000, and the reverse
                    ' subtracts 2000, so one regained hex and one lost hex net to 0.
                    newregnr = TempCounterOwner(game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 0 + i * 4), game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 1 + i * 4))
                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(oldregnr), GetGameDataTurn, False) = False AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(newregnr), GetGameDataTurn, False) = True Then
                        value += 2000
                    End If
                    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(oldregnr), GetGameDataTurn, False) = True AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(newregnr), GetGameDataTurn, False) = False Then
                        value -= 2000
                    End If
                End If
            Next i
        End If
        Return value
    End Function

    ''' <summary>
    ''' Fills SupplyCounterMatrix with, for each hex, the smallest TempValue(0) produced by any
    ''' active slot group. The groups use the same layout as GetScoreForReconquestOfImportance.
    ''' </summary>
    Public Sub MakeSupplyCounterOwnerMatrix()
        Dim x, y, h, i, j, regnr, loc As Integer
        Dim CounterMatrix(,) As Integer
        Dim icoord As Coordinate
        CounterMatrix = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        SupplyCounterMatrix = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' 9999 is the start value for the minimum. It remains on hexes that no prediction
                ' beat, and on every hex when rule variable 335 is not positive or no group is
                ' active.
                SupplyCounterMatrix(x, y) = 9999
                CounterMatrix(x, y) = 0
            Next
        Next
        If game.Data.RuleVar(335) > 0 Then
            For i = 0 To 3
                If game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 3 + i * 4) > 0 Then
                    ' This call overwrites game.EditObj.TempValue(0), so the minimum merge below
                    ' must run before the next group's prediction.
                    game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 0 + i * 4), game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 1 + i * 4), 0, True, True, False, True, False, False, False, False, False, False, False, 0, True, False, True, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
                    For x = 0 To game.Data.MapObj(0).MapWidth
                        For y = 0 To game.Data.MapObj(0).MapHeight
                            ' Keeping the smaller value means a hex ends with its best value from
                            ' any of the sources.
                            If SupplyCounterMatrix(x, y) > game.EditObj.TempValue(0).Value(x, y) Then
                                SupplyCounterMatrix(x, y) = game.EditObj.TempValue(0).Value(x, y)
                            End If
                        Next
                    Next
                End If
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Identical to MakeSupplyCounterOwnerMatrix except for the boolean just before the first -1 in
    ''' the MakeMovePrediction2 call, which is True here. The result goes into
    ''' SupplyTempOwnerMatrix.
    ''' </summary>
    Public Sub MakeSupplyTempOwnerMatrix()
        Dim x, y, h, i, j, regnr, loc As Integer
        Dim CounterMatrix(,) As Integer
        Dim icoord As Coordinate
        CounterMatrix = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        SupplyTempOwnerMatrix = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                SupplyTempOwnerMatrix(x, y) = 9999
                CounterMatrix(x, y) = 0
            Next
        Next
        If game.Data.RuleVar(335) > 0 Then
            For i = 0 To 3
                If game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 3 + i * 4) > 0 Then
                    game.HandyFunctionsObj.MakeMovePrediction2(GetGameDataTurn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 0 + i * 4), game.Data.RegimeObj(GetGameDataTurn).RegimeSlot(game.Data.RuleVar(335) + 1 + i * 4), 0, True, True, False, True, False, False, False, False, False, False, False, 0, True, False, True, True, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
                    For x = 0 To game.Data.MapObj(0).MapWidth
                        For y = 0 To game.Data.MapObj(0).MapHeight
                            If SupplyTempOwnerMatrix(x, y) > game.EditObj.TempValue(0).Value(x, y) Then
                                SupplyTempOwnerMatrix(x, y) = game.EditObj.TempValue(0).Value(x, y)
                            End If
                        Next
                    Next
                End If
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Picks one representative hex for a defined area. Every hex whose AreaCode in the area's slot
    ''' equals the area's Code is scored and added to a SimpleList, and the entry that Sort puts
    ''' first is returned.
    ''' </summary>
    Public Function GetDefindedAreaCapitol(areanr As Integer) As Coordinate
        Dim i, j, h, tvp As Integer
        Dim t1 As Coordinate
        Dim valuelist As SimpleList
        valuelist = New SimpleList
        For j = 0 To game.Data.MapObj(0).MapWidth
            For h = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.AreaObj(areanr).Code = game.Data.MapObj(0).HexObj(j, h).AreaCode(game.Data.AreaObj(areanr).Slot) Then
                    tvp = 0
                    i += 1
                    ' A hex with a location and VP 2 scores 10 + 2*10 = 30. A hex with VP but no
                    ' location scores only VP*10, and a plain hex scores 0.
                    If game.Data.MapObj(0).HexObj(j, h).Location > -1 Then tvp = 10
                    If game.Data.MapObj(0).HexObj(j, h).VP > 0 Then
                        tvp += game.Data.MapObj(0).HexObj(j, h).VP * 10
                    End If
                    ' Data1 and Data2 carry the hex coordinates so that the winner's position can
                    ' be read back after sorting. i only serves as a running id, starting at 1.
                    valuelist.Add(i, tvp, j, h, 0, 0, 0, True, False)
                End If
            Next h
        Next j
        valuelist.Sort()
        t1.onmap = False
        ' When no hex matches the area, the list stays empty and the returned coordinate has onmap
        ' False, with x and y left at their defaults.
        If valuelist.Counter > -1 Then
            t1.onmap = True
            t1.x = valuelist.Data1(0)
            t1.y = valuelist.Data2(0)
        End If
        Return t1
    End Function
    ''' <summary>
    ''' Builds two matrices for the operational group's HQ. AdvanceAxisMatrix marks hex paths
    ''' between its fallback, defend, attack and followup area centres and then grows short distance
    ''' rings from the supplied part. FullAdvanceMatrix weights a path with values that rise toward
    ''' the final target and then spreads decaying copies of those values to the surrounding hexes.
    ''' </summary>
    Public Sub MakeAdvanceAxisMatrix()
        Dim x, y, i, j, g, CurrentMinimumCount, tcounter As Integer
        Dim c2, c3 As Coordinate
        Dim icoord1 As Coordinate
        Dim h As Integer
        Dim tc1 As Coordinate
        Dim tempCounter(,) As Integer
        AdvanceAxisMatrix = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        FullAdvanceMatrix = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}

        ptemp = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        ptemp2 = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}

        c2.x = -1
        c3.x = -1

        h = GetGroupHQ(OpGroup)
        Dim dummycoord, dcoord As Coordinate
        dummycoord.onmap = False
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' The reset runs before the range checks below, so an early exit still leaves the
                ' axis empty (-1) and the weights at 0, rather than stale data.
                AdvanceAxisMatrix(x, y) = -1
                FullAdvanceMatrix(x, y) = 0
                ptemp(x, y) = 0
                ptemp2(x, y) = 0
            Next
        Next
        'FALLBACK axis is defined as the hex path from Fallback to DEFEND area
        If game.Data.UnitObj(h).AIDefend > AreaCount Then
            ' Any of the four AI area indices beyond AreaCount ends the routine here. An index of
            ' -1 only disables the legs that need it.
            Exit Sub
        End If
        If game.Data.UnitObj(h).AIFallback > AreaCount Then
            Exit Sub
        End If
        If game.Data.UnitObj(h).AIAttack > AreaCount Then
            Exit Sub
        End If
        If game.Data.UnitObj(h).AIFollowup > AreaCount Then
            Exit Sub
        End If
        ' Each leg runs a prediction from its start centre c2 and then follows TempCameFrom back
        ' from the end centre c3, marking each hex with 0. The walk stops on reaching c2 or an
        ' off-map predecessor.
        If game.Data.UnitObj(h).AIFallback > -1 And game.Data.UnitObj(h).AIDefend > -1 Then
            c2 = AreaCenter(game.Data.UnitObj(h).AIFallback)
            c3 = AreaCenter(game.Data.UnitObj(h).AIDefend)
            If c2.onmap And c3.onmap Then
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), c2.x, c2.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, False, False, False, -1, c3.x, c3.y, 0, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
                dcoord = c3
                dummycoord = c3
                ' The end hex is marked but the walk stops before the start hex. The start hex of
                ' one leg is the end of the previous leg, so chained legs still join up.
                AdvanceAxisMatrix(dcoord.x, dcoord.y) = 0
                dcoord = game.EditObj.TempCameFrom(0).Value(dcoord.x, dcoord.y)
                Do Until dcoord.onmap = False Or (dcoord.x = c2.x And dcoord.y = c2.y)
                    AdvanceAxisMatrix(dcoord.x, dcoord.y) = 0
                    dcoord = game.EditObj.TempCameFrom(0).Value(dcoord.x, dcoord.y)
                Loop
            End If
        End If
        If game.Data.UnitObj(h).AIDefend > -1 And game.Data.UnitObj(h).AIAttack > -1 Then
            c2 = AreaCenter(game.Data.UnitObj(h).AIDefend)
            c3 = AreaCenter(game.Data.UnitObj(h).AIAttack)
            If c2.onmap And c3.onmap Then
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), c2.x, c2.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, False, False, False, -1, c3.x, c3.y, 0, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
                dcoord = c3
                dummycoord = c3
                AdvanceAxisMatrix(dcoord.x, dcoord.y) = 0
                dcoord = game.EditObj.TempCameFrom(0).Value(dcoord.x, dcoord.y)
                Do Until dcoord.onmap = False Or (dcoord.x = c2.x And dcoord.y = c2.y)
                    AdvanceAxisMatrix(dcoord.x, dcoord.y) = 0
                    dcoord = game.EditObj.TempCameFrom(0).Value(dcoord.x, dcoord.y)
                Loop
            End If
        End If
        If game.Data.UnitObj(h).AIAttack > -1 And game.Data.UnitObj(h).AIFollowup > -1 Then
            ' The attack-to-followup leg is added only when the attack area's centre hex has an
            ' owning regime (Regime other than -1).
            If game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(h).AIAttack).x, AreaCenter(game.Data.UnitObj(h).AIAttack).y).Regime <> -1 Then
                c2 = AreaCenter(game.Data.UnitObj(h).AIAttack)
                c3 = AreaCenter(game.Data.UnitObj(h).AIFollowup)
                If c2.onmap And c3.onmap Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), c2.x, c2.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, False, False, False, -1, c3.x, c3.y, 0, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
                    dcoord = c3
                    dummycoord = c3
                    AdvanceAxisMatrix(dcoord.x, dcoord.y) = 0
                    dcoord = game.EditObj.TempCameFrom(0).Value(dcoord.x, dcoord.y)
                    Do Until dcoord.onmap = False Or (dcoord.x = c2.x And dcoord.y = c2.y)
                        AdvanceAxisMatrix(dcoord.x, dcoord.y) = 0
                        dcoord = game.EditObj.TempCameFrom(0).Value(dcoord.x, dcoord.y)
                    Loop
                End If
            End If
        End If

        ' c2 and c3 still hold the last leg's pair. Their x stays -1 only when no leg's area
        ' condition assigned them.
        If c2.x > -1 And c3.x > -1 Then
            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), c3.x, c3.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, c2.x, c2.y, 0, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
            dcoord = c2
            ' This first pass runs the prediction from c3 to c2, marks the path with 0 and counts
            ' its hexes in tcounter. c3 itself is not counted.
            FullAdvanceMatrix(dcoord.x, dcoord.y) = 0
            tcounter += 1
            dcoord = game.EditObj.TempCameFrom(0).Value(dcoord.x, dcoord.y)
            Do Until dcoord.onmap = False Or (dcoord.x = c3.x And dcoord.y = c3.y)
                FullAdvanceMatrix(dcoord.x, dcoord.y) = 0
                tcounter += 1
                dcoord = game.EditObj.TempCameFrom(0).Value(dcoord.x, dcoord.y)
            Loop

            If game.Data.UnitObj(h).AIAttack > -1 And game.Data.UnitObj(h).AIFollowup > -1 Then
                If game.Data.MapObj(0).HexObj(AreaCenter(game.Data.UnitObj(h).AIAttack).x, AreaCenter(game.Data.UnitObj(h).AIAttack).y).Regime <> -1 Then
                    dcoord.x = -1
                    ' The extra leg starts from the defend area's centre. When there is no defend
                    ' area, it starts from the centre of the area in CorpsLoc, and when neither
                    ' exists it is skipped because dcoord.x stays -1.
                    If game.Data.UnitObj(h).AIDefend > -1 Then dcoord = AreaCenter(game.Data.UnitObj(h).AIDefend) Else If CorpsLoc(OpGroup) > -1 Then dcoord = AreaCenter(CorpsLoc(OpGroup))
                    If dcoord.x > -1 Then
                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), c2.x, c2.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, dcoord.x, dcoord.y, 0, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
                        FullAdvanceMatrix(dcoord.x, dcoord.y) = 0
                        tcounter += 1
                        dcoord = game.EditObj.TempCameFrom(0).Value(dcoord.x, dcoord.y)
                        Do Until dcoord.onmap = False Or (dcoord.x = c2.x And dcoord.y = c2.y)
                            FullAdvanceMatrix(dcoord.x, dcoord.y) = 0
                            tcounter += 1
                            dcoord = game.EditObj.TempCameFrom(0).Value(dcoord.x, dcoord.y)
                        Loop
                    End If
                End If
            End If
        End If

        If c2.x > -1 And c3.x > -1 Then
            ' The counted length plus 3 becomes the top weight. For example, 6 counted hexes give
            ' c3 a weight of 9, the next hex back 8, and so on toward c2. The extra leg then
            ' continues downward from whatever value is left.
            tcounter += 3
            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), c2.x, c2.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, c3.x, c3.y, 0, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
            dcoord = c3
            FullAdvanceMatrix(dcoord.x, dcoord.y) = tcounter
            tcounter -= 1
            dcoord = game.EditObj.TempCameFrom(0).Value(dcoord.x, dcoord.y)
            Do Until dcoord.onmap = False Or (dcoord.x = c2.x And dcoord.y = c2.y)
                FullAdvanceMatrix(dcoord.x, dcoord.y) = tcounter
                tcounter -= 1
                dcoord = game.EditObj.TempCameFrom(0).Value(dcoord.x, dcoord.y)
            Loop

            If game.Data.UnitObj(h).AIAttack > -1 And game.Data.UnitObj(h).AIFollowup > -1 Then
                dcoord.x = -1
                If game.Data.UnitObj(h).AIDefend > -1 Then dcoord = AreaCenter(game.Data.UnitObj(h).AIDefend) Else If CorpsLoc(OpGroup) > -1 Then dcoord = AreaCenter(CorpsLoc(OpGroup))
                If dcoord.x > -1 Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), dcoord.x, dcoord.y, 0, True, False, False, True, True, True, False, False, False, False, False, 0, False, True, False, False, -1, c2.x, c2.y, 0, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0)
                    ' dummycoord keeps the leg's start hex because dcoord is reused as the walking
                    ' pointer, and the loop stops when the walk reaches that start.
                    dummycoord = dcoord
                    dcoord = c2
                    FullAdvanceMatrix(dcoord.x, dcoord.y) = tcounter
                    tcounter -= 1
                    dcoord = game.EditObj.TempCameFrom(0).Value(dcoord.x, dcoord.y)
                    Do Until dcoord.onmap = False Or (dummycoord.x = dcoord.x And dummycoord.y = dcoord.y)
                        FullAdvanceMatrix(dcoord.x, dcoord.y) = tcounter
                        tcounter -= 1
                        dcoord = game.EditObj.TempCameFrom(0).Value(dcoord.x, dcoord.y)
                    Loop
                End If
            End If

        End If
        ' OK CONSOLIDATE (propagate)


        g = 1
        Dim tempowner(,) As Integer
        tempowner = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        ' Repeats full sweeps until nothing changes. Each positive, unprocessed hex offers 75% of
        ' its weight to neighbours whose weight is still 0 or less. For example, 8 gives 6, then 4
        ' (4.5 rounds to even), then 3.
        Do Until g = 0
            g = 0
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If tempowner(x, y) = 0 AndAlso FullAdvanceMatrix(x, y) > 0 Then
                        For j = 1 To 6
                            c2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, j)
                            If c2.onmap AndAlso tempowner(c2.x, c2.y) = 0 AndAlso FullAdvanceMatrix(c2.x, c2.y) <= 0 Then
                                ' A neighbour is written only while its value is still 0 or less.
                                ' The first positive hex to reach it in scan order sets its
                                ' weight, not the largest one.
                                If CInt(FullAdvanceMatrix(x, y) * 0.75) > FullAdvanceMatrix(c2.x, c2.y) Then
                                    FullAdvanceMatrix(c2.x, c2.y) = FullAdvanceMatrix(x, y) * 0.75
                                    g = 1
                                End If
                            End If
                        Next j
                        ' Marking the hex as processed means it spreads its weight only once,
                        ' which lets the outer loop finish once no new hexes receive weight.
                        tempowner(x, y) = 1
                    End If
                Next
            Next
        Loop




        'CONSOLIDATION END
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ptemp(x, y) = 0
                If AdvanceAxisMatrix(x, y) > -1 Then
                    ' Axis hexes whose SupplyMatrixReal is below rule variable 53 become ring 1.
                    ' The others leave the axis but stay in ptemp2, so the rings below can reach
                    ' them again.
                    If SupplyMatrixReal(x, y) < game.Data.RuleVar(53) Then
                        ptemp(x, y) = 1
                        ptemp2(x, y) = 1
                    Else
                        AdvanceAxisMatrix(x, y) = -1
                        ptemp2(x, y) = 1
                    End If
                End If
            Next
        Next

        CurrentMinimumCount = 0

        ' Each round, hexes in ring n reach axis hexes in ptemp2 that no ring has reached yet and
        ' put them in ring n+1. Growth stops when a round adds nothing or after ring 4.
        Do
            g = 0
            CurrentMinimumCount += 1
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If ptemp(x, y) = CurrentMinimumCount Then
                        For j = 1 To 6
                            c2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, j)
                            If c2.onmap AndAlso ptemp(c2.x, c2.y) = 0 AndAlso ptemp2(c2.x, c2.y) = 1 Then
                                'slightly problematic...only taking the shortest way
                                '(maybe ok as direct influence not very big,
                                'but important here especially for airborne)
                                ptemp(c2.x, c2.y) = CurrentMinimumCount + 1
                                ' The value written here goes to the hex that spreads (x, y), set
                                ' to its own ring number, not to the newly reached neighbour.
                                AdvanceAxisMatrix(x, y) = CurrentMinimumCount
                                g = 1
                            End If
                        Next
                    End If
                Next
            Next
        Loop Until g = 0 Or CurrentMinimumCount = 4

    End Sub

    ''' <summary>
    ''' Places virtual unit copies on hexes next to the given area until the power budget is used up
    ''' or an attempt limit is hit. vmatrix holds, for each candidate hex, the regime the copy will
    ''' belong to, and -1 for hexes that are not candidates.
    ''' </summary>
    Public Sub AddVirtualUnits(area As Integer, power As Integer, tlog As Boolean)
        Dim i, x, y, j, k, flagarea, owner, regnr, counter As Integer
        Dim icoord As Coordinate
        Dim Templist As CoordList
        Dim vmatrix(,) As Integer
        vmatrix = New Integer(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight) {}
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                vmatrix(x, y) = -1
            Next
        Next
        If tlog Then AddLog("")
        If tlog Then AddLog("VIRTUAL UNITS:")

        ' A first direction entry of 0 selects the coastal case. Every location hex in the area
        ' marks its first sea neighbour (directions 1 to 6) for one hostile regime.
        If AreaCounterDirections(area, 1) = 0 Then 'this is a coastal area, set virtual units on all coast
            regnr = -1
            For i = 0 To game.Data.RegimeCounter
                ' The hostile regime is the lowest-numbered regime that is not asleep and not
                ' allied with or the same as the current turn's regime. When there is none, no
                ' hexes are marked.
                If game.Data.RegimeObj(i).Sleep = False And game.HandyFunctionsObj.IsAlliedOrSelf(GetGameDataTurn(), i, False) = False Then
                    regnr = i
                    Exit For
                End If
            Next
            If regnr > -1 Then
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        If AreaMatrixNarrow(x, y) = area And game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                            For i = 1 To 6
                                icoord = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
                                If icoord.onmap Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(icoord.x, icoord.y).LandscapeType).IsSea Then
                                        vmatrix(icoord.x, icoord.y) = regnr
                                        Exit For
                                    End If
                                End If
                            Next i
                        End If
                    Next y
                Next x
            End If
        Else
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    If AreaMatrixNarrow(x, y) = area Then
                        For i = 1 To 6
                            icoord = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
                            If icoord.onmap Then
                                flagarea = 0
                                owner = AreaMatrixNarrow(icoord.x, icoord.y)
                                ' A neighbour hex qualifies when its narrow-area id matches one of
                                ' the area's nine direction entries, and it takes the regime from
                                ' the first matching entry.
                                For j = 1 To 9
                                    If AreaCounterDirections(area, j) = owner Then
                                        flagarea = 1
                                        regnr = AreaCounterRegime(area, j)
                                        Exit For
                                    End If
                                Next
                                If flagarea = 1 Then
                                    vmatrix(icoord.x, icoord.y) = regnr
                                End If
                            End If
                        Next i
                    End If
                Next y
            Next x
        End If
        Templist = New CoordList


        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If vmatrix(x, y) > -1 Then
                    Templist.AddCoord(x, y, 0)
                End If
            Next
        Next

        counter = 0
        If Templist.counter > -1 Then
            ' Every attempt counts, including those where no unit is found, so there are at most
            ' 50 attempts and never more than MoveMatrixCounter*3 + 1. For example, with
            ' MoveMatrixCounter 0 only one attempt runs. A power of 300 spent on units worth 120
            ' each stops the loop after three copies, at -60.
            Do While counter < 50 And power > 0 And counter <= MoveMatrixCounter * 3
                counter += 1
                ' Rnd scaled by the last index and rounded gives an index from 0 to
                ' Templist.counter, so every listed hex can be chosen.
                i = CInt((Templist.counter * Rnd()))
                icoord = Templist.coord(i)
                If icoord.onmap Then
                    j = GetRandomUnit(vmatrix(icoord.x, icoord.y))
                    If j > -1 Then
                        ' The code treats UnitCounter as the index of the unit just added, and
                        ' CopyUnit then fills it from the template unit j.
                        game.Data.AddUnit(icoord.x, icoord.y, 0)
                        game.HandyFunctionsObj.CopyUnit(game.Data.UnitCounter, j, True)
                        game.Data.UnitObj(game.Data.UnitCounter).IsVirtual = True
                        game.Data.UnitObj(game.Data.UnitCounter).Regime = vmatrix(icoord.x, icoord.y)
                        game.Data.UnitObj(game.Data.UnitCounter).X = icoord.x
                        game.Data.UnitObj(game.Data.UnitCounter).Y = icoord.y
                        game.Data.UnitObj(game.Data.UnitCounter).TempType = game.Data.UnitObj(game.Data.UnitCounter).TempType
                        game.Data.UnitObj(game.Data.UnitCounter).TempCategory = game.Data.UnitObj(game.Data.UnitCounter).TempCategory
                        game.Data.UnitObj(game.Data.UnitCounter).TempTypeRoad = game.Data.UnitObj(game.Data.UnitCounter).TempTypeRoad
                        game.Data.UnitObj(game.Data.UnitCounter).Map = 0
                        ' The power deduction and the log line read j as the template unit before
                        ' the loop below reuses j as a subformation index.
                        power -= game.HandyFunctionsObj.GetPowerPtsAbsolute(j, False, True)
                        game.Data.UnitObj(game.Data.UnitCounter).Name = "VIRTUAL " & game.Data.UnitObj(game.Data.UnitCounter).Name
                        If tlog Then AddLog("Copy of " & game.Data.UnitObj(j).Name & " added on " & icoord.x.ToString & "," & icoord.y.ToString)
                        MakeTempMovementType(game.Data.UnitCounter)
                        ' Every subformation of the copy gets readiness and action points set to
                        ' 100, whatever the template's values were.
                        For j = 0 To game.Data.UnitObj(game.Data.UnitCounter).SFCount
                            k = game.Data.UnitObj(game.Data.UnitCounter).SFList(j)
                            game.Data.SFObj(k).Rdn = 100
                            game.Data.SFObj(k).Ap = 100
                        Next
                    End If
                End If
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Deletes every unit flagged IsVirtual, such as those created by AddVirtualUnits.
    ''' </summary>
    Public Sub removevirtualUnits()
        Dim i As Integer
        ' Walking from the highest index down means that if removal shifts later units down, the
        ' indices still to visit are not affected.
        For i = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(i).IsVirtual Then
                game.Data.RemoveUnit(i, Nothing, False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns a land, non-HQ unit of regime regnr to use as a copy template, or -1 when none is
    ''' found.
    ''' </summary>
    Public Function GetRandomUnit(regnr As Integer) As Integer
        Dim i, j As Integer
        Dim templist As SimpleList
        ' Up to 100 random draws over indices 0 to UnitCounter. A draw is accepted only if the
        ' unit belongs to the regime, is not an HQ, has PreDef -1, is not virtual, and has no air
        ' or navy subformations.
        For i = 0 To 99
            j = CInt(Rnd() * game.Data.UnitCounter)
            If game.Data.UnitObj(j).Regime = regnr And game.Data.UnitObj(j).IsHQ = False And game.Data.UnitObj(j).PreDef = -1 And game.Data.UnitObj(j).IsVirtual = False Then
                If game.HandyFunctionsObj.HasUnitAirSF(j, False, False, False) = False And game.HandyFunctionsObj.HasUnitNavySF(j) = False Then
                    Return j
                End If
            End If

        Next
        ' If every random draw fails, a linear scan returns the first non-HQ land unit of the
        ' regime with PreDef above -1. This scan does not check IsVirtual.
        For j = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(j).Regime = regnr And game.Data.UnitObj(j).IsHQ = False Then
                If game.HandyFunctionsObj.HasUnitAirSF(j, False, False, False) = False And game.HandyFunctionsObj.HasUnitNavySF(j) = False Then
                    If game.Data.UnitObj(j).PreDef > -1 And game.Data.UnitObj(j).Regime = regnr Then
                        Return j
                    End If
                End If
            End If

        Next

        ' -1 means neither pass found a unit. AddVirtualUnits skips that attempt but still counts
        ' it.
        Return -1
    End Function


End Class
