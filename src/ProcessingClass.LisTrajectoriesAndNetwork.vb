' Computes and queries per-hex LIS values on map 0, using LISpoints slots 0 to 5 for hex sides and
' slot 6 for the hex as a whole. LIS_SetNetwork_BACKUP spreads the item weights of each
' current-regime location outward over the hexes that a movement prediction reaches. The
' trajectory functions follow the came-from grid in game.EditObj.TempCameFrom(0) back from a hex
' and return the smallest value found along that chain. LIS_GetUnitBestCoordinate uses those
' values to pick one entry from a candidate list. None of the walkers fill the came-from grid
' themselves, so their results depend on whatever it currently holds. A non-calibration network
' pass stores its result in LIStotalHistory, and a later calibration pass reads that back through
' LIS_GetLowestPotentialPointsOnTrajectory to cap what it spreads.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System

Partial Public Class ProcessingClass


    ''' <summary>
    ''' Picks the entry of CL with the highest data2 whose LIS value is at least lisPtsNeeded,
    ''' breaking ties on data2 by the larger LIS value. The LIS value is either the hex's own
    ''' LISpoints(6) or, with lowestOnTrajectCheck, the lowest value on the trajectory towards
    ''' (shqX, shqY). Returns an off-map coordinate (-1, -1) when nothing qualifies.
    ''' </summary>
    Function LIS_GetUnitBestCoordinate(ByVal CL As CoordList, ByVal lisPtsNeeded As Integer, Optional ByVal lowestOnTrajectCheck As Boolean = False, Optional ByVal shqX As Integer = -1, Optional ByVal shqY As Integer = -1) As Coordinate
        Dim result As Coordinate

        Dim isFirstChoice As Boolean = True
        Dim nr As Integer
        Dim weight1, ly, weight2, weight3 As Integer
        Dim bestHasAirBridge As Integer
        Dim bestWeight1 As Integer = 9999999
        Dim bestWeight2 As Integer = 0
        Dim bestWeight3 As Integer = 0
        Dim hasAirBridge As Boolean

        ' The not-found result; onmap is set True only when a candidate is actually chosen.
        result.x = -1
        result.y = -1
        result.onmap = False

        ' A demand of zero or less is treated as 1, so a hex with no LIS points can never be
        ' chosen.
        If lisPtsNeeded < 1 Then
            lisPtsNeeded = 1
        End If

        If game.EventRelatedObj.Helper_AirEnabled = True Then
            hasAirBridge = True
        End If

        ' A missing list returns the off-map result rather than failing on CL.counter.
        If IsNothing(CL) = True Then
            Return result
        End If

        ' The trajectory check is skipped for AI regimes, which always use the simpler per-hex
        ' test below.
        If lowestOnTrajectCheck = True Then
            If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                lowestOnTrajectCheck = False
            End If
        End If

        ' Because bestWeight2 starts at 0 and bestWeight3 at 0, entries with negative data2 never
        ' win here, and entries with data2 = 0 win only if none with positive data2 qualifies
        ' first. And binds tighter than Or, so the condition reads data2 > best Or (data2 = best
        ' And points > best points). Example: entries (data2 3, pts 5) and (data2 3, pts 8) with
        ' lisPtsNeeded 4 give the second one.
        If lowestOnTrajectCheck = False Then
            For nr = 0 To CL.counter
                If game.Data.MapObj(0).HexObj(CL.coord(nr).x, CL.coord(nr).y).LISpoints(6) >= lisPtsNeeded AndAlso _
                        (CL.coord(nr).data2 > bestWeight2 Or CL.coord(nr).data2 = bestWeight2 And game.Data.MapObj(0).HexObj(CL.coord(nr).x, CL.coord(nr).y).LISpoints(6) > bestWeight3) Then
                    bestWeight1 = CL.coord(nr).data1
                    bestWeight2 = CL.coord(nr).data2
                    bestWeight3 = game.Data.MapObj(0).HexObj(CL.coord(nr).x, CL.coord(nr).y).LISpoints(6)
                    result = CL.coord(nr)
                    result.onmap = True
                End If
            Next nr
            ' Fallback when the full demand cannot be met: any hex with at least 1 point, choosing
            ' the lowest data1. bestWeight1 is still 9999999 here, and the strict < keeps the
            ' first entry on ties.
            If result.onmap = False And lisPtsNeeded > 1 Then
                For nr = 0 To CL.counter
                    If game.Data.MapObj(0).HexObj(CL.coord(nr).x, CL.coord(nr).y).LISpoints(6) >= 1 And CL.coord(nr).data1 < bestWeight1 Then
                        bestWeight1 = CL.coord(nr).data1
                        result = CL.coord(nr)
                        result.onmap = True
                    End If
                Next nr
            End If
        Else
            For nr = 0 To CL.counter
                ' With verifyTargetReached True, a trajectory that does not end at (shqX, shqY)
                ' gives -1, so that candidate fails the >= lisPtsNeeded test.
                ly = LIS_GetLowestPointsOnTrajectory(CL.coord(nr).x, CL.coord(nr).y, shqX, shqY, True)
                ' The third Or term lets any later qualifying entry with data2 > 0 replace a
                ' current best whose path includes an air bridge, even if its data2 is lower.
                ' Example: best has data2 5 and an air bridge; a later entry with data2 2 and ly 3
                ' (need 2) takes over, and the flag is then recomputed for it.
                If ly >= lisPtsNeeded AndAlso (CL.coord(nr).data2 > bestWeight2 Or CL.coord(nr).data2 = bestWeight2 And ly > bestWeight3 Or ly > 0 And CL.coord(nr).data2 > 0 And bestHasAirBridge = 1) Then
                    bestWeight1 = CL.coord(nr).data1
                    bestWeight2 = CL.coord(nr).data2
                    bestWeight3 = ly
                    bestHasAirBridge = 0
                    ' An air bridge for the chosen hex is recognised by TempCameFrom data2 lying
                    ' between 1 and 998.
                    If game.EditObj.TempCameFrom(0).Value(CL.coord(nr).x, CL.coord(nr).y).data2 > 0 AndAlso game.EditObj.TempCameFrom(0).Value(CL.coord(nr).x, CL.coord(nr).y).data2 < 999 Then
                        bestHasAirBridge = 1
                    End If
                    result = CL.coord(nr)
                    result.onmap = True
                End If
            Next nr
            ' Fallback with the demand lowered to 1. It still ranks by data2, then trajectory
            ' value, unlike the per-hex fallback, which ranks by data1.
            If result.onmap = False And lisPtsNeeded > 1 Then
                For nr = 0 To CL.counter
                    ly = LIS_GetLowestPointsOnTrajectory(CL.coord(nr).x, CL.coord(nr).y, shqX, shqY, True)
                    If ly >= 1 AndAlso (CL.coord(nr).data2 > bestWeight2 Or CL.coord(nr).data2 = bestWeight2 And ly > bestWeight3) Then
                        bestWeight1 = CL.coord(nr).data1
                        bestWeight2 = CL.coord(nr).data2
                        bestWeight3 = ly
                        result = CL.coord(nr)
                        result.onmap = True
                    End If
                Next nr
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Follows the came-from links from (ox, oy) until a link is off map, and returns the smallest
    ''' LIS value met. For each step that value is taken from the current hex's side facing its
    ''' predecessor, the predecessor's opposite side and the predecessor's slot 6, plus the origin's
    ''' slot 6 on the first step. Example: origin slot 6 = 12; step 1 sides 9 and 7, predecessor
    ''' slot 6 = 15; step 2 sides 7 and 7, next slot 6 = 20: the result is 7.
    ''' </summary>
    Function LIS_GetLowestPointsOnTrajectory(ByVal ox As Integer, ByVal oy As Integer, ByVal tarX As Integer, ByVal tarY As Integer, Optional ByVal verifyTargetReached As Boolean = False) As Integer
        Dim u, u2 As Coordinate
        Dim isFirstPoint As Boolean = True
        Dim weight1, weight2 As Integer
        Dim bestWeight1 As Integer = 9999999
        Dim hasTargetBeenReached As Boolean = False


        u.x = ox
        u.y = oy
        u.onmap = True

        While u.onmap = True
            ' The link read here is the predecessor of u; an off-map link marks the start of the
            ' chain and ends the walk.
            u2 = game.EditObj.TempCameFrom(0).Value(u.x, u.y)
            If u2.onmap = True Then
                Dim f1, f2, heading As Integer
                Dim hasAirBridge As Boolean = False

                ' HexFacing returns 1 to 6 for adjacent hexes, so f1 is the 0-based side of u
                ' towards u2, and f2 = (f1 + 3) mod 6 is the facing side of u2. Example: f1 = 4
                ' gives f2 = 7 - 6 = 1.
                f1 = game.HandyFunctionsObj.HexFacing(u.x, u.y, 0, u2.x, u2.y, 0) - 1
                If f1 >= 0 And f1 <= 5 Then
                    f2 = f1 + 3
                    If f2 > 5 Then
                        f2 = f2 - 6
                    End If
                Else
                    ' A facing outside 0 to 5 is treated as a non-adjacent air bridge step; its
                    ' value comes from Air_getLisFromAirBridge instead of the side slots, which
                    ' are skipped below.
                    hasAirBridge = True
                    heading = game.HandyFunctionsObj.Air_getLisFromAirBridge(u2.x, u2.y, u.x, u.y)
                    If heading < bestWeight1 Then bestWeight1 = heading
                End If

                ' The origin's own slot 6 counts only once, before the walk moves on from it.
                If isFirstPoint = True And game.Data.MapObj(0).HexObj(u.x, u.y).LISpoints(6) < bestWeight1 Then
                    bestWeight1 = game.Data.MapObj(0).HexObj(u.x, u.y).LISpoints(6)
                End If
                If Not hasAirBridge Then
                    If game.Data.MapObj(0).HexObj(u.x, u.y).LISpoints(f1) < bestWeight1 Then
                        bestWeight1 = game.Data.MapObj(0).HexObj(u.x, u.y).LISpoints(f1)
                    End If
                    If game.Data.MapObj(0).HexObj(u2.x, u2.y).LISpoints(f2) < bestWeight1 Then
                        bestWeight1 = game.Data.MapObj(0).HexObj(u2.x, u2.y).LISpoints(f2)
                    End If
                End If
                ' The predecessor's slot 6 is checked for every step, including air bridge steps.
                If game.Data.MapObj(0).HexObj(u2.x, u2.y).LISpoints(6) < bestWeight1 Then
                    bestWeight1 = game.Data.MapObj(0).HexObj(u2.x, u2.y).LISpoints(6)
                End If
                isFirstPoint = False
                u = u2
                ' The target may be any hex on the chain, not only its last one.
                If u.x = tarX And u.y = tarY Then
                    hasTargetBeenReached = True
                End If
            Else
                ' Also covers an origin that is itself the target and has no predecessor.
                If u.x = tarX And u.y = tarY Then
                    hasTargetBeenReached = True
                End If
                ' An origin with no link at all returns its own slot 6, which overrides the
                ' 9999999 start value.
                If ox = u.x And oy = u.y And isFirstPoint = True Then
                    bestWeight1 = game.Data.MapObj(0).HexObj(u.x, u.y).LISpoints(6)
                End If

                Exit While
            End If
        End While

        ' A walk that found no value at all leaves the 9999999 start value, which is reported as
        ' 0.
        If bestWeight1 >= 999999 Then
            bestWeight1 = 0
        End If

        ' Target verification overrides any value with -1, which callers treat as failing every
        ' positive demand.
        If verifyTargetReached = True AndAlso hasTargetBeenReached = False Then
            bestWeight1 = -1
        End If

        Return bestWeight1
    End Function

    ''' <summary>
    ''' Returns True as soon as any step on the came-from chain from (ox, oy) has a facing outside 0
    ''' to 5, the same air bridge test used in LIS_GetLowestPointsOnTrajectory, and False once the
    ''' chain ends without one.
    ''' </summary>
    Function LIS_HasAirBridgeOnTrajectory(ByVal ox As Integer, ByVal oy As Integer, ByVal tarX As Integer, ByVal tarY As Integer, Optional ByVal verifyTargetReached As Boolean = False) As Boolean
        Dim u, u2 As Coordinate
        Dim isFirstPoint As Boolean = True
        Dim weight1, weight2 As Integer
        Dim bestWeight1 As Integer = 9999999
        Dim hasTargetBeenReached As Boolean = False

        u.x = ox
        u.y = oy
        u.onmap = True

        While u.onmap = True
            u2 = game.EditObj.TempCameFrom(0).Value(u.x, u.y)
            If u2.onmap = True Then
                Dim f1 As Integer = game.HandyFunctionsObj.HexFacing(u.x, u.y, 0, u2.x, u2.y, 0) - 1
                If f1 >= 0 And f1 <= 5 Then
                Else
                    Return True
                End If
                u = u2
            Else
                Exit While
            End If
        End While

        Return False
    End Function

    ''' <summary>
    ''' Returns True for item numbers 16 to 20 and 22, and False for everything else, including 21.
    ''' </summary>
    Function IsItemMaximizer(ByVal itemNr As Integer) As Boolean
        If itemNr >= 16 And itemNr <= 20 Then
            Return True
        ElseIf itemNr = 22 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Walks the same came-from chain as LIS_GetLowestPointsOnTrajectory, but each candidate value
    ''' is LIShistory plus LISpoints for the same slot, and there is no air bridge branch. Example:
    ''' sides 4 + 6 and 3 + 5 with hex values 20 and 18 give 8. An origin without a link yields 0,
    ''' because the start value is never replaced.
    ''' </summary>
    Function LIS_GetLowestTotalHistoryTrajectory(ByVal ox As Integer, ByVal oy As Integer) As Integer
        Dim u, u2 As Coordinate
        Dim isFirstPoint As Boolean = True
        Dim bestWeight As Integer = 9999999
        Dim weight1, weight2 As Integer

        u.x = ox
        u.y = oy
        u.onmap = True

        While u.onmap = True
            u2 = game.EditObj.TempCameFrom(0).Value(u.x, u.y)
            If u2.onmap = True Then
                Dim f1, f2 As Integer
                f1 = game.HandyFunctionsObj.HexFacing(u.x, u.y, 0, u2.x, u2.y, 0) - 1
                f2 = f1 + 3
                If f2 > 5 Then
                    f2 = f2 - 6
                End If
                ' The origin's combined slot 6 counts only on the first step, as in the points
                ' walk.
                If isFirstPoint = True Then
                    weight1 = game.Data.MapObj(0).HexObj(u.x, u.y).LIShistory(6) + game.Data.MapObj(0).HexObj(u.x, u.y).LISpoints(6)
                    If weight1 < bestWeight Then
                        bestWeight = weight1
                    End If
                End If
                weight1 = game.Data.MapObj(0).HexObj(u.x, u.y).LIShistory(f1) + game.Data.MapObj(0).HexObj(u.x, u.y).LISpoints(f1)
                If weight1 < bestWeight Then
                    bestWeight = weight1
                End If
                weight1 = game.Data.MapObj(0).HexObj(u2.x, u2.y).LIShistory(f2) + game.Data.MapObj(0).HexObj(u2.x, u2.y).LISpoints(f2)
                If weight1 < bestWeight Then
                    bestWeight = weight1
                End If
                weight1 = game.Data.MapObj(0).HexObj(u2.x, u2.y).LIShistory(6) + game.Data.MapObj(0).HexObj(u2.x, u2.y).LISpoints(6)
                If weight1 < bestWeight Then
                    bestWeight = weight1
                End If
                isFirstPoint = False
                u = u2
            Else
                Exit While
            End If
        End While

        ' The untouched 9999999 start value is reported as 0.
        If bestWeight >= 999999 Then
            bestWeight = 0
        End If

        Return bestWeight
    End Function

    ''' <summary>
    ''' Same chain walk, taking the minimum of LIStotalHistory minus LIShistory per slot, which can
    ''' be negative. The start value is never reset here, so an origin with no link returns 9999999.
    ''' In the calibration pass that leaves the spread value uncapped.
    ''' </summary>
    Function LIS_GetLowestPotentialPointsOnTrajectory(ByVal ox As Integer, ByVal oy As Integer) As Integer
        Dim u, u2 As Coordinate
        Dim isFirstPoint As Boolean = True
        Dim bestWeight As Integer = 9999999
        Dim weight1, weight2 As Integer

        u.x = ox
        u.y = oy
        u.onmap = True

        While u.onmap = True
            u2 = game.EditObj.TempCameFrom(0).Value(u.x, u.y)
            If u2.onmap = True Then
                Dim f1, f2 As Integer
                f1 = game.HandyFunctionsObj.HexFacing(u.x, u.y, 0, u2.x, u2.y, 0) - 1
                f2 = f1 + 3
                If f2 > 5 Then
                    f2 = f2 - 6
                End If
                If isFirstPoint = True Then
                    weight1 = game.Data.MapObj(0).HexObj(u.x, u.y).LIStotalHistory(6) - game.Data.MapObj(0).HexObj(u.x, u.y).LIShistory(6)
                    If weight1 < bestWeight Then
                        bestWeight = weight1
                    End If
                End If
                weight1 = game.Data.MapObj(0).HexObj(u.x, u.y).LIStotalHistory(f1) - game.Data.MapObj(0).HexObj(u.x, u.y).LIShistory(f1)
                If weight1 < bestWeight Then
                    bestWeight = weight1
                End If
                weight1 = game.Data.MapObj(0).HexObj(u2.x, u2.y).LIStotalHistory(f2) - game.Data.MapObj(0).HexObj(u2.x, u2.y).LIShistory(f2)
                If weight1 < bestWeight Then
                    bestWeight = weight1
                End If
                weight1 = game.Data.MapObj(0).HexObj(u2.x, u2.y).LIStotalHistory(6) - game.Data.MapObj(0).HexObj(u2.x, u2.y).LIShistory(6)
                If weight1 < bestWeight Then
                    bestWeight = weight1
                End If
                isFirstPoint = False
                u = u2
            Else
                Exit While
            End If
        End While

        ' The minimum found, or 9999999 when no step was taken.
        Return bestWeight
    End Function

    Sub LIS_SetNetwork(ByVal isCalibrationCall As Boolean, Optional ByVal isPreview As Boolean = False, Optional ByVal onlyForAssetID As Integer = -1)
    End Sub

    ''' <summary>
    ''' Rebuilds the LIS network on map 0 for the regime whose turn it is. A calibration call first
    ''' rescales every location's weights so that its total matches the slot 6 value it had before,
    ''' and caps each hex by the remaining potential along its trajectory. A normal call starts from
    ''' zero and ends by recording the result in LIStotalHistory.
    ''' </summary>
    Sub LIS_SetNetwork_BACKUP(ByVal isCalibrationCall As Boolean)
        Dim CL As CoordList
        Dim i, f1, f2, hexNr, h, x, y, f3, f4, af, freeAP, c, nr, maxCalibration, currentCalibration, oldBestFreeAPhexNr, oldBestFreeAPhexDir, oldBestFreeAPmaxRange As Integer
        Dim f3V As Boolean
        Dim heading, facing As Integer
        Dim isFacility As Boolean
        Dim item As Integer
        Dim aip As Integer
        Dim ux As Coordinate
        ' Both string lists are looked up through rule variables; itemList rows supply the item id
        ' in column 0, the facing in column 2 and the item type in column 4.
        Dim itemList As Integer = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(405))
        Dim man As Integer = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(404))
        Dim AssetID, ax, ay, aop As Integer
        Dim aped As Coordinate
        Dim aList As CoordList
        Dim listLISpoints, ts2, ts3, uleNr, calibratedLIS As Integer
        Dim ulx, uly, itemNr As Integer
        Dim itemType, hx, hy, usedAP As Integer
        Dim aFacingSide As Boolean = False
        Dim uq, uq2 As Coordinate
        Dim tempMinCalibratedLIS, ueNr, g, ir, dir2, oldFromFacing, newToFacing, newFromFacing As Integer
        Dim removeAP As Boolean = False
        Dim rav, rmp, c2x, ufn, ufn2, rcx As Coordinate
        Dim rca, rc, oldFromInTarget As Integer
        Dim rmpCL As CoordList
        Dim fromA As Integer
        Dim dir3 As Integer

        ' Calibration keeps the previous points in tempOldLISpoints for the percentage below and
        ' clears only LISpoints. LIShistory and LIStotalHistory are kept for
        ' LIS_GetLowestPotentialPointsOnTrajectory.
        If isCalibrationCall = True Then
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    For f1 = 0 To 8
                        game.Data.MapObj(0).HexObj(x, y).tempOldLISpoints(f1) = game.Data.MapObj(0).HexObj(x, y).LISpoints(f1)
                        game.Data.MapObj(0).HexObj(x, y).LISpoints(f1) = 0
                    Next f1
                Next y
            Next x
        Else
            ' A normal call resets every LIS array on every hex, slots 0 to 8.
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    For f1 = 0 To 8
                        game.Data.MapObj(0).HexObj(x, y).tempOldLISpoints(f1) = 0
                        game.Data.MapObj(0).HexObj(x, y).LIShistory(f1) = 0
                        game.Data.MapObj(0).HexObj(x, y).LISpoints(f1) = 0
                        game.Data.MapObj(0).HexObj(x, y).LIStotalHistory(f1) = 0
                        game.Data.MapObj(0).HexObj(x, y).LISorganic(f1) = 0
                        game.Data.MapObj(0).HexObj(x, y).LISorganicPercentage(f1) = 0
                    Next f1
                Next y
            Next x
        End If


        ' Only locations standing on a hex owned by the current-turn regime and holding a
        ' non-empty tempLIS list contribute.
        For nr = 0 To game.Data.LocCounter
            x = game.Data.LocObj(nr).X
            y = game.Data.LocObj(nr).Y
            isFacility = False
            If game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn Then
                If IsNothing(game.Data.LocObj(nr).tempLIS) = False AndAlso game.Data.LocObj(nr).tempLIS.Counter > -1 Then
                    isFacility = True
                End If
            End If
            If isFacility = True Then
                Dim calcPercent As Integer = 100
                ' In calibration, the weights that will actually be spread (positive weight with
                ' positive free AP) are summed. calcPercent then scales them to the hex's old slot
                ' 6. Example: old value 60 and sum 80 give floor(6000 / 80) = 75, so a weight of
                ' 40 becomes 30.
                If isCalibrationCall = True Then
                    currentCalibration = 0
                    For i = 0 To game.Data.StringListObj(itemList).Length
                        item = Val(game.Data.StringListObj(itemList).Data(i, 0))
                        itemType = Val(game.Data.StringListObj(itemList).Data(i, 4))
                        facing = Val(game.Data.StringListObj(itemList).Data(i, 2))

                        hexNr = game.Data.LocObj(nr).tempLIS.FindNr(item, -1, -1, -1, -1, -1)
                        f1 = 0
                        If hexNr > -1 Then
                            f1 = game.Data.LocObj(nr).tempLIS.Weight(hexNr)
                        End If
                        If f1 > 0 Then
                            hexNr = game.Data.LocObj(nr).tempLISfreeAP.FindNr(item, -1, -1, -1, -1, -1)
                            freeAP = 0
                            If hexNr > -1 Then
                                freeAP = game.Data.LocObj(nr).tempLISfreeAP.Weight(hexNr)
                            End If
                            If freeAP > 0 Then
                                currentCalibration = currentCalibration + f1
                            End If
                        End If
                    Next i
                    ' A zero sum keeps calcPercent at 100, which also avoids dividing by zero.
                    If currentCalibration > 0 Then
                        hexNr = game.Data.MapObj(0).HexObj(game.Data.LocObj(nr).X, game.Data.LocObj(nr).Y).tempOldLISpoints(6)
                        calcPercent = Math.Floor((hexNr * 100) / currentCalibration)
                    End If
                End If

                For i = 0 To game.Data.StringListObj(itemList).Length
                    item = Val(game.Data.StringListObj(itemList).Data(i, 0))
                    itemType = Val(game.Data.StringListObj(itemList).Data(i, 4))
                    facing = Val(game.Data.StringListObj(itemList).Data(i, 2))

                    hexNr = game.Data.LocObj(nr).tempLIS.FindNr(item, -1, -1, -1, -1, -1)
                    f1 = 0
                    If hexNr > -1 Then
                        ' Weights are scaled and floored, so small weights can drop to 0 and are
                        ' then skipped.
                        f1 = Math.Floor(game.Data.LocObj(nr).tempLIS.Weight(hexNr) * calcPercent / 100)
                    End If
                    If f1 > 0 Then
                        hexNr = game.Data.LocObj(nr).tempLISfreeAP.FindNr(item, -1, -1, -1, -1, -1)
                        freeAP = 0
                        If hexNr > -1 Then
                            freeAP = game.Data.LocObj(nr).tempLISfreeAP.Weight(hexNr)
                        End If
                        If freeAP > 0 Then
                            ' The location's own hex receives the full scaled weight in slot 6.
                            game.Data.MapObj(0).HexObj(x, y).LISpoints(6) += f1

                            ' The prediction is run from the location with freeAP * 2 passed in,
                            ' and the reached hexes are then read through TempCameFrom and
                            ' TempValue, which are taken as describing this prediction.
                            CL = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, itemType, facing, freeAP * 2, x, y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, True, True, False, False, 0, 1.0F, 0, 0, False, 0)

                            For h = 0 To CL.counter
                                If CL.coord(h).onmap = True Then
                                    hx = CL.coord(h).x
                                    hy = CL.coord(h).y
                                    ' Only reached hexes that have a predecessor and a cost below
                                    ' 9999 receive points; this excludes the starting hex.
                                    If game.EditObj.TempCameFrom(0).Value(hx, hy).onmap = True And game.EditObj.TempValue(0).Value(hx, hy) < 9999 Then
                                        c2x = game.EditObj.TempCameFrom(0).Value(hx, hy)
                                        f2 = game.HandyFunctionsObj.HexFacing(c2x.x, c2x.y, 0, hx, hy, 0) - 1
                                        f4 = f2 + 3
                                        If f4 > 5 Then
                                            f4 = f4 - 6
                                        End If

                                        usedAP = game.EditObj.TempValue(0).Value(hx, hy)

                                        ' Points taper linearly once the cost passes freeAP and
                                        ' reach 0 at twice freeAP. Example: f1 = 50, freeAP = 10,
                                        ' usedAP = 15 gives 50 * (5 / 10) = 25. The / is floating
                                        ' division, and the result is converted when stored in the
                                        ' Integer ay.
                                        If usedAP > freeAP Then
                                            ay = f1 * ((freeAP - (usedAP - freeAP)) / freeAP)
                                        Else
                                            ay = f1
                                        End If
                                        ' In calibration, a hex never receives more than the
                                        ' lowest remaining potential on its trajectory.
                                        If isCalibrationCall = True Then
                                            aip = LIS_GetLowestPotentialPointsOnTrajectory(hx, hy)
                                            If ay > aip Then
                                                ay = aip
                                            End If
                                        End If

                                        If 0 = 1 AndAlso isCalibrationCall = False Then
                                            'correct weights depending on calibrations
                                            rca = 0
                                            newFromFacing = 0
                                            oldFromInTarget = 0
                                            calibratedLIS = 0

                                            If game.Data.Turn = 2 Then
                                                rca = rca
                                            End If

                                            rav.onmap = True
                                            rav.x = c2x.x
                                            rav.y = c2x.y

                                            'get calibration value
                                            While rav.onmap = True
                                                oldFromInTarget = 0

                                                For g = 1 To 6
                                                    If game.Data.MapObj(0).HexObj(rav.x, rav.y).RoadType(g - 1) > -1 Then
                                                        rmp = game.HandyFunctionsObj.HexNeighbour(rav.x, rav.y, 0, g)
                                                        If rmp.onmap = True AndAlso game.EditObj.TempValue(0).Value(rmp.x, rmp.y) < 9999 Then
                                                            newFromFacing = g - 1 + 3
                                                            If newFromFacing > 5 Then
                                                                newFromFacing = newFromFacing - 6
                                                            End If
                                                            If game.Data.MapObj(0).HexObj(rmp.x, rmp.y).RoadType(newFromFacing) > -1 Then
                                                                oldFromInTarget = oldFromInTarget + 1
                                                            End If
                                                        End If
                                                    End If
                                                Next g

                                                If 0 = 1 AndAlso isCalibrationCall = False Then
                                                    rc = 0
                                                    rmp = game.EditObj.TempCameFrom(0).Value(rav.x, rav.y)
                                                    rmpCL = New CoordList()
                                                    If rmp.onmap = True Then

                                                        '------ is left or right of target facing ----
                                                        For g = 1 To 6
                                                            ufn = game.HandyFunctionsObj.HexNeighbour(rav.x, rav.y, 0, g)
                                                            If ufn.onmap = True AndAlso (Not (ufn.x = rav.x And ufn.y = rav.y) And Not (ufn.x = rmp.x And ufn.y = rmp.y)) AndAlso (game.EditObj.TempCameFrom(0).Value(ufn.x, ufn.y).onmap And Not (game.EditObj.TempCameFrom(0).Value(ufn.x, ufn.y).x = rav.x And game.EditObj.TempCameFrom(0).Value(ufn.x, ufn.y).y = rav.y)) Then
                                                                newFromFacing = g + 3
                                                                If newFromFacing > 6 Then
                                                                    newFromFacing = newFromFacing - 6
                                                                End If
                                                                f3 = 0
                                                                If game.Data.MapObj(0).HexObj(ufn.x, ufn.y).RoadType(newFromFacing - 1) > -1 AndAlso game.Data.MapObj(0).HexObj(rav.x, rav.y).RoadType(g - 1) > -1 Then
                                                                    rc = rc + 1
                                                                    'found left or right facing neighbour
                                                                    For ir = 1 To 6
                                                                        ufn2 = game.HandyFunctionsObj.HexNeighbour(ufn.x, ufn.y, 0, ir)
                                                                        If ufn2.onmap = True Then
                                                                            dir3 = ir + 3
                                                                            If dir3 > 6 Then
                                                                                dir3 = dir3 - 6
                                                                            End If
                                                                            If game.Data.MapObj(0).HexObj(ufn2.x, ufn2.y).RoadType(dir3 - 1) > -1 AndAlso game.Data.MapObj(0).HexObj(ufn.x, ufn.y).RoadType(ir - 1) > -1 Then
                                                                                f3 = f3 + 1
                                                                            End If
                                                                        End If
                                                                    Next ir
                                                                    rmpCL.AddCoord(ufn.x, ufn.y, 0, g, f3)
                                                                End If
                                                            End If
                                                        Next g

                                                        If rc > 0 Then
                                                            For c = 0 To rmpCL.counter
                                                                ufn.x = rmpCL.coord(c).x
                                                                ufn.y = rmpCL.coord(c).y
                                                                ufn.onmap = True
                                                                g = rmpCL.coord(c).data1
                                                                f3 = rmpCL.coord(c).data2

                                                                dir3 = g + 3
                                                                If dir3 > 6 Then
                                                                    dir3 = dir3 - 6
                                                                    fromA = game.EditObj.TempValue(0).Value(ufn.x, ufn.y)
                                                                    listLISpoints = game.Data.MapObj(0).HexObj(ufn.x, ufn.y).LISpoints(6)
                                                                End If
                                                                rcx = game.HandyFunctionsObj.MoveApCostPreview2(ufn.x, ufn.y, game.Data.Turn, itemType, facing, ufn.x, ufn.y, 0, rav.x, rav.y, 0, True, False, False, False, False, False, False, False, False, 0, False, False, False, False, -1, 0, -1, 0, 0, -1, True, True, False, False, 0, 1.0F, 0, 0)

                                                                If fromA + rcx.x <= freeAP * 2 Then
                                                                    If fromA + rcx.x > freeAP Then
                                                                        ts3 = listLISpoints * ((freeAP - (fromA + rcx.x - freeAP)) / freeAP)
                                                                    Else
                                                                        ts3 = listLISpoints
                                                                    End If
                                                                    ts3 = Math.Floor(ts3 / (rmpCL.counter + 1))
                                                                    'basic ap
                                                                    If ts3 > 0 Then
                                                                        calibratedLIS = calibratedLIS + ts3
                                                                    End If
                                                                End If
                                                            Next c
                                                        End If
                                                    End If
                                                End If
                                                rav = game.EditObj.TempCameFrom(0).Value(rav.x, rav.y)

                                                If rav.onmap = True Then
                                                    If oldFromInTarget > 2 Then
                                                        rca = rca + oldFromInTarget - 2
                                                    End If
                                                Else
                                                    If oldFromInTarget > 1 Then
                                                        rca = rca + oldFromInTarget - 1
                                                    End If
                                                End If
                                            End While

                                            If rca > 0 Then
                                                For newFromFacing = 1 To rca
                                                    'Runde abrunden: 1 --> 0
                                                    ay = Math.Floor(ay / 2)
                                                Next newFromFacing
                                            End If
                                            ay = ay + calibratedLIS
                                        End If

                                        ' The value is added to the predecessor's side towards
                                        ' this hex, to this hex's opposite side and to this hex's
                                        ' slot 6, so the trajectory walkers later find it on both
                                        ' ends of the link.
                                        game.Data.MapObj(0).HexObj(c2x.x, c2x.y).LISpoints(f2) += ay
                                        game.Data.MapObj(0).HexObj(hx, hy).LISpoints(f4) += ay
                                        game.Data.MapObj(0).HexObj(hx, hy).LISpoints(6) += ay

                                    End If
                                End If
                            Next h
                        End If
                    End If
                Next i
            End If
        Next nr
        ' Joins adjacent hexes that both carry points and share a road on both facing sides but
        ' have no side value yet. Both sides get the smaller slot 6 value; for example, 30 and 18
        ' give 18. When the pair is visited again from the other hex, its sides are already
        ' nonzero, so it is set only once.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(x, y).LISpoints(6) > 0 Then
                    For i = 0 To 5
                        uq = game.HandyFunctionsObj.HexNeighbour(x, y, 0, i + 1)
                        If uq.onmap = True AndAlso game.Data.MapObj(0).HexObj(uq.x, uq.y).LISpoints(6) > 0 Then
                            f1 = game.HandyFunctionsObj.HexFacing(x, y, 0, uq.x, uq.y, 0) - 1
                            f2 = f1 + 3
                            If f2 > 5 Then
                                f2 = f2 - 6
                            End If
                            If game.Data.MapObj(0).HexObj(uq.x, uq.y).LISpoints(f2) = 0 And _
                                    game.Data.MapObj(0).HexObj(x, y).LISpoints(f1) = 0 AndAlso _
                                    game.Data.MapObj(0).HexObj(uq.x, uq.y).RoadType(f2) > -1 And _
                                    game.Data.MapObj(0).HexObj(x, y).RoadType(f1) > -1 Then
                                ts2 = Math.Min(game.Data.MapObj(0).HexObj(uq.x, uq.y).LISpoints(6), game.Data.MapObj(0).HexObj(x, y).LISpoints(6))
                                game.Data.MapObj(0).HexObj(uq.x, uq.y).LISpoints(f2) = ts2
                                game.Data.MapObj(0).HexObj(x, y).LISpoints(f1) = ts2
                            End If
                        End If
                    Next i
                End If
            Next y
        Next x

        ' Only a normal pass records its result as LIStotalHistory, including slots 7 and 8, for
        ' later calibration calls.
        If isCalibrationCall = False Then
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    For f1 = 0 To 8
                        game.Data.MapObj(0).HexObj(x, y).LIStotalHistory(f1) = game.Data.MapObj(0).HexObj(x, y).LISpoints(f1)
                    Next f1
                Next y
            Next x
        End If
    End Sub


End Class
