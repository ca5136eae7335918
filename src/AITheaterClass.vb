' Builds per-front unit move lists for the AI. Each public method replaces `MoveList` with a fresh
' `AIMoveList` and fills it with `AIMove` entries: a unit's `AIid` plus a destination, and
' sometimes an attack hex or a final destination. All of them read shared matrix-space grids of
' `Width` × `Height` cells, such as `MoveCostMove`/`MoveFromMove` (indexed by position in
' `front.units`), the bottleneck, supply, owner and enemy-distance matrices. These grids are read
' but never written here. Matrix coordinates map to game coordinates through
' `GetRealX`/`GetMatrixX` for x and `Top` for y. `SetEscapeMove` relocates units toward higher
' bottleneck and supply scores, `SetProtectorMove` shortens one given path to what the unit can
' afford this turn, `SetNavyMove` attacks or approaches `front.targetX`/`front.targetY`, and
' `SetDefendMove` picks the hex most in need of defence, sends a unit there and sets `Score`.
Partial Public Class AITheater


    ''' <summary>
    ''' For every front unit not flagged `TempProtector`, scores the hex it stands on and every hex
    ''' it can reach, then queues a move to the strictly best one. The current hex's score is the
    ''' bar to beat, so a unit stays put unless some reachable hex scores higher. `tempNewMatrix`
    ''' tracks planned arrivals minus departures, so units handled later in the loop see the
    ''' stacking caused by earlier choices.
    ''' </summary>
    Public Sub SetEscapeMove()
        Dim i As Integer
        Dim e As Integer
        Dim tempUnit As Integer
        Dim tempX As Integer
        Dim tempY As Integer
        Dim tempMovePts As Integer
        Dim tempFriendlyBottleneckValue1 As Integer
        Dim tempFriendlyBottleneckValue2 As Integer
        Dim tempFriendlyBottleneckValue3 As Integer
        Dim tempFriendlyBottleneck As Integer
        Dim tempHexStackPoints As Integer
        Dim bestdist As Integer
        Dim bestx As Integer
        Dim besty As Integer
        Dim besti As Integer
        Dim tempMove As AIMove
        Dim tempHexStackPointsMax As Integer
        Dim tempDistance As Integer
        Dim tempNewMatrix(,) As Integer
        Dim startEntrench As Integer
        Dim loopstart As Integer
        Dim tempHexX As Integer
        Dim tempHexY As Integer

        Dim triedHex As Boolean
        Dim tempEnemyDistance As Integer

        ' A new list each call discards whatever moves an earlier call left in `MoveList`.
        MoveList = New AIMoveList
        ' `ReDim` bounds are inclusive, so indices run 0..`Width` and 0..`Height`, matching the
        ' scan loops below; all cells start at zero planned arrivals.
        ReDim tempNewMatrix(Width, Height)

        loopstart = 0

        For i = loopstart To front.units.counter
            ' The stored `AIid` is resolved to a current unit index; -1 means the unit no longer
            ' resolves and it is skipped.
            tempUnit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
            If tempUnit > -1 Then
                If ai.game.Data.UnitObj(tempUnit).TempProtector = False Then
                    ' Converts the unit's game position into matrix space: x through `GetMatrixX`,
                    ' y by subtracting `Top`. `GetRealX` and `+ Top` convert back.
                    tempX = GetMatrixX(ai.game.Data.UnitObj(tempUnit).X)
                    tempY = ai.game.Data.UnitObj(tempUnit).Y - Top
                    ' The staying score is the largest of three bottleneck matrices, tripled on
                    ' the next line. Example: values 10, 25 and 5 give 25 × 3 = 75.
                    tempFriendlyBottleneckValue1 = Math.Max(FriendlyBottleneck.Value(tempX, tempY), FriendlyBottleneckIdeal.Value(tempX, tempY))
                    tempFriendlyBottleneckValue1 = Math.Max(tempFriendlyBottleneckValue1, FriendlyBottleneckIdealOwnFrontOnly.Value(tempX, tempY)) * 3

                    ' Staying inside maximum supply range adds 100 plus the unused range. Example:
                    ' with a range limit of 20 and a supply value of 8, the bonus is 100 + 12 =
                    ' 112.
                    If ai.friendlySupplyMatrix.Value(GetRealX(tempX), tempY + Top) <= ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                        tempFriendlyBottleneckValue1 += 100
                        tempFriendlyBottleneckValue1 += ai.VAR_SUPPLY_MAXIMUM_RANGE - ai.friendlySupplyMatrix.Value(GetRealX(tempX), tempY + Top)
                    End If
                    ' The stack count is the hex's `UnitCounter` plus planned arrivals plus 1. The
                    ' tiers below shrink the score as the count grows. Example: counter 7 with one
                    ' planned arrival gives 9, which is above 6, so the score is scaled by 0.7.
                    ' That turns 75 into 52.5, and assignment to `Integer` rounds it to 52.
                    tempHexStackPoints = ai.map.HexObj(GetRealX(tempX), tempY + Top).UnitCounter
                    tempHexStackPoints += tempNewMatrix(tempX, tempY)
                    tempHexStackPoints += 1
                    If tempHexStackPoints > 12 Then
                        tempFriendlyBottleneckValue1 = tempFriendlyBottleneckValue1 * 0.3
                    ElseIf tempHexStackPoints > 9 Then
                        tempFriendlyBottleneckValue1 = tempFriendlyBottleneckValue1 * 0.5
                    ElseIf tempHexStackPoints > 6 Then
                        tempFriendlyBottleneckValue1 = tempFriendlyBottleneckValue1 * 0.7
                    ElseIf tempHexStackPoints > 3 Then
                        tempFriendlyBottleneckValue1 = tempFriendlyBottleneckValue1 * 0.85
                    End If
                    ' `bestdist` here is a score to exceed, where higher is better. This is the
                    ' opposite of `SetDefendMove`, where lower wins.
                    bestdist = tempFriendlyBottleneckValue1
                    ' -1 in `bestx` means no better hex has been found, so no move is produced.
                    bestx = -1
                    ' The scan reuses `tempX`/`tempY`, overwriting the unit's matrix position. The
                    ' origin is recomputed from the unit when `tempNewMatrix` is updated later.
                    For tempX = 0 To Width
                        For tempY = 0 To Height
                            ' `MoveCostMove(i)` shares its index with `front.units`. A hex counts
                            ' as a candidate when its path cost is at most the unit's lowest AP
                            ' plus 100, so targets slightly beyond this turn's reach are still
                            ' scored.
                            If MoveCostMove(i).Value(tempX, tempY) <= ai.game.HandyFunctionsObj.GetLowestAp(tempUnit, False) + 100 Then
                                triedHex = False
                                'Remove dangerous path check
                                Dim tempCoordinate2 As Coordinate
                                tempCoordinate2.onmap = True
                                tempCoordinate2.x = tempX
                                tempCoordinate2.y = tempY
                                ' Walks the stored path backwards through `MoveFromMove` from the
                                ' candidate hex. If any hex on the way has `Owner` value 2 and
                                ' holds at least one unit, `triedHex` is set and the candidate is
                                ' dropped. The walk ends when a predecessor is off the map or
                                ' outside the matrix bounds.
                                Do While tempCoordinate2.onmap And tempCoordinate2.x <= Width And tempCoordinate2.y <= Height
                                    If Owner.Value(tempCoordinate2.x, tempCoordinate2.y) = 2 Then
                                        If ai.game.Data.MapObj(0).HexObj(GetRealX(tempCoordinate2.x), tempCoordinate2.y + Top).UnitCounter > -1 Then
                                            triedHex = True
                                        End If
                                    End If
                                    tempCoordinate2 = MoveFromMove(i).Value(tempCoordinate2.x, tempCoordinate2.y)
                                Loop


                                If triedHex = False Then
                                    ' The candidate's base score repeats the bottleneck formula
                                    ' used for the current hex, so both are on the same scale
                                    ' before the supply tiers are added.
                                    tempFriendlyBottleneckValue1 = Math.Max(FriendlyBottleneck.Value(tempX, tempY), FriendlyBottleneckIdeal.Value(tempX, tempY))
                                    tempFriendlyBottleneckValue1 = Math.Max(tempFriendlyBottleneckValue1, FriendlyBottleneckIdealOwnFrontOnly.Value(tempX, tempY)) * 3
                                    ' Supply tiers are tested in order and the first match wins:
                                    ' 75% range +700, 50% +450, 25% +250 plus unused maximum
                                    ' range, any value up to 998 +150. Values above 998 get no
                                    ' bonus.
                                    If ai.friendlySupplyMatrix.Value(GetRealX(tempX), tempY + Top) <= ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                        tempFriendlyBottleneckValue1 += 700
                                    ElseIf ai.friendlySupplyMatrix.Value(GetRealX(tempX), tempY + Top) <= ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                        tempFriendlyBottleneckValue1 += 450
                                    ElseIf ai.friendlySupplyMatrix.Value(GetRealX(tempX), tempY + Top) <= ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                        tempFriendlyBottleneckValue1 += 250
                                        tempFriendlyBottleneckValue1 += ai.VAR_SUPPLY_MAXIMUM_RANGE - ai.friendlySupplyMatrix.Value(GetRealX(tempX), tempY + Top)
                                    ElseIf ai.friendlySupplyMatrix.Value(GetRealX(tempX), tempY + Top) <= 998 Then
                                        tempFriendlyBottleneckValue1 += 150
                                        ' `Math.Min(0, …)` only ever subtracts, penalising hexes
                                        ' beyond maximum range. Example: with a range limit of 20
                                        ' and a supply value of 25, the bonus is 150 − 5 = 145.
                                        tempFriendlyBottleneckValue1 += Math.Min(0, ai.VAR_SUPPLY_MAXIMUM_RANGE - ai.friendlySupplyMatrix.Value(GetRealX(tempX), tempY + Top))
                                    End If
                                    ' The same stacking tiers as for the current hex, including
                                    ' arrivals already planned for earlier units.
                                    tempHexStackPoints = ai.map.HexObj(GetRealX(tempX), tempY + Top).UnitCounter
                                    tempHexStackPoints += tempNewMatrix(tempX, tempY)
                                    tempHexStackPoints += 1
                                    If tempHexStackPoints > 12 Then
                                        tempFriendlyBottleneckValue1 = tempFriendlyBottleneckValue1 * 0.3
                                    ElseIf tempHexStackPoints > 9 Then
                                        tempFriendlyBottleneckValue1 = tempFriendlyBottleneckValue1 * 0.5
                                    ElseIf tempHexStackPoints > 6 Then
                                        tempFriendlyBottleneckValue1 = tempFriendlyBottleneckValue1 * 0.7
                                    ElseIf tempHexStackPoints > 3 Then
                                        tempFriendlyBottleneckValue1 = tempFriendlyBottleneckValue1 * 0.85
                                    End If
                                    ' A strict comparison: ties keep the earlier hex (lower x,
                                    ' then lower y) or the option of staying.
                                    If tempFriendlyBottleneckValue1 > bestdist Then
                                        bestdist = tempFriendlyBottleneckValue1
                                        bestx = tempX
                                        besty = tempY
                                    End If
                                End If
                            End If
                        Next
                    Next
                    If bestx > -1 Then
                        ' The empty `Then` branch is the no-move case: the best hex is the unit's
                        ' own position.
                        If ai.game.Data.UnitObj(tempUnit).X = GetRealX(bestx) And ai.game.Data.UnitObj(tempUnit).Y = besty + Top Then
                        Else
                            Dim tempCoordinate As Coordinate
                            tempCoordinate.onmap = True
                            tempCoordinate.x = bestx
                            tempCoordinate.y = besty
                            ' `onmap` was just set to `True`, so this block always runs.
                            If tempCoordinate.onmap = True Then
                                tempMove = New AIMove
                                tempMove.UnitAIid = ai.game.Data.UnitObj(tempUnit).AIid
                                tempMove.MoveTo.x = GetRealX(bestx)
                                tempMove.MoveTo.y = besty + Top
                                ' Books the move into the stacking matrix: +1 at the destination
                                ' and −1 at the unit's origin. Later units then see the origin as
                                ' less crowded and the destination as more crowded.
                                tempNewMatrix(bestx, besty) += 1
                                tempNewMatrix(GetMatrixX(ai.game.Data.UnitObj(tempUnit).X), ai.game.Data.UnitObj(tempUnit).Y - Top) -= 1
                                tempMove.MoveTo.onmap = True
                                MoveList.AddMove(tempMove)
                            End If

                        End If
                    End If
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Produces at most one move for unit `unr` toward matrix hex (`bestx`, `besty`). `besti`
    ''' selects the front unit's `MoveCostMove`/`MoveFromMove` tables. If the target costs more than
    ''' the unit's lowest AP this turn, the path is walked backwards to the first hex it can afford,
    ''' and the move goes there.
    ''' </summary>
    Public Sub SetProtectorMove(ByVal unr As Integer, ByVal besti As Integer, ByVal bestx As Integer, ByVal besty As Integer)
        Dim tempNewMatrix(,) As Integer
        Dim tempCoord As Coordinate
        Dim i As Integer
        Dim tempX As Integer
        Dim tempY As Integer
        Dim tempMove As AIMove

        MoveList = New AIMoveList
        ' This `tempNewMatrix` is local and discarded when the method returns, so the updates to
        ' it below do not carry over to other calls.
        ReDim tempNewMatrix(Width, Height)

        ' `bestx` = -1 means the caller found no target, and `MoveList` stays empty.
        If bestx > -1 Then 'Create an ordinary move list
            If ai.game.Data.UnitObj(unr).X = GetRealX(bestx) And ai.game.Data.UnitObj(unr).Y = besty + Top Then 'Do not move 

            Else
                tempCoord.onmap = True
                tempCoord.x = bestx
                tempCoord.y = besty
                i = 0
                ' `i` caps the backward walk at 99 steps, so a from-table that cycles cannot loop
                ' forever. The walk also stops when a coordinate leaves the map or the matrix.
                Do While tempCoord.onmap And tempCoord.x > -1 And tempCoord.y > -1 And tempCoord.x <= Width And tempCoord.y <= Height And i < 99
                    i += 1

                    ' Steps back while the hex costs more than the AP available. Example: a path
                    ' costing 0, 30, 60, 90 with 50 AP fails at 90 and at 60, then stops at 30,
                    ' which becomes the destination.
                    If MoveCostMove(besti).Value(tempCoord.x, tempCoord.y) > ai.game.HandyFunctionsObj.GetLowestAp(unr, False) Then
                        tempCoord = MoveFromMove(besti).Value(tempCoord.x, tempCoord.y)
                    Else
                        Exit Do
                    End If
                Loop
                ' The destination becomes wherever the walk stopped. If it ended off the map,
                ' `onmap` is `False` and no move is created.
                bestx = tempCoord.x
                besty = tempCoord.y

                If tempCoord.onmap = True Then
                    tempMove = New AIMove
                    tempMove.UnitAIid = ai.game.Data.UnitObj(unr).AIid
                    tempMove.MoveTo.x = GetRealX(bestx)
                    tempMove.MoveTo.y = besty + Top
                    tempNewMatrix(bestx, besty) += 1
                    tempNewMatrix(GetMatrixX(ai.game.Data.UnitObj(unr).X), ai.game.Data.UnitObj(unr).Y - Top) -= 1
                    tempMove.MoveTo.onmap = True
                    MoveList.AddMove(tempMove)
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Handles naval front units against `front.targetX`/`front.targetY`. It may first shift the
    ''' shared front target to an adjacent hex holding a unit of another regime. A unit that has not
    ''' moved yet then tries up to six attack tables. If none of them is affordable, it moves to the
    ''' reachable hex closest to the target that has no foreign unit on top.
    ''' </summary>
    Public Sub SetNavyMove()
        Dim i As Integer
        Dim e As Integer
        Dim besti As Integer
        Dim bestx As Integer
        Dim besty As Integer
        Dim tmpU As Integer
        Dim dist As Integer
        Dim bestdist As Integer
        Dim tempunit As Integer
        Dim tempDist As Integer
        Dim tempMove As AIMove
        Dim tempX As Integer
        Dim tempY As Integer
        Dim triedHex As Boolean
        Dim tempCoordinate As Coordinate
        Dim ok As Boolean

        MoveList = New AIMoveList
        ' -1 in `targetX` means the front has no target; the method returns with an empty list.
        If front.targetX = -1 Then Exit Sub

        For i = 0 To front.units.counter
            tempunit = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))

            If tempunit > -1 Then
                ' 99999 acts as infinity, so any real distance improves on it.
                bestdist = 99999
                bestx = -1


                'Try unblocking front
                triedHex = False
                ' The target hex reads as `Regime` -1. `ok` ends up `False` when that hex is empty
                ' or its first listed unit belongs to the regime whose turn it is, and in that
                ' case neighbours are searched for a better target.
                If ai.map.HexObj(front.targetX, front.targetY).Regime = -1 Then
                    ok = True
                    If ai.map.HexObj(front.targetX, front.targetY).UnitCounter > -1 Then
                        If ai.game.Data.UnitObj(ai.map.HexObj(front.targetX, front.targetY).UnitList(0)).Regime = ai.game.Data.Turn Then
                            ok = False
                        End If
                    Else
                        ok = False
                    End If
                    If ok = False Then
                        tempX = front.targetX
                        tempY = front.targetY
                        ' Checks all six `HexNeighbour` directions. Each qualifying neighbour
                        ' overwrites the target, so the highest-numbered matching direction wins.
                        For e = 1 To 6
                            tempCoordinate = ai.game.HandyFunctionsObj.HexNeighbour(tempX, tempY, 0, e)
                            If tempCoordinate.onmap And tempCoordinate.x <= Width And tempCoordinate.y <= Height Then
                                If ai.map.HexObj(tempCoordinate.x, tempCoordinate.y).UnitCounter > -1 Then
                                    If ai.game.Data.UnitObj(ai.map.HexObj(tempCoordinate.x, tempCoordinate.y).UnitList(0)).Regime <> ai.game.Data.Turn Then
                                        ' Changes `front` itself, so every later unit in the outer
                                        ' loop aims at the new target too.
                                        front.targetX = tempCoordinate.x
                                        front.targetY = tempCoordinate.y
                                        ' Clearing `DidMove` makes the unit eligible for the
                                        ' attack/move step below after a retarget.
                                        ai.game.Data.UnitObj(tempunit).DidMove = False
                                    End If
                                End If
                            End If
                        Next e
                    End If
                End If

                If ai.game.Data.UnitObj(tempunit).DidMove = False Then
                    ' Tries the six attack tables for this unit in order; the first whose cost to
                    ' the target fits within lowest AP is used, and `Exit For` skips the rest.
                    For tmpU = 0 To 5
                        If MoveCostAttack(i, tmpU).Value(front.targetX, front.targetY) <= ai.game.HandyFunctionsObj.GetLowestAp(tempunit, False) Then
                            'Do the attack
                            tempMove = New AIMove
                            tempMove.UnitAIid = ai.game.Data.UnitObj(tempunit).AIid

                            ' An attack hex is recorded only when the target holds a naval unit.
                            ' Otherwise the move carries no attack and relies on the `MoveTo`
                            ' filled from the attack path.
                            If ai.game.HandyFunctionsObj.HasHexNavyUnit(front.targetX, front.targetY) Then
                                tempMove.AttackOn.x = front.targetX
                                tempMove.AttackOn.y = front.targetY
                                tempMove.AttackOn.onmap = True
                            Else
                                tempMove.AttackOn.onmap = False
                            End If
                            MoveList.AddMove(tempMove)
                            ' `MoveFromAttack` gives the hex the attack path arrives from, which
                            ' becomes the move's destination.
                            tempCoordinate = MoveFromAttack(i, tmpU).Value(front.targetX, front.targetY)
                            If tempCoordinate.onmap = True Then
                                tempMove.MoveTo.x = tempCoordinate.x
                                tempMove.MoveTo.y = tempCoordinate.y
                                tempMove.MoveTo.onmap = True
                            End If
                            ' Marks that an attack was arranged, so the fallback move toward the
                            ' target is skipped for this unit.
                            triedHex = True
                            Exit For
                        End If
                    Next
                    If triedHex = False Then
                        For tempX = 0 To Width
                            For tempY = 0 To Height
                                ' Unlike `SetEscapeMove`, there is no +100 slack: only hexes
                                ' affordable this turn are candidates.
                                If MoveCostMove(i).Value(tempX, tempY) <= ai.game.HandyFunctionsObj.GetLowestAp(tempunit, False) Then
                                    dist = ai.game.HandyFunctionsObj.Distance(tempX, tempY, 0, front.targetX, front.targetY, 0, 99)
                                    ok = True
                                    ' A hex whose first listed unit belongs to another regime is
                                    ' never chosen as a destination; empty hexes and own-regime
                                    ' hexes are allowed.
                                    If map.HexObj(tempX, tempY).UnitCounter > -1 Then
                                        If ai.game.Data.UnitObj(map.HexObj(tempX, tempY).UnitList(0)).Regime <> ai.game.Data.Turn Then
                                            ok = False
                                        End If
                                    End If
                                    If ok = True Then
                                        ' Strict `<` keeps the first hex found at the smallest
                                        ' distance, scanning x then y.
                                        If dist < bestdist Then
                                            bestdist = dist
                                            bestx = tempX
                                            besty = tempY
                                        End If
                                    End If
                                End If
                            Next
                        Next
                        If bestx > -1 Then
                            ' The empty `Then` branch leaves a unit that already stands on the
                            ' best hex without a move.
                            If ai.game.Data.UnitObj(tempunit).X = GetRealX(bestx) And ai.game.Data.UnitObj(tempunit).Y = besty + Top Then
                            Else
                                tempCoordinate.onmap = True
                                tempCoordinate.x = bestx
                                tempCoordinate.y = besty
                                If tempCoordinate.onmap = True Then
                                    tempMove = New AIMove
                                    tempMove.UnitAIid = ai.game.Data.UnitObj(tempunit).AIid
                                    tempMove.MoveTo.x = GetRealX(bestx)
                                    tempMove.MoveTo.y = besty + Top
                                    tempMove.MoveTo.onmap = True
                                    MoveList.AddMove(tempMove)
                                End If

                            End If
                        End If
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Runs in two phases. First it finds the matrix hex with the lowest `defendvalue` (lower means
    ''' more urgent) that is not excluded by the three pass lists and that some eligible front unit
    ''' can reach. Second, it picks a unit to send there by weighing what its current hex loses
    ''' against what the target gains. Finally it emits the move and converts the chosen hex's score
    ''' into `Score`. If a hex is found but no unit qualifies, the hex goes onto `passList` so later
    ''' calls with that list skip it.
    ''' </summary>
    Public Sub SetDefendMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList, ByVal stimulateDefend As Integer, Optional ByVal MoveToFrontline As Boolean = False, Optional ByRef excludeUnitAiId As SimpleList = Nothing, Optional ByVal extraMoveIncentive As Integer = 0, Optional ByVal RandomHex As Boolean = False, Optional ByVal RetreatToEnmDist As Integer = -1)
        Dim i As Integer
        Dim e As Integer
        Dim bestdist As Integer
        Dim bestx As Integer
        Dim besty As Integer
        Dim besti As Integer
        Dim tmpU As Integer
        Dim dist As Integer
        Dim tempUnit As Integer
        Dim unitIndex As Integer
        Dim defendvalue As Integer
        Dim newvalue As Integer
        Dim oldvalue As Integer
        Dim tempMove As AIMove
        Dim tempX As Integer
        Dim tempY As Integer
        Dim triedHex As Boolean
        Dim moveCostModifier As Single

        Dim topHexDefended As Integer
        Dim tempHexStackPoints As Integer
        Dim tempHexStackPointsMax As Integer
        Dim tempEnemyDistance As Integer
        Dim tempDist As Integer

        Dim tempNewMatrix(,) As Integer
        Dim UnitToMove As Integer
        Dim UnitIndexToMove As Integer
        Dim DistToMove As Integer
        Dim loopstart As Integer
        Dim extraDefendValue As Integer

        Dim okToMove As Boolean
        Dim contToExtra As Boolean
        Dim tempEntrench As Single
        Dim tempEffectiveness As Integer

        Dim tempUnitList As UnitList

        Dim tempCoordinate As Coordinate
        Dim enemystrength As Integer
        Dim DefendImportance As Integer
        Dim isRebase As Boolean
        Dim tempX2 As Integer
        Dim tempY2 As Integer
        Dim stimulateAttack As Integer
        Dim bestdist2 As Integer
        Dim bestx2 As Integer
        Dim besty2 As Integer
        Dim besti2 As Integer
        Dim evalue As Single
        Dim totalToMove As Integer
        Dim maxExtraDefendsMove As Integer
        Dim somethingToMove As Boolean
        Dim destroyHex As Boolean
        Dim currentPriorityHexValue As Integer
        Dim newPriorityHexValue As Integer
        Dim moveCoord As Coordinate

        MoveList = New AIMoveList
        ' With a limit of 1, the selection loop ends as soon as `tempUnitList` holds one unit, so
        ' each call sends at most one unit.
        maxExtraDefendsMove = 1

        ' Here lower is better, so 99999 means nothing chosen yet. `triedX`/`triedY` are reset to
        ' -1 and only set again once a hex is chosen.
        bestdist = 99999
        triedX = -1
        triedY = -1

        ' Divisor applied to a unit's average entrenchment when it is added as extra moving cost.
        ' Example: entrenchment 100 adds 25 at divisor 4, but 80 at 1.25 in `Stance` 2, so
        ' entrenched units are much costlier to pull in that stance.
        moveCostModifier = 4
        If front.Stance = 2 Then
            moveCostModifier = 1.25
        End If

        For tempX = 0 To Width 'start finding the best place to defend
            For tempY = 0 To Height

                ' Candidate hexes: `Owner` 1 or 3, or `Owner` 2 or 0 with no troops and zero troop
                ' strength.
                If Owner.Value(tempX, tempY) = 1 Or Owner.Value(tempX, tempY) = 3 Or ((Owner.Value(tempX, tempY) = 2 Or Owner.Value(tempX, tempY) = 0) And allTroops.Value(tempX, tempY) = 0 And troopsstrength.Value(tempX, tempY) = 0) Then ' Contain potential target hexes
                    ' The hex must lie in this front's area under at least one of three area
                    ' matrices: normal, attack or extra-defend.
                    If FrontArea.Value(tempX, tempY) = front.FrontID Or FrontAreaForAttack.Value(tempX, tempY) = front.FrontID Or frontAreaForExtraDefend.Value(tempX, tempY) = front.FrontID Then
                        ' Beyond `Owner` 1 hexes, only hexes with positive `TroopsReach` are
                        ' considered.
                        If Owner.Value(tempX, tempY) = 1 Or TroopsReach.Value(tempX, tempY) > 0 Then

                            'Evaluate how important it is to defend this hex
                            defendvalue = HexDefendedScore(tempX, tempY, -1, -1, 0, 0, True)
                            'Substract the importance of defending this land
                            defendvalue = defendvalue - HexDefendImportance(tempX, tempY)


                            ' Assigning the division to an `Integer` rounds rather than truncates.
                            ' Example: 455 / 10 = 45.5 becomes 46, which is half-to-even.
                            defendvalue = defendvalue / 10
                            If RandomHex = True Then
                                ' With `RandomHex`, the computed score is replaced by a random
                                ' draw from `Next(100, 5000)`, so hex choice ignores the defence
                                ' evaluation.
                                defendvalue = DrawMod.RandyNumber.Next(100, 5000)
                            End If


                            'Give bonus for trying to retreat around the same hexes
                            If RetreatToEnmDist > -1 And (ai.VAR_MATRIX_RETREAT.Value(GetRealX(tempX), tempY + Top) = 0 Or ai.VAR_MATRIX_RETREAT.Value(GetRealX(tempX), tempY + Top) >= 100) Then
                                ' When retreating, hexes whose enemy distance is within 3 of
                                ' `RetreatToEnmDist` get their score multiplied by 16, 8, 4 or 2
                                ' for a difference of 0, 1, 2 or 3. Example: a score of −30 at an
                                ' exact match becomes −480, which ranks far better. Only hexes
                                ' whose retreat matrix value is 0 or at least 100 are affected.
                                If Math.Abs(enemyDistance.Value(tempX, tempY) - RetreatToEnmDist) = 0 Then defendvalue = defendvalue * 16
                                If Math.Abs(enemyDistance.Value(tempX, tempY) - RetreatToEnmDist) = 1 Then defendvalue = defendvalue * 8
                                If Math.Abs(enemyDistance.Value(tempX, tempY) - RetreatToEnmDist) = 2 Then defendvalue = defendvalue * 4
                                If Math.Abs(enemyDistance.Value(tempX, tempY) - RetreatToEnmDist) = 3 Then defendvalue = defendvalue * 2

                            End If

                            If MoveToFrontline = True Then
                                ' `MoveToFrontline` adds the square of 5 × the unit count.
                                ' Example: two units (`UnitCounter` 1) add (2 × 5)² = 100, pushing
                                ' crowded hexes down the ranking.
                                defendvalue = defendvalue + ((ai.game.Data.MapObj(0).HexObj(GetRealX(tempX), tempY + Top).UnitCounter + 1) * 5) ^ 2
                            End If

                            ' The cheap score test comes first; the reachability and stacking
                            ' checks below only run for hexes that would beat the current best.
                            If defendvalue < bestdist Then 'Only see if this is valid if its better then any previous found score
                                ' A hex already present with type 2 in any of the three pass lists
                                ' is skipped.
                                If passList.Exists(tempX, tempY, 2) = False Then
                                    If tempPassList.Exists(tempX, tempY, 2) = False Then 'Don't move if someone has moved there this activity
                                        If tryPassList.Exists(tempX, tempY, 2) = False Then
                                            'Now check who can actually move to this hex

                                            okToMove = False
                                            ' The hex is usable if any front unit not in
                                            ' `excludeUnitAiId` has a path cost below 999 to it;
                                            ' 999 or more counts as unreachable.
                                            For unitIndex = 0 To front.units.counter

                                                tempUnit = front.units.unr(unitIndex)

                                                If tempUnit > -1 Then
                                                    If MoveCostMove(unitIndex).Value(tempX, tempY) < 999 Then
                                                        If IsNothing(excludeUnitAiId) = True Then
                                                            okToMove = True
                                                        Else
                                                            If excludeUnitAiId.FindNr(front.units.AIid(unitIndex), -1, -1, -1, -1, -1) = -1 Then
                                                                okToMove = True
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next

                                            If okToMove = True Then
                                                ' For an `Owner` 2 hex, a regime relation that is
                                                ' not actually war sets −99999, which fails the `>
                                                ' -99999` test below and drops the hex.
                                                If Owner.Value(tempX, tempY) = 2 Then 'Check for bad move in hex
                                                    If ai.CustomCalls.TargetRegimeRelationIsActuallyNotWar(ai.game.Data.Turn, ai.game.Data.MapObj(0).HexObj(GetRealX(tempX), tempY + Top).Regime, True) = True Then
                                                        defendvalue = -99999
                                                    End If
                                                Else
                                                    ' Stacking is compared with `RuleVar(30)`. Above 3×
                                                    ' the hex is dropped via −9999999. Above 2× it loses
                                                    ' 2 × |score|, above 1.4× half of |score|, and above
                                                    ' 1× a fifth. Example: a score of 40 at 1.5× the
                                                    ' limit becomes 40 − 20 = 20.
                                                    tempHexStackPoints = ai.game.HandyFunctionsObj.GetHexStackPts(GetRealX(tempX), tempY + Top, 0)
                                                    tempHexStackPointsMax = ai.game.Data.RuleVar(30)
                                                    If tempHexStackPoints > tempHexStackPointsMax * 3 Then
                                                        defendvalue = -9999999
                                                    ElseIf tempHexStackPoints > tempHexStackPointsMax * 2 Then
                                                        defendvalue = defendvalue - Math.Abs(defendvalue * 2)
                                                    ElseIf tempHexStackPoints > tempHexStackPointsMax * 1.4 Then
                                                        defendvalue = defendvalue - CInt(Math.Abs(defendvalue / 2))
                                                    ElseIf tempHexStackPoints > tempHexStackPointsMax Then
                                                        defendvalue = defendvalue - CInt(Math.Abs(defendvalue / 5))
                                                    End If


                                                End If
                                                ' Rejects the two sentinel values. The stacking
                                                ' adjustment was applied after the `< bestdist`
                                                ' test, so the stored best can be the adjusted
                                                ' value.
                                                If defendvalue > -99999 Then
                                                    bestdist = defendvalue
                                                    bestx = tempX
                                                    besty = tempY
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next

        totalToMove = 0

        ' Below 9999 means a hex was found. Hexes scoring 9999 or more are treated like no hex at
        ' all.
        If bestdist < 9999 Then 'There is something to defend at all
            'Determine which units that can move here


            triedX = bestx
            triedY = besty

            ' Units already chosen in this call are collected here; `CheckIfPresent` below
            ' prevents picking the same unit twice.
            tempUnitList = New UnitList

            ' Holds the `TempUnitPower` planned to leave each hex, fed into later scoring of the
            ' chosen unit's origin.
            ReDim tempNewMatrix(Width, Height)
            Do 'Do until max number of units can be moved here, and nothing more would improve defense
                somethingToMove = False


                ' 9999999 means no unit picked in this pass. Only costs below 999 are acted on
                ' after the loop.
                DistToMove = 9999999
                For unitIndex = 0 To front.units.counter

                    tempUnit = front.units.unr(unitIndex)
                    ' Units listed in `excludeUnitAiId` are treated as absent for selection.
                    If IsNothing(excludeUnitAiId) = False Then
                        If excludeUnitAiId.FindNr(front.units.AIid(unitIndex), -1, -1, -1, -1, -1) > -1 Then
                            tempUnit = -1
                        End If
                    End If

                    If tempUnit > -1 Then
                        ' A unit whose `tempCoords` already contain the target hex is not sent
                        ' there again.
                        If IsNothing(ai.game.Data.UnitObj(tempUnit).tempCoords) = False Then
                            If ai.game.Data.UnitObj(tempUnit).tempCoords.FindSlot(GetRealX(bestx), besty + Top, 0) > -1 Then tempUnit = -1
                        End If
                    End If

                    If tempUnit > -1 Then
                        ' An `Owner` 2 target cannot be joined by units with `TempCategory` 2, 4
                        ' or 5, or with `TempCategory2` 14.
                        If Owner.Value(bestx, besty) = 2 Then 'Check that stack movement is valid
                            If ai.game.Data.UnitObj(tempUnit).TempCategory = 2 Or ai.game.Data.UnitObj(tempUnit).TempCategory = 5 Or ai.game.Data.UnitObj(tempUnit).TempCategory2 = 14 Then
                                tempUnit = -1
                            Else

                            End If
                            If tempUnit > -1 Then
                                If ai.game.Data.UnitObj(tempUnit).TempCategory = 4 Then
                                    tempUnit = -1

                                End If
                            End If
                        End If
                    End If

                    If tempUnit > -1 Then

                        If tempUnitList.CheckIfPresent(tempUnit) = False Then 'Make sure unit is not added twice
                            If MoveCostMove(unitIndex).Value(bestx, besty) < 999 Then

                                ' The selection cost starts as the path cost, and entrenchment may
                                ' be added below.
                                tempDist = MoveCostMove(unitIndex).Value(bestx, besty)
                                contToExtra = True
                                ' When enemy units exist, the entrenchment penalty is skipped if
                                ' the unit's `BaseEnemyMoveLimit` is below 50 (`FrontType` 1) or
                                ' below 10 (`FrontType` 2).
                                If EnemyUnitCounter > -1 Then
                                    If front.FrontType = 1 Then
                                        If BaseEnemyMoveLimit.Value(GetMatrixX(ai.game.Data.UnitObj(tempUnit).X), ai.game.Data.UnitObj(tempUnit).Y - Top) < 50 Then
                                            contToExtra = False
                                        End If
                                    ElseIf front.FrontType = 2 Then
                                        If BaseEnemyMoveLimit.Value(GetMatrixX(ai.game.Data.UnitObj(tempUnit).X), ai.game.Data.UnitObj(tempUnit).Y - Top) < 10 Then
                                            contToExtra = False
                                        End If
                                    End If
                                End If

                                ' Any positive `extraMoveIncentive` always skips the entrenchment
                                ' penalty.
                                If extraMoveIncentive > 0 Then

                                    contToExtra = False

                                End If

                                ' While retreating, and only where the retreat matrix at the unit
                                ' is 0 or at least 100, the penalty applies only if the unit's
                                ' enemy distance is at least `RetreatToEnmDist`. Note that `tempY`
                                ' is reused here as scratch.
                                If RetreatToEnmDist > -1 Then
                                    If ai.VAR_MATRIX_RETREAT.Value(ai.game.Data.UnitObj(tempUnit).X, ai.game.Data.UnitObj(tempUnit).Y) = 0 Or ai.VAR_MATRIX_RETREAT.Value(ai.game.Data.UnitObj(tempUnit).X, ai.game.Data.UnitObj(tempUnit).Y) >= 100 Then
                                        contToExtra = False
                                        tempY = enemyDistance.Value(GetMatrixX(ai.game.Data.UnitObj(tempUnit).X), ai.game.Data.UnitObj(tempUnit).Y - Top)
                                        If tempY - RetreatToEnmDist >= 0 Then
                                            contToExtra = True
                                        End If
                                    End If
                                End If

                                If contToExtra = True Then
                                    ' The penalty applies only to a unit that actually has to
                                    ' leave its hex.
                                    If bestx <> GetMatrixX(ai.game.Data.UnitObj(tempUnit).X) Or besty <> ai.game.Data.UnitObj(tempUnit).Y - Top Then
                                        'Make difference between entrenchment types
                                        tempEntrench = ai.game.HandyFunctionsObj.GetAverageEntrench(tempUnit)
                                        ' Average entrenchment divided by `moveCostModifier` is
                                        ' added once, again when the unit is adjacent to the enemy
                                        ' (enemy distance 1), and a third time in `Stance` 2.
                                        ' Example: entrenchment 100 in `Stance` 2 next to the
                                        ' enemy adds 80 × 3 = 240.
                                        tempDist += CInt(tempEntrench / moveCostModifier)

                                        If enemyDistance.Value(GetMatrixX(ai.game.Data.UnitObj(tempUnit).X), ai.game.Data.UnitObj(tempUnit).Y - Top) = 1 Then
                                            tempDist += CInt(tempEntrench / moveCostModifier)
                                            If front.Stance = 2 Then
                                                tempDist += CInt(tempEntrench / moveCostModifier)
                                            End If
                                        End If
                                    End If
                                End If

                                ' Normally a unit must be cheaper than the best so far. With
                                ' `extraMoveIncentive` > 0 every qualifying unit is tested and the
                                ' last to pass wins. `TempProtector` units take part only with an
                                ' incentive of at least 1.
                                If (extraMoveIncentive > 0 Or tempDist < DistToMove) And (ai.game.Data.UnitObj(tempUnit).TempProtector = False Or extraMoveIncentive >= 1) Then
                                    tempX2 = GetMatrixX(ai.game.Data.UnitObj(tempUnit).X)
                                    tempY2 = ai.game.Data.UnitObj(tempUnit).Y - Top

                                    ' For front-line moves, units that already moved or attacked
                                    ' are allowed only if they stand outside this front's
                                    ' `FrontArea`.
                                    If MoveToFrontline <> True Or (ai.game.Data.UnitObj(tempUnit).DidMove = False And ai.game.Data.UnitObj(tempUnit).DidAttack = False) Or FrontArea.Value(tempX2, tempY2) <> front.FrontID Then
                                        okToMove = True
                                        If MoveToFrontline = True Then
                                            ' A unit under positive `enemyPressureFull` is held
                                            ' back, unless enemy units exist and its
                                            ' `BaseEnemyMoveLimit` is below 10.
                                            If enemyPressureFull.Value(tempX2, tempY2) > 0 Then
                                                okToMove = False
                                            End If
                                            If EnemyUnitCounter > -1 Then
                                                If BaseEnemyMoveLimit.Value(tempX2, tempY2) < 10 Then
                                                    okToMove = True
                                                End If

                                            End If

                                        End If

                                        ' `RandomHex` accepts the unit on cost alone, without the
                                        ' value comparison below.
                                        If okToMove = True And RandomHex = True Then
                                            DistToMove = tempDist
                                            UnitToMove = tempUnit
                                            moveCoord = MoveFromMove(unitIndex).Value(bestx, besty)
                                            UnitIndexToMove = unitIndex
                                        ElseIf okToMove = True And (tempX2 <> bestx Or tempY2 <> besty) Then
                                            ' The unit's current hex is scored twice: once with
                                            ' `tempUnit` and the power already planned to leave
                                            ' that hex, and once with neither. Both scores are
                                            ' then lowered by the hex's defend importance.
                                            currentPriorityHexValue = HexDefendedScore(tempX2, tempY2, -1, tempUnit, tempNewMatrix(tempX2, tempY2), 0, False)
                                            newPriorityHexValue = HexDefendedScore(tempX2, tempY2, -1, -1, 0, 0, False)


                                            tempHexStackPoints = HexDefendImportance(tempX2, tempY2)
                                            currentPriorityHexValue -= tempHexStackPoints
                                            newPriorityHexValue -= tempHexStackPoints

                                            ' Poor ideal supply at the unit's hex adds 200/100/50
                                            ' and then multiplies by 2, 1.5 and 1.25 for each
                                            ' threshold exceeded. Example: 100 beyond all three
                                            ' becomes (100 + 350) × 3.75 = 1687.5, stored as 1688.
                                            If friendlySupplyIdeal.Value(tempX2, tempY2) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                currentPriorityHexValue += 200
                                            End If
                                            If friendlySupplyIdeal.Value(tempX2, tempY2) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                                currentPriorityHexValue += 100
                                            End If
                                            If friendlySupplyIdeal.Value(tempX2, tempY2) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                                currentPriorityHexValue += 50
                                            End If
                                            If friendlySupplyIdeal.Value(tempX2, tempY2) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                currentPriorityHexValue = currentPriorityHexValue * 2
                                            End If
                                            If friendlySupplyIdeal.Value(tempX2, tempY2) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                                currentPriorityHexValue = currentPriorityHexValue * 1.5
                                            End If
                                            If friendlySupplyIdeal.Value(tempX2, tempY2) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                                currentPriorityHexValue = currentPriorityHexValue * 1.25
                                            End If

                                            ' The target hex is scored the same two ways, with the
                                            ' unit in the other argument slot and
                                            ' `extraDefendValue` from units already picked. The
                                            ' same supply bonuses and multipliers follow.
                                            oldvalue = HexDefendedScore(bestx, besty, tempUnit, -1, 0, extraDefendValue, False)
                                            newvalue = HexDefendedScore(bestx, besty, -1, -1, 0, 0, False)

                                            tempHexStackPoints = HexDefendImportance(bestx, besty)
                                            oldvalue -= tempHexStackPoints
                                            newvalue -= tempHexStackPoints

                                            If friendlySupplyIdeal.Value(bestx, besty) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                oldvalue += 200
                                            End If
                                            If friendlySupplyIdeal.Value(bestx, besty) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                                oldvalue += 100
                                            End If
                                            If friendlySupplyIdeal.Value(bestx, besty) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                                oldvalue += 50
                                            End If
                                            If friendlySupplyIdeal.Value(bestx, besty) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                oldvalue = oldvalue * 2
                                            End If
                                            If friendlySupplyIdeal.Value(bestx, besty) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                                oldvalue = oldvalue * 1.5
                                            End If
                                            If friendlySupplyIdeal.Value(bestx, besty) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                                oldvalue = oldvalue * 1.25
                                            End If


                                            ' If enemies can reach the target and the unit's hex
                                            ' scores below it, `oldvalue` is replaced by the
                                            ' no-unit score when that score is under 95% of the
                                            ' unit hex's no-unit score.
                                            If EnemyUnitCounter > -1 Then
                                                If BaseEnemyMoveLimit.Value(bestx, besty) > 0 Then
                                                    If currentPriorityHexValue < oldvalue Then
                                                        If newvalue < (newPriorityHexValue * 0.95) Then
                                                            oldvalue = newvalue
                                                        End If
                                                    End If
                                                End If

                                            End If

                                            ' Each unit sharing the same historical near hex cuts
                                            ' the value by 5%. Example: 400 with a count of 2
                                            ' becomes 400 − 40 = 360. `currentPriorityHexValue` is
                                            ' cut only when positive; `oldvalue` always is.
                                            If currentPriorityHexValue > 0 Then
                                                currentPriorityHexValue -= CInt(currentPriorityHexValue / 20 * CountUnitsWithSameHistoricalNearHex(tempUnit, GetRealX(tempX2), tempY2 + Top))
                                            End If

                                            oldvalue -= CInt(oldvalue / 20 * CountUnitsWithSameHistoricalNearHex(tempUnit, GetRealX(bestx), besty + Top))


                                            ' Stack points after the unit arrives scale `oldvalue`
                                            ' in three tiers. Example: 2.5×
                                            ' `VAR_HEX_STACK_REGULAR` falls in the middle tier and
                                            ' multiplies by 2.5 / 3.25, about 0.77.
                                            tempHexStackPoints = ai.game.HandyFunctionsObj.GetHexStackPts(GetRealX(bestx), besty + Top, 0)
                                            tempHexStackPoints += ai.game.HandyFunctionsObj.GetUnitStackPts(tempUnit)

                                            If tempHexStackPoints > ai.VAR_HEX_STACK_REGULAR * 3 Then
                                                oldvalue = oldvalue * tempHexStackPoints / (ai.VAR_HEX_STACK_REGULAR * 9.25)
                                            ElseIf tempHexStackPoints > ai.VAR_HEX_STACK_REGULAR * 2 Then
                                                oldvalue = oldvalue * tempHexStackPoints / (ai.VAR_HEX_STACK_REGULAR * 3.25)
                                            ElseIf tempHexStackPoints > ai.VAR_HEX_STACK_REGULAR Then
                                                oldvalue = oldvalue * tempHexStackPoints / (ai.VAR_HEX_STACK_REGULAR * 1.25)
                                            End If

                                            ' `stimulateAttack` acts as a veto flag: any branch
                                            ' below that sets it to −9999999 blocks this unit.
                                            stimulateAttack = stimulateDefend

                                            ' In `Stance` 3, moving `dist` steps closer to the
                                            ' enemy adds 30 per step and then `dist`/10 of the
                                            ' result. Example: 100 with `dist` 2 becomes 160, then
                                            ' 160 + 32 = 192.
                                            If front.Stance = 3 And FrontArea.Value(bestx, besty) = front.FrontID Then
                                                'If move-to location is deep into enemy territory
                                                dist = enemyDistance.Value(tempX2, tempY2) - enemyDistance.Value(bestx, besty)
                                                If dist > 0 Then
                                                    currentPriorityHexValue += (dist * 30)
                                                    currentPriorityHexValue += CInt(currentPriorityHexValue * dist / 10)
                                                End If
                                            End If

                                            ' In `Stance` 2 without extra incentive, a unit
                                            ' leaving a front-area hex that holds at most one unit
                                            ' can be vetoed using `retreatBackup` values compared
                                            ' with the target.
                                            If extraMoveIncentive < 1 Then
                                                If front.Stance = 2 And FrontArea.Value(tempX2, tempY2) = front.FrontID Then
                                                    If ai.game.Data.MapObj(0).HexObj(GetRealX(tempX2), tempY2 + Top).UnitCounter <= 0 Then
                                                        If retreatBackup.Value(tempX2, tempY2) <> 0 Then
                                                            ' Veto when the current hex's backup value is lower
                                                            ' than the target's and both it and
                                                            ' `LowestRetreatModifierAllowed` are at most 50.
                                                            If retreatBackup.Value(tempX2, tempY2) < retreatBackup.Value(bestx, besty) Then
                                                                If retreatBackup.Value(tempX2, tempY2) <= 50 And LowestRetreatModifierAllowed <= 50 Then 'Uncertain section here
                                                                    stimulateAttack = -9999999
                                                                End If
                                                            Else
                                                                ' Within 25 of the target's value, the same 50
                                                                ' limits apply. The unit is vetoed if it would leave
                                                                ' a `Location` hex for a non-location hex, has
                                                                ' entrenchment of 100 or more, or would leave a
                                                                ' bridge or broken-bridge hex for one without
                                                                ' either.
                                                                If retreatBackup.Value(tempX2, tempY2) - 25 <= retreatBackup.Value(bestx, besty) Then 'dont bother retreating
                                                                    If retreatBackup.Value(tempX2, tempY2) <= 50 And LowestRetreatModifierAllowed <= 50 Then
                                                                        If ai.game.Data.MapObj(0).HexObj(GetRealX(tempX2), tempY2 + Top).Location > -1 And ai.game.Data.MapObj(0).HexObj(GetRealX(bestx), besty + Top).Location = -1 Then
                                                                            stimulateAttack = -9999999
                                                                        End If
                                                                        If ai.game.HandyFunctionsObj.GetAverageEntrench(tempUnit) >= 100 Then
                                                                            stimulateAttack = -9999999
                                                                        End If
                                                                        If (ai.game.HandyFunctionsObj.HasHexBridge(GetRealX(tempX2), tempY2 + Top, 0) Or ai.game.HandyFunctionsObj.HasHexBrokenBridge(GetRealX(tempX2), tempY2 + Top, 0)) And Not (ai.game.HandyFunctionsObj.HasHexBridge(GetRealX(bestx), besty + Top, 0) = True Or ai.game.HandyFunctionsObj.HasHexBrokenBridge(GetRealX(bestx), besty + Top, 0)) Then
                                                                            stimulateAttack = -9999999
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If

                                                End If
                                            End If

                                            ' If the target is not closer to the enemy, the unit's
                                            ' entrenchment above 50 is added to `oldvalue`,
                                            ' weighted by how valuable both hexes are. Example:
                                            ' outside `Stance` 3 with values 300 and 200, the
                                            ' weight is (300 + 200 − 200) / 200 = 1.5;
                                            ' entrenchment 90 gives 40 × 1.5 = +60. In `Stance` 3
                                            ' the divisor is 500 and the cap 1 instead of 2.
                                            If enemyDistance.Value(tempX2, tempY2) <= enemyDistance.Value(bestx, besty) Then
                                                tempEffectiveness = ai.game.HandyFunctionsObj.GetAverageEntrench(tempUnit)

                                                If currentPriorityHexValue > 100 And oldvalue > 100 And tempEffectiveness > 50 Then
                                                    tempEffectiveness -= 50
                                                    If front.Stance = 3 Then
                                                        evalue = CSng((currentPriorityHexValue + oldvalue - 200) / 500)
                                                        If evalue > 1 Then evalue = 1
                                                    Else
                                                        evalue = CSng((currentPriorityHexValue + oldvalue - 200) / 200)
                                                        If evalue > 2 Then evalue = 2
                                                    End If
                                                    oldvalue = oldvalue + CInt(evalue * tempEffectiveness)
                                                End If
                                            End If


                                            ' In `Stance` 2, enemy reach averaged over both hexes
                                            ' and clamped to 0..40 lowers the multiplier for the
                                            ' unit's side by up to 40/120. That takes it from 1
                                            ' down to about 0.667.
                                            Dim enemyDefendBonus As Single = 1
                                            If EnemyUnitCounter > -1 And front.Stance = 2 Then
                                                If BaseEnemyMoveLimit.Value(bestx, besty) > 0 Or BaseEnemyMoveLimit.Value(tempX2, tempY2) > 0 Then
                                                    tempHexStackPointsMax = CInt((BaseEnemyMoveLimit.Value(bestx, besty) + BaseEnemyMoveLimit.Value(tempX2, tempY2)) / 2)
                                                    If tempHexStackPointsMax > 40 Then tempHexStackPointsMax = 40
                                                    If tempHexStackPointsMax < 0 Then tempHexStackPointsMax = 0
                                                    enemyDefendBonus -= CSng(tempHexStackPointsMax / 120)
                                                End If
                                            End If

                                            ' In `Stance` 3 with low enemy reach at the target
                                            ' (below 10), `dist` is 20 per enemy-distance step
                                            ' gained plus the `Advance` difference. The unit's
                                            ' side is boosted by `dist`% scaled by (20 − capped
                                            ' reach)/20. Example: 200 with `dist` 40 and reach 5
                                            ' gives +200 × 0.4 × 0.75 = +60.
                                            If front.Stance = 3 Then
                                                If EnemyUnitCounter > -1 Then
                                                    If BaseEnemyMoveLimit.Value(bestx, besty) < 10 Then
                                                        dist = (enemyDistance.Value(tempX2, tempY2) * 20) - (enemyDistance.Value(bestx, besty) * 20)
                                                        tempHexStackPointsMax = Advance.Value(bestx, besty) - Advance.Value(tempX2, tempY2)
                                                        dist = dist + tempHexStackPointsMax

                                                        If dist > 0 Then
                                                            If EnemyUnitCounter > -1 Then
                                                                tempHexStackPointsMax = BaseEnemyMoveLimit.Value(tempX2, tempY2)
                                                                If tempHexStackPointsMax > 20 Then tempHexStackPointsMax = 20
                                                                currentPriorityHexValue += CInt(currentPriorityHexValue * dist / 100 * (20 - tempHexStackPointsMax) / 20)
                                                            Else
                                                                currentPriorityHexValue += CInt(currentPriorityHexValue * dist / 100)
                                                            End If
                                                        End If
                                                    End If
                                                End If

                                            End If

                                            If stimulateAttack >= 0 Then
                                                ' The unit is picked if its side plus the
                                                ' incentives, times the bonus, matches or beats the
                                                ' target side's value. Note the test adds
                                                ' `stimulateDefend`; the veto is read from
                                                ' `stimulateAttack`.
                                                If (currentPriorityHexValue + stimulateDefend + extraMoveIncentive) * enemyDefendBonus >= oldvalue Then
                                                    DistToMove = tempDist
                                                    UnitToMove = tempUnit
                                                    moveCoord = MoveFromMove(unitIndex).Value(bestx, besty)
                                                    UnitIndexToMove = unitIndex
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                ' A unit counts only if its final cost is under 999, so large entrenchment
                ' additions can leave the hex without a unit.
                If DistToMove < 999 Then 'add one unit to the lsit
                    totalToMove += DistToMove
                    ' The `data` slot stores the front unit index, which the emit loop reads back
                    ' as the index into `MoveCostMove`/`MoveFromMove`.
                    tempUnitList.add(UnitToMove, UnitIndexToMove, -1, -1)
                    tempX2 = ai.game.Data.UnitObj(UnitToMove).X
                    tempY2 = ai.game.Data.UnitObj(UnitToMove).Y
                    ' Unless the path's predecessor at the target is the unit's own hex, its power
                    ' is recorded as leaving its current hex, and later scoring of that hex sees
                    ' it.
                    If Not (GetRealX(moveCoord.x) = tempX2 And moveCoord.y + Top = tempY2) Then
                        tempNewMatrix(GetMatrixX(tempX2), tempY2 - Top) += ai.game.Data.UnitObj(UnitToMove).TempUnitPower
                    End If
                    ' Power is discounted by max(100, 60 + entrenchment)/100 before adding to the
                    ' target's extra defence. Example: power 300 with entrenchment 80 divides by
                    ' 1.4 and adds 214; with entrenchment 30 it adds the full 300.
                    extraDefendValue += CInt(ai.game.Data.UnitObj(UnitToMove).TempUnitPower / (Math.Max(100, 60 + ai.game.HandyFunctionsObj.GetAverageEntrench(UnitToMove)) / 100))

                    somethingToMove = True
                End If

                ' Stops once the unit limit is reached or in `RandomHex` mode, so at most one pass
                ' runs in either case.
                If tempUnitList.counter + 1 >= maxExtraDefendsMove Then
                    somethingToMove = False
                End If
                If RandomHex = True Then
                    somethingToMove = False
                End If
            Loop Until somethingToMove = False

            If tempUnitList.counter > -1 Then 'There is something to move forward

                For i = 0 To tempUnitList.counter
                    tempUnit = tempUnitList.unr(i)
                    ' `DistToMove` is reused here as the unit's front index.
                    DistToMove = tempUnitList.data(i)

                    tempCoordinate.onmap = True
                    tempCoordinate.x = bestx
                    tempCoordinate.y = besty
                    bestx2 = bestx
                    besty2 = besty
                    ' For front-line moves, walks the path back to the first hex affordable this
                    ' turn, as `SetProtectorMove` does, and keeps the full target in
                    ' `bestx2`/`besty2` as the move's `finalTo`.
                    If MoveToFrontline = True Then
                        defendvalue = 0
                        Do While tempCoordinate.onmap And tempCoordinate.x > -1 And tempCoordinate.y > -1 And tempCoordinate.x <= Width And tempCoordinate.y <= Height And defendvalue < 99
                            defendvalue += 1

                            If MoveCostMove(DistToMove).Value(tempCoordinate.x, tempCoordinate.y) > ai.game.HandyFunctionsObj.GetLowestAp(tempUnit, False) Then
                                tempCoordinate = MoveFromMove(DistToMove).Value(tempCoordinate.x, tempCoordinate.y)
                            Else
                                Exit Do
                            End If
                        Loop
                        bestx = tempCoordinate.x
                        besty = tempCoordinate.y
                    End If

                    If tempCoordinate.onmap = True Then
                        tempMove = New AIMove
                        tempMove.UnitAIid = ai.game.Data.UnitObj(tempUnit).AIid
                        tempMove.MoveTo.x = GetRealX(bestx)
                        tempMove.MoveTo.y = besty + Top
                        tempMove.MoveTo.onmap = True
                        If MoveToFrontline = True And bestx2 > -1 Then
                            tempMove.finalTo.x = GetRealX(bestx2)
                            tempMove.finalTo.y = besty2 + Top
                            tempMove.finalTo.onmap = True
                        End If
                        MoveList.AddMove(tempMove)
                    End If

                Next
            Else
                ' With no unit chosen, the hex is recorded so later calls using this `passList` do
                ' not choose it again.
                passList.AddCoord(bestx, besty, 2)
            End If


            ' `Score` is updated only when a move was produced; otherwise it keeps its earlier
            ' value.
            If MoveList.Counter > -1 Then

                ' Stance 2 adds twice the total moving cost and Stance 3 adds it once, so
                ' expensive moves lower the score.
                If front.Stance = 2 Then bestdist += (2 * totalToMove)
                If front.Stance = 3 Then bestdist += (1 * totalToMove)

                ' Large values are compressed. Example: 1000 becomes 200 + √800 × 10 ≈ 483, which
                ' then exceeds 400 and becomes 400 + √83 × 2 ≈ 418.
                If bestdist > 200 Then
                    bestdist = 200 + CInt(Math.Sqrt(bestdist - 200) * 10)
                End If
                If bestdist > 400 Then
                    bestdist = 400 + CInt(Math.Sqrt(bestdist - 400) * 2)

                End If

                ' Example: a compressed value of 100 with `stimulateDefend` 10 gives 500 − 100 −
                ' 20 = 380; +25 gives 405, and ÷5 gives a `Score` of 81.
                Score = 500 - bestdist - (stimulateDefend * 2)
                If Score < 0 Then Score = 0
                Score = Score + 25

                If RandomHex = True Then Score = Score + 75

                Score = CInt(Score / 5)
                If 0 > Score Then Score = 0
            End If
        End If
    End Sub

End Class
