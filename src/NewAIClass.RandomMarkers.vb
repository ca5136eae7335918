' Three pickers each take a SimpleList of candidates and return either a weighted random choice or
' a filtered list. GetRandomAttackMarkers adds each eligible tlist entry as several identical
' copies, with more copies the nearer it is to supply or the higher its bottleneck value. It then
' sorts the copies, draws one slot among the first eleven, and returns every windowed copy that
' shares the drawn Data3/Data4 pair. GetRandomBottleneckMarkers keeps entries whose bottleneck
' value beats a random threshold and weights them by move cost over bottleneck value.
' ReturnShockAndAweMarker uses trnd to choose a MarkerList entry matched in ArtMarkerList and
' AirMarkerList, then randomly picks one tMarkerlist entry for it. All three read class state
' (MoveMatrix, MoveMatrixUnit, BottleNeckMatrix and the marker lists) without writing to it.
Option Strict Off
Option Explicit On
Imports System.Math

Partial Public Class NewAIClass
    ''' <summary>
    ''' GetRandomAttackMarkers never reads this field, because its parameter of the same name hides
    ''' it inside that function, so callers must pass the value explicitly.
    ''' </summary>
    Public AverageSupplyPercentage As Integer
    ''' <summary>
    ''' Returns tlist indexes, possibly repeated, for one randomly drawn target. Only entries with
    ''' Weight 1 and Data3 above -1 take part. Data1/Data2 index MoveMatrix and BottleNeckMatrix,
    ''' while Data3/Data4 go to DistanceFromSuppliedHex and form the pair the draw groups by.
    ''' </summary>
    Function GetRandomAttackMarkers(ByVal movematrixnr As Integer, ByVal tlist As SimpleList, ByVal AverageSupplyPercentage As Integer) As SimpleList
        Dim unitslot, b As Integer
        Dim tArmorList, tTargetList As SimpleList
        Dim i, i2 As Integer
        ' A slot of -1 ends the method at once with a new empty list; otherwise the slot is not
        ' used again.
        unitslot = MoveMatrixUnit(movematrixnr)
        tArmorList = New SimpleList
        tTargetList = New SimpleList
        If unitslot = -1 Then Return tArmorList
        ' Each qualifying entry is added as N identical copies with Id b and weight equal to its
        ' MoveMatrix cost. N comes from the first tier that matches: 20, 5 or 3 copies for supply
        ' below STRATEGY_MOVEDIVIDER at distance 1, 2 or 3; 9 or 2 for supply below 35 at distance
        ' 1 or 2; 5 for supply below 50 at distance 1; otherwise 16, 7, 2 or 1 by bottleneck
        ' value.
        For b = 0 To tlist.Counter
            If tlist.Weight(b) = 1 And tlist.Data3(b) > -1 Then
                ' The distance tests use <=, so a distance of 0 also lands in the 20-copy tier. A
                ' supply argument at or above STRATEGY_MOVEDIVIDER, or a distance over 3, drops
                ' through to the later tests.
                If AverageSupplyPercentage < STRATEGY_MOVEDIVIDER And DistanceFromSuppliedHex(tlist.Data3(b), tlist.Data4(b)) <= 1 Then
                    ' The copies are what weight the later draw: more copies give the entry more
                    ' chances to own the slot the random index lands on, provided they fall inside
                    ' the eleven-slot window after sorting.
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                Else
                    ' And evaluates both sides, so DistanceFromSuppliedHex runs once for each
                    ' supply tier that is reached, up to six times per entry.
                    If AverageSupplyPercentage < STRATEGY_MOVEDIVIDER And DistanceFromSuppliedHex(tlist.Data3(b), tlist.Data4(b)) <= 2 Then
                        tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                        tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                        tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                        tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                        tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                    Else
                        If AverageSupplyPercentage < STRATEGY_MOVEDIVIDER And DistanceFromSuppliedHex(tlist.Data3(b), tlist.Data4(b)) <= 3 Then
                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                        Else
                            ' Example: with the first three tiers failed, an argument of 30 adds 9
                            ' copies at distance 1, or 2 copies at distance 2 through the next
                            ' tier.
                            If AverageSupplyPercentage < 35 And DistanceFromSuppliedHex(tlist.Data3(b), tlist.Data4(b)) <= 1 Then
                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                            Else
                                If AverageSupplyPercentage < 35 And DistanceFromSuppliedHex(tlist.Data3(b), tlist.Data4(b)) <= 2 Then
                                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                Else
                                    ' Below 50, only distance 1 counts. A hex 2 or more away falls
                                    ' through to the bottleneck tiers, which ignore supply and
                                    ' distance.
                                    If AverageSupplyPercentage < 50 And DistanceFromSuppliedHex(tlist.Data3(b), tlist.Data4(b)) <= 1 Then
                                        tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                        tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                        tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                        tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                        tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                    Else
                                        ' BottleNeckMatrix is indexed by Data1/Data2, the same
                                        ' cell as the MoveMatrix weight, not by the Data3/Data4
                                        ' pair used for distance.
                                        If BottleNeckMatrix(tlist.Data1(b), tlist.Data2(b)) > 35 Then
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                        Else
                                            ' Values above 35 were taken by the branch before, so
                                            ' only values above STRATEGY_MOVEDIVIDER but not above
                                            ' 35 land here and get 7 copies.
                                            If BottleNeckMatrix(tlist.Data1(b), tlist.Data2(b)) > STRATEGY_MOVEDIVIDER Then
                                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                                tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                            Else
                                                ' Bottleneck values of 5 or less still give one
                                                ' copy, so every qualifying entry appears at least
                                                ' once.
                                                If BottleNeckMatrix(tlist.Data1(b), tlist.Data2(b)) > 5 Then
                                                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                                Else
                                                    tArmorList.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data3(b), tlist.Data4(b), 0, True, False)
                                                End If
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
        ' An empty copy list means no entry qualified, and the method then returns the empty
        ' tTargetList.
        If tArmorList.Counter > -1 Then
            ' The order Sort leaves decides which copies form the draw window below.
            tArmorList.Sort()
            ' Picks a random slot among the first Min(10, Counter) + 1 sorted entries, so
            ' at most 11 slots. With Counter = 3 the slot is 0 to 3; with Counter = 40 it is 0 to
            ' 10. Rnd() stays below 1, so the index never passes the window.
            i = (Int(Rnd() * (Min(10, tArmorList.Counter) + 1)))
            ' Every copy in the window whose Data3/Data4 pair equals the drawn one is returned.
            ' That includes repeated copies of the same tlist entry, so an Id can appear several
            ' times, and other entries sharing the pair come along too. Example: if slots 0 to 4
            ' are copies of entry 7 and i = 2, the result holds Id 7 five times.
            For i2 = 0 To Min(10, tArmorList.Counter)
                If tArmorList.Data3(i2) = tArmorList.Data3(i) And tArmorList.Data4(i2) = tArmorList.Data4(i) Then tTargetList.Add(tArmorList.Id(i2), 1, 0, 0, 0, 0, 0, True, False)
            Next
        End If
        ' Ids are tlist indexes, each stored with weight 1; the list is empty when nothing
        ' qualified or the slot was -1.
        Return tTargetList
    End Function
    ''' <summary>
    ''' Keeps tlist entries whose bottleneck value beats a threshold drawn anew for each entry, and
    ''' returns them sorted. No Weight check is made, and each kept entry stores Data1/Data2 in both
    ''' coordinate pairs with Id set to its tlist index.
    ''' </summary>
    Function GetRandomBottleneckMarkers(ByVal movematrixnr As Integer, ByVal tlist As SimpleList) As SimpleList
        Dim unitslot, b, i2 As Integer
        Dim tresultlist, tTargetList As SimpleList
        unitslot = MoveMatrixUnit(movematrixnr)
        tresultlist = New SimpleList
        tTargetList = New SimpleList
        ' A slot of -1 returns an empty list, as in GetRandomAttackMarkers.
        If unitslot = -1 Then Return tresultlist
        For b = 0 To tlist.Counter
            ' Because Rnd() stays below 1, the threshold runs from 5 up to just under 25. Values
            ' of 25 or more always pass and values of 5 or less never do. A value of 20 passes
            ' when Rnd() is under 0.75, three times in four.
            If BottleNeckMatrix(tlist.Data1(b), tlist.Data2(b)) > 5 + Rnd() * 20 Then
                ' The weight is move cost divided by bottleneck value. The divisor is above 5
                ' here, so it is never zero. Example: a cost of 40 on a cell of value 20 gives
                ' weight 2.
                tresultlist.Add(b, MoveMatrix(movematrixnr, tlist.Data1(b), tlist.Data2(b)) / BottleNeckMatrix(tlist.Data1(b), tlist.Data2(b)), tlist.Data1(b), tlist.Data2(b), tlist.Data1(b), tlist.Data2(b), 0, True, False)
            End If
        Next
        ' Every kept entry is returned; the random threshold is the only random step.
        tresultlist.Sort()
        Return tresultlist
    End Function
    ''' <summary>
    ''' Returns an index into tMarkerlist, or -1. It first uses trnd to choose one MarkerList entry
    ''' with Weight 1 whose Data3/Data4 pair has a Weight-1 match in both ArtMarkerList and
    ''' AirMarkerList. It then draws at random one tMarkerlist entry with that pair whose cell in
    ''' MoveMatrix row UnitSlot is below 9999, or that sits where unit unr stands.
    ''' </summary>
    Function ReturnShockAndAweMarker(ByVal tMarkerlist As SimpleList, ByVal trnd As Single, ByVal UnitSlot As Integer, ByVal unr As Integer) As Integer
        Dim b, b2, count, i2 As Integer
        Dim markernr, count2 As Integer
        Dim tMarker1, tMarker2 As Integer
        ' frommarker counts qualifying markers in the first pass, and the second pass scales trnd
        ' by it.
        Dim frommarker = 0
        tMarker1 = 0
        tMarker2 = 0
        ' The first pass counts markers that pass both list checks. The second pass repeats the
        ' same test, so any change to it must be made in both loops or the ranks will not line up.
        For b = 0 To MarkerList.Counter
            If MarkerList.Weight(b) = 1 Then
                tMarker1 = 0
                tMarker2 = 0
                For i2 = 0 To ArtMarkerList.Counter
                    If ArtMarkerList.Weight(i2) = 1 And ArtMarkerList.Data3(i2) = MarkerList.Data3(b) And ArtMarkerList.Data4(i2) = MarkerList.Data4(b) Then tMarker1 = 1
                Next
                ' A Counter below 1 means, given the 0-to-Counter loops, at most one entry; it
                ' waives the ArtMarkerList match, so a lone entry never has to match.
                If ArtMarkerList.Counter < 1 Then tMarker1 = 1
                For i2 = 0 To AirMarkerList.Counter
                    If AirMarkerList.Weight(i2) = 1 And AirMarkerList.Data3(i2) = MarkerList.Data3(b) And AirMarkerList.Data4(i2) = MarkerList.Data4(b) Then tMarker2 = 1
                Next
                ' The same waiver applies to AirMarkerList with at most one entry.
                If AirMarkerList.Counter < 1 Then tMarker2 = 1
                If tMarker1 = 1 And tMarker2 = 1 Then frommarker += 1
            End If
        Next
        ' With no qualifying marker there is nothing to pick.
        If frommarker = 0 Then Return -1
        For b = 0 To MarkerList.Counter
            If MarkerList.Weight(b) = 1 Then
                tMarker1 = 0
                tMarker2 = 0
                For i2 = 0 To ArtMarkerList.Counter
                    If ArtMarkerList.Weight(i2) = 1 And ArtMarkerList.Data3(i2) = MarkerList.Data3(b) And ArtMarkerList.Data4(i2) = MarkerList.Data4(b) Then tMarker1 = 1
                Next
                If ArtMarkerList.Counter < 1 Then tMarker1 = 1
                For i2 = 0 To AirMarkerList.Counter
                    If AirMarkerList.Weight(i2) = 1 And AirMarkerList.Data3(i2) = MarkerList.Data3(b) And AirMarkerList.Data4(i2) = MarkerList.Data4(b) Then tMarker2 = 1
                Next
                If AirMarkerList.Counter < 1 Then tMarker2 = 1
                If tMarker1 = 1 And tMarker2 = 1 Then
                    markernr += 1
                    ' A trnd from 0 up to below 1 picks the Nth qualifying marker, with N from 1
                    ' to frommarker. Example: frommarker 4 and trnd 0.6 give Int(2.4) + 1 = 3, the
                    ' third one. A trnd of 1 or more matches no marker, and the loop ends in the
                    ' final Return -1.
                    If markernr = Int(trnd * (frommarker)) + 1 Then
                        For b2 = 0 To tMarkerlist.Counter
                            ' Counts candidates for the chosen marker. Or evaluates both sides, so
                            ' UnitObj(unr) is read for every entry; AndAlso skips the pair check
                            ' only when neither location test holds.
                            If (Me.MoveMatrix(UnitSlot, tMarkerlist.Data1(b2), tMarkerlist.Data2(b2)) < 9999 Or (game.Data.UnitObj(unr).X = tMarkerlist.Data1(b2) And game.Data.UnitObj(unr).Y = tMarkerlist.Data2(b2))) AndAlso (tMarkerlist.Data3(b2) = MarkerList.Data3(b) And tMarkerlist.Data4(b2) = MarkerList.Data4(b)) Then count += 1
                        Next
                        ' Draws a 1-based rank among the candidates: with count 3 it is 1, 2 or 3.
                        ' The draw happens even when count is 0, but the result is then unused.
                        i2 = Int(Rnd() * count) + 1
                        If count > 0 Then
                            For b2 = 0 To tMarkerlist.Counter
                                ' count2 grows only on candidates, so it first equals i2 at the
                                ' i2-th candidate, whose index is returned.
                                If (Me.MoveMatrix(UnitSlot, tMarkerlist.Data1(b2), tMarkerlist.Data2(b2)) < 9999 Or (game.Data.UnitObj(unr).X = tMarkerlist.Data1(b2) And game.Data.UnitObj(unr).Y = tMarkerlist.Data2(b2))) AndAlso (tMarkerlist.Data3(b2) = MarkerList.Data3(b) And tMarkerlist.Data4(b2) = MarkerList.Data4(b)) Then count2 += 1
                                If count2 = i2 Then
                                    Return b2
                                End If
                            Next
                        End If
                        ' When the chosen marker has no candidate, the method returns -1 rather
                        ' than trying another marker.
                        Return -1
                    End If
                End If
            End If
        Next
        ' Reached only when no marker got the drawn rank, for example when trnd is 1 or more.
        Return -1
    End Function

End Class
