' Splits the map into numbered AI areas and sea zones for the regime GetGameDataTurn returns, and
' scores how close areas are to each other. MakeAreaMatrix labels connected sea, then in four
' passes seeds areas from historical areas and qualifying lone hexes and grows them outward ring
' by ring under different movement rules, filling AreaMatrixWide, AreaMatrixNarrow, the border
' matrices and the bridge lists. Every pass repeats the same seeding scan, so area numbers agree
' across matrices. Leftover hexes then get extra areas, the area matrices are widened to the final
' count, and per-area value, sea contact and defence are derived last.
Imports System.Math

Partial Public Class NewAIClass
    ''' <summary>
    ''' Fills class fields rather than returning a value; tlog only switches AddLog output, while
    ''' screenshots depend on ScreenyLog alone. Each later block reads what earlier ones wrote, so
    ''' their order matters: the extra-area step needs AreaMatrixNarrow, AreaMatrixWide and
    ''' AreaBorder already built, and the value smoothing reads AreaBorder only after it has been
    ''' widened to cover extra areas.
    ''' </summary>
    Sub MakeAreaMatrix(ByVal tlog As Boolean)
        'this routine creates the area matrix.
        'it also creates a sea matrix and some related 
        'variables.

        Dim tdid As Integer
        Dim tij As Integer
        Dim tareacounter() As Integer
        Dim tareavp() As Integer
        Dim i As Integer
        Dim k As Integer
        Dim ij As Integer
        Dim kl As Integer
        Dim m As Integer
        Dim n As Integer
        Dim tj As Integer
        Dim t As Integer
        Dim tfound As Integer
        Dim tareacode As Integer
        Dim TotalSave As Boolean
        Dim q As Integer
        Dim dist As Integer
        Dim slindex As Integer
        Dim sindex As Integer
        Dim u As Integer
        Dim tcoord As Coordinate
        Dim tnewcoord As Coordinate
        Dim TempAreaVP() As Integer
        Dim tpvc As Integer
        Dim TempAreaMatrix(,) As Integer
        Dim TempAreaWideMatrix(,) As Integer
        Dim AreaNotInAreaMatrix(,) As Integer
        Dim actualvp As Integer
        Dim fuzzyvp As Integer

        ReDim TempAreaMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        ReDim TempAreaWideMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)

        ReDim tareacounter(Game.Data.AreaCounter)
        ReDim tareavp(Game.Data.AreaCounter)

        ' TotalSave is never changed, so in every lone-hex test below the VP half beside it has no
        ' effect: a location alone passes, and then its type's Buildable flag decides.
        TotalSave = True
        tpvc = 10


        AreaCount = 0
        SeaCount = 0

        If tlog Then AddLog("MAKEAREAMATRIX")
        If tlog Then AddLog("")

        ' Each connected group of sea hexes gets its own label, 1, 2, 3 and so on, in the order
        ' its first hex is met in the column-by-column scan. Land keeps 0, and SeaCount ends as
        ' the number of groups, which is 0 on a map with no sea.
        ReDim SeaMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)

        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(i, k).LandscapeType).IsSea Then
                    If SeaMatrix(i, k) = 0 Then
                        SeaCount += 1
                        SeaMatrix(i, k) = SeaCount
                        tfound = 1
                        ' Grows the current label by repeated whole-map scans: each scan labels
                        ' every unlabelled sea neighbour of a hex already carrying the label, and
                        ' the loop stops after a scan that labels nothing. Hexes labelled during a
                        ' scan can spread again later in that same scan, so a zone often fills in
                        ' fewer scans than it has rings, but there is always one final scan that
                        ' finds nothing.
                        Do While tfound = 1
                            tfound = 0
                            For tdid = 0 To Game.Data.MapObj(0).MapWidth
                                For tij = 0 To Game.Data.MapObj(0).MapHeight
                                    If SeaMatrix(tdid, tij) = SeaCount Then
                                        If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(tdid, tij).LandscapeType).IsSea Then
                                            If SeaMatrix(tdid, tij) = SeaCount Then
                                                For t = 1 To 6
                                                    tcoord = Game.HandyFunctionsObj.HexNeighbour(tdid, tij, 0, t)
                                                    If tcoord.onmap Then
                                                        If SeaMatrix(tcoord.x, tcoord.y) = 0 Then
                                                            If Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).LandscapeType).IsSea Then
                                                                SeaMatrix(tcoord.x, tcoord.y) = SeaCount
                                                                tfound = 1
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                        Loop
                    End If
                End If
            Next
        Next

        If tlog Then AddLog("")
        If tlog Then AddLog("SEA ZONES")
        If tlog Then AddLog("(note that sea zone count of 0 = no sea zones)")
        If tlog Then AddLog("Sea Zone Count: " & Trim(Str(SeaCount)))

        If ScreenyLog Then
            If tlog Then AddLog("Screenshot has been made.")
            Screenshot(1, "SEA_ZONES", SeaMatrix)
        End If
        ReDim tareacounter(Game.Data.AreaCounter)
        ReDim tareavp(Game.Data.AreaCounter)

        ReDim TempAreaMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        ReDim TempAreaWideMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)

        ' First seeding pass, the one behind AreaMatrixWide. All hexes of one historical area map
        ' to one area number through tareacounter, which holds 0 until that historical index is
        ' first met, and tareavp holds the best combined value seen per historical index, starting
        ' at 0. Both area matrices are zeroed hex by hex as the scan goes.
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                tfound = 0
                AreaMatrixNarrow(i, k) = 0
                AreaMatrixWide(i, k) = 0
                For ij = 0 To Game.Data.AreaCounter
                    ' A hex inside several historical areas is tested against each of them; it
                    ' counts toward every one's centre choice, but TempAreaMatrix keeps the number
                    ' of the last one in index order.
                    If Game.HandyFunctionsObj.IsHexArea(i, k, ij) Then
                        tfound = 1
                        ' Area numbers start at 1, so slot 0 of AreaCenter and AreaBridges is
                        ' never given a centre here. The first hex met for a historical area
                        ' becomes its provisional centre.
                        If tareacounter(ij) = 0 Then
                            AreaCount += 1
                            ReDim Preserve AreaCenter(AreaCount)
                            ReDim Preserve AreaBridges(AreaCount)
                            tareacounter(ij) = AreaCount
                            AreaCenter(tareacounter(ij)).x = i
                            AreaCenter(tareacounter(ij)).y = k
                            AreaCenter(tareacounter(ij)).onmap = True
                        Else
                            ' Centre choice runs in two steps per hex: a hex with a location
                            ' replaces a centre that has none, then a hex whose VP plus AIVP beats
                            ' the best so far replaces the centre outright. Example in scan order:
                            ' a (no location, value 0) becomes centre; b (location, 0) replaces
                            ' it; c (no location, 3) replaces b; d (location, 0) then replaces c,
                            ' because c has no location.
                            If Game.Data.MapObj(0).HexObj(i, k).Location > -1 Then
                                If Game.Data.MapObj(0).HexObj(AreaCenter(tareacounter(ij)).x, AreaCenter(tareacounter(ij)).y).Location = -1 Then
                                    AreaCenter(tareacounter(ij)).x = i
                                    AreaCenter(tareacounter(ij)).y = k
                                End If
                            End If
                        End If

                        TempAreaWideMatrix(i, k) = 1
                        TempAreaMatrix(i, k) = tareacounter(ij)

                        ' Since tareavp starts at 0, the first hex with a positive combined value
                        ' always wins this test; on equal values the earlier hex is kept.
                        If Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k) > tareavp(ij) Then
                            AreaCenter(tareacounter(ij)).x = i
                            AreaCenter(tareacounter(ij)).y = k
                            AreaCenter(tareacounter(ij)).onmap = True
                            tareavp(ij) = Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k)


                        End If
                    End If
                Next
                ' A hex in no historical area becomes an area of its own if its combined value is
                ' at least 1 while RuleVar(357) is 1, or if it holds a location whose type is not
                ' buildable. Each such hex gets a fresh number, so two qualifying hexes side by
                ' side make two separate areas.
                If tfound = 0 Then
                    tareacode = 0
                    If Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k) >= 1 And Game.Data.RuleVar(357) = 1 Then tareacode = 1
                    If Game.Data.MapObj(0).HexObj(i, k).Location > -1 And (TotalSave Or Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k) > 0) Then
                        If Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(i, k).Location).Type).Buildable = False Then
                            tareacode = 1
                        End If
                    End If
                    If tareacode = 1 Then

                        AreaCount += 1
                        TempAreaMatrix(i, k) = AreaCount
                        TempAreaWideMatrix(i, k) = 1

                        ' AreaCenter and AreaBridges grow by one slot per new area, and a lone-hex
                        ' area's centre is that hex itself.
                        ReDim Preserve AreaCenter(AreaCount)
                        ReDim Preserve AreaBridges(AreaCount)

                        AreaCenter(AreaCount).x = i
                        AreaCenter(AreaCount).y = k
                        AreaCenter(AreaCount).onmap = True
                    End If
                End If
            Next
        Next

        If tlog Then AddLog("")
        If tlog Then AddLog("AREAS")
        If tlog Then AddLog("(note that area count of 0 = no areas)")
        If tlog Then AddLog("Area Count: " & Trim(Str(AreaCount)))

        If ScreenyLog Then
            If tlog Then AddLog("Screenshot has been made.")
            Screenshot(1, "AREAS", TempAreaMatrix)
        End If

        ' These matrices are indexed by the area numbers of this first pass; the later passes
        ' rebuild the same numbers because they repeat the seeding scan unchanged. All are sized
        ' to the count before extra areas and are widened near the end once extra areas exist.
        ReDim AreaBorder(AreaCount, AreaCount)
        ReDim AreaWideBorder(AreaCount, AreaCount)
        ReDim AreaBroadBorder(AreaCount, AreaCount)
        ReDim AreaNarrowBorder(AreaCount, AreaCount)
        ReDim AreaBorderNoBridge(AreaCount, AreaCount)
        ReDim AreaIsHistoricalArea(AreaCount)


        ' q is reset to 1 whenever a round adds a hex and drops by 1 after each round, and the
        ' loop runs while q is at least -1, so two more rounds run after the last one that added a
        ' hex. The second is needed because a +2 step can skip a level: a hex set to 5 in round 3
        ' is only spread from in round 5, even if round 4 adds nothing.
        q = 1
        u = 0
        Do While q >= -1 'makes outer 3 border strips for fzones
            u += 1
            For i = 0 To Game.Data.MapObj(0).MapWidth
                For k = 0 To Game.Data.MapObj(0).MapHeight
                    ' Round u spreads only from hexes whose cost equals u. Across a side with a
                    ' road entry the neighbour costs u+1, across a side with no road and no river
                    ' it costs u+2, and a river side without a road blocks. Neighbours held by a
                    ' sleeping regime are never entered, and the first area to reach a hex keeps
                    ' it, so within one round the scan order settles contests.
                    If TempAreaWideMatrix(i, k) = u Then
                        For ij = 1 To 6
                            tcoord = Game.HandyFunctionsObj.HexNeighbour(i, k, 0, ij)
                            If tcoord.onmap = True Then
                                If TempAreaWideMatrix(tcoord.x, tcoord.y) = 0 Then
                                    If Game.Data.MapObj(0).HexObj(i, k).RoadType(ij - 1) > -1 Then
                                        If Not Game.HandyFunctionsObj.IsSleeping(Game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).Regime) Then
                                            TempAreaMatrix(tcoord.x, tcoord.y) = TempAreaMatrix(i, k)
                                            TempAreaWideMatrix(tcoord.x, tcoord.y) = TempAreaWideMatrix(i, k) + 1
                                            q = 1
                                        End If
                                    Else
                                        If Game.Data.MapObj(0).HexObj(i, k).RiverType(ij - 1) <= -1 Then
                                            If Not Game.HandyFunctionsObj.IsSleeping(Game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).Regime) Then
                                                TempAreaMatrix(tcoord.x, tcoord.y) = TempAreaMatrix(i, k)
                                                TempAreaWideMatrix(tcoord.x, tcoord.y) = TempAreaWideMatrix(i, k) + 2
                                                q = 1
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            q -= 1
        Loop

        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                ' AreaMatrixWide is the finished wide map: every hex reached by some area gets
                ' that area's number, whichever regime owns it, and unreached hexes keep 0.
                AreaMatrixWide(i, k) = TempAreaMatrix(i, k)
            Next
        Next

        If tlog Then AddLog("")
        If tlog Then AddLog("AREAMATRIX WIDE")
        If ScreenyLog Then
            If tlog Then AddLog("Screenshot has been made.")
            Screenshot(1, "AREAMATRIX_WIDE", AreaMatrixWide)
        End If

        For i = 1 To AreaCount
            For k = 1 To AreaCount
                AreaBorder(i, k) = 0
                AreaWideBorder(i, k) = 0
                AreaNarrowBorder(i, k) = 0
            Next
        Next

        ' Builds AreaBorder and AreaWideBorder from each pair of touching hexes in different
        ' areas. A pair's score is the sum of the two hexes' growth costs, and each matrix keeps
        ' the lowest score seen, written both ways. Example: a seed (cost 1) whose road neighbour
        ' (cost 2) touches a hex reached off-road from another seed (cost 1 + 2 = 3) scores 2 + 3
        ' = 5.
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                If TempAreaMatrix(i, k) > 0 Then
                    For q = 1 To 6
                        tcoord = Game.HandyFunctionsObj.HexNeighbour(i, k, 0, q)
                        If tcoord.onmap = True Then
                            If TempAreaMatrix(tcoord.x, tcoord.y) > 0 And Not TempAreaMatrix(i, k) = TempAreaMatrix(tcoord.x, tcoord.y) Then
                                If Game.Data.MapObj(0).HexObj(i, k).RoadType(q - 1) > -1 Or Game.Data.RuleVar(385) = 1 Then
                                    ' With RuleVar(385) at 0 only a side with a road entry counts
                                    ' and any score is kept; with it at 1 every side counts but
                                    ' scores of 40 or more are dropped. Road and river entries are
                                    ' read from the scanned hex at index q-1 for direction q.
                                    If (AreaBorder(TempAreaMatrix(i, k), TempAreaMatrix(tcoord.x, tcoord.y)) = 0 Or AreaBorder(TempAreaMatrix(i, k), TempAreaMatrix(tcoord.x, tcoord.y)) > TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y)) AndAlso (TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y) < 40 Or Game.Data.RuleVar(385) = 0) Then
                                        AreaBorder(TempAreaMatrix(i, k), TempAreaMatrix(tcoord.x, tcoord.y)) = TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y)
                                        AreaBorder(TempAreaMatrix(tcoord.x, tcoord.y), TempAreaMatrix(i, k)) = TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y)
                                    End If
                                End If

                                ' AreaWideBorder ignores roads and only needs both hexes to be
                                ' land, so two areas that touch only through sea hexes get no
                                ' entry here; the 40 cap under RuleVar(385) still applies.
                                If Not Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(i, k).LandscapeType).IsSea AndAlso Not Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).LandscapeType).IsSea Then
                                    If (AreaWideBorder(TempAreaMatrix(i, k), TempAreaMatrix(tcoord.x, tcoord.y)) = 0 Or AreaWideBorder(TempAreaMatrix(i, k), TempAreaMatrix(tcoord.x, tcoord.y)) > TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y)) AndAlso (TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y) < 40 Or Game.Data.RuleVar(385) = 0) Then
                                        AreaWideBorder(TempAreaMatrix(i, k), TempAreaMatrix(tcoord.x, tcoord.y)) = TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y)
                                        AreaWideBorder(TempAreaMatrix(tcoord.x, tcoord.y), TempAreaMatrix(i, k)) = TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next

        For i = 1 To AreaCount
            For k = 1 To AreaCount
                AreaBroadBorder(i, k) = AreaBorder(i, k)
            Next
        Next
        For i = 1 To AreaCount
            For k = 1 To AreaCount
                If Not i = k Then
                    For q = 1 To AreaCount
                        ' Gives i and k a broad link through a shared neighbour q when they have
                        ' no direct link, or one longer than the two-step total, and that total is
                        ' under 15. The stored value is AreaBroadBorder(i, q) + 0.7 *
                        ' AreaBroadBorder(k, q), rounded to Integer half-to-even, so the two
                        ' directions can differ: with 2 and 6 the (i, k) entry gets 2 + 4.2 = 6
                        ' while (k, i) gets 6 + 1.4 = 7. Entries written earlier in the loop feed
                        ' later ones.
                        If AreaBroadBorder(i, q) > 0 And AreaBroadBorder(k, q) > 0 And (AreaBroadBorder(i, k) = 0 Or AreaBroadBorder(i, k) > AreaBroadBorder(i, q) + AreaBroadBorder(k, q)) Then
                            If AreaBroadBorder(i, q) + AreaBroadBorder(k, q) < 15 Then
                                AreaBroadBorder(i, k) = AreaBroadBorder(i, q) + AreaBroadBorder(k, q) * 0.7
                            End If

                        End If
                    Next
                End If
            Next
        Next


        ' Second seeding pass, for AreaMatrixNarrow. tareacounter and tareavp are cleared so
        ' historical indexes are numbered afresh; given the same inputs, the identical scan gives
        ' the same area numbers and centres as the first pass.
        AreaCount = 0
        ReDim tareacounter(Game.Data.AreaCounter)
        ReDim tareavp(Game.Data.AreaCounter)
        ReDim TempAreaMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        ReDim TempAreaWideMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                tfound = 0
                For ij = 0 To Game.Data.AreaCounter
                    If Game.HandyFunctionsObj.IsHexArea(i, k, ij) Then
                        tfound = 1
                        If tareacounter(ij) = 0 Then
                            AreaCount += 1
                            ' Records which historical index each area came from; lone-hex areas
                            ' made further down are not written here.
                            AreaIsHistoricalArea(AreaCount) = ij
                            ReDim Preserve AreaCenter(AreaCount)
                            ReDim Preserve AreaBridges(AreaCount)
                            tareacounter(ij) = AreaCount
                            AreaCenter(tareacounter(ij)).x = i
                            AreaCenter(tareacounter(ij)).y = k
                            AreaCenter(tareacounter(ij)).onmap = True
                        Else
                            If Game.Data.MapObj(0).HexObj(i, k).Location > -1 Then
                                If Game.Data.MapObj(0).HexObj(AreaCenter(tareacounter(ij)).x, AreaCenter(tareacounter(ij)).y).Location = -1 Then
                                    AreaCenter(tareacounter(ij)).x = i
                                    AreaCenter(tareacounter(ij)).y = k
                                End If
                            End If
                        End If

                        TempAreaWideMatrix(i, k) = 1
                        TempAreaMatrix(i, k) = tareacounter(ij)

                        If Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k) > tareavp(ij) Then
                            AreaCenter(tareacounter(ij)).x = i
                            AreaCenter(tareacounter(ij)).y = k
                            AreaCenter(tareacounter(ij)).onmap = True
                            tareavp(ij) = Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k)

                        End If
                    End If
                Next
                If tfound = 0 Then
                    tareacode = 0
                    If Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k) >= 1 And Game.Data.RuleVar(357) = 1 Then tareacode = 1
                    If Game.Data.MapObj(0).HexObj(i, k).Location > -1 And (TotalSave Or Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k) > 0) Then
                        If Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(i, k).Location).Type).Buildable = False Then
                            tareacode = 1
                        End If
                    End If
                    If tareacode = 1 Then

                        AreaCount += 1
                        TempAreaMatrix(i, k) = AreaCount
                        TempAreaWideMatrix(i, k) = 1

                        ReDim Preserve AreaCenter(AreaCount)
                        ReDim Preserve AreaBridges(AreaCount)

                        AreaCenter(AreaCount).x = i
                        AreaCenter(AreaCount).y = k
                        AreaCenter(AreaCount).onmap = True
                    End If
                End If
            Next
        Next

        ' Drops every seeded hex whose Regime differs from the Regime at its area's centre, so
        ' narrow areas only grow from hexes of the centre's owner.
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                If TempAreaMatrix(i, k) > 0 Then
                    If Not Game.Data.MapObj(0).HexObj(i, k).Regime = Game.Data.MapObj(0).HexObj(AreaCenter(TempAreaMatrix(i, k)).x, AreaCenter(TempAreaMatrix(i, k)).y).Regime Then

                        TempAreaMatrix(i, k) = 0
                        TempAreaWideMatrix(i, k) = 0
                    End If
                End If
            Next
        Next

        ' q is set to 2 on growth and lowered at the start of each round, and the loop runs while
        ' q is at least 0, so three rounds are tried after the last one that added a hex. That
        ' covers the +3 step: a hex set to 7 in round 4 is spread from in round 7 even if rounds 5
        ' and 6 add nothing.
        q = 2
        u = 0
        Do While q >= 0
            q -= 1
            u += 1
            For i = 0 To Game.Data.MapObj(0).MapWidth
                For k = 0 To Game.Data.MapObj(0).MapHeight
                    ' Narrow growth only enters hexes with the same Regime as the hex spreading
                    ' into them and not held by a sleeping regime; a side with a road entry costs
                    ' +1, a side with no road and no river +3, and a river side without a road
                    ' blocks.
                    If TempAreaWideMatrix(i, k) = u Then
                        For ij = 1 To 6
                            tcoord = Game.HandyFunctionsObj.HexNeighbour(i, k, 0, ij)
                            If tcoord.onmap = True Then
                                If TempAreaWideMatrix(tcoord.x, tcoord.y) = 0 Then
                                    If Game.Data.MapObj(0).HexObj(i, k).Regime = Game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).Regime Then
                                        If Not Game.HandyFunctionsObj.IsSleeping(Game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).Regime) Then
                                            If Game.Data.MapObj(0).HexObj(i, k).RoadType(ij - 1) > -1 Then
                                                TempAreaMatrix(tcoord.x, tcoord.y) = TempAreaMatrix(i, k)
                                                TempAreaWideMatrix(tcoord.x, tcoord.y) = TempAreaWideMatrix(i, k) + 1
                                                q = 2
                                            Else
                                                If Game.Data.MapObj(0).HexObj(i, k).RiverType(ij - 1) <= -1 Then
                                                    TempAreaMatrix(tcoord.x, tcoord.y) = TempAreaMatrix(i, k)
                                                    TempAreaWideMatrix(tcoord.x, tcoord.y) = TempAreaWideMatrix(i, k) + 3
                                                    q = 2
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop

        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                ' Hexes the narrow growth never reached keep 0 here, and the extra-area step below
                ' relies on those zeros.
                AreaMatrixNarrow(i, k) = TempAreaMatrix(i, k)
            Next
        Next

        If tlog Then AddLog("")
        If tlog Then AddLog("AREAMATRIX NARROW")
        If ScreenyLog Then
            If tlog Then AddLog("Screenshot has been made.")
            Screenshot(1, "AREAMATRIX_NARROW", AreaMatrixNarrow)
        End If

        ' AreaNarrowBorder uses the same pairing, road and 40-cap rules as AreaBorder, but with
        ' the narrow growth costs, so off-road steps weigh 3 instead of 2 and only same-regime
        ' hexes contribute.
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                If TempAreaMatrix(i, k) > 0 Then
                    For q = 1 To 6
                        tcoord = Game.HandyFunctionsObj.HexNeighbour(i, k, 0, q)
                        If tcoord.onmap = True Then
                            If TempAreaMatrix(tcoord.x, tcoord.y) > 0 And Not TempAreaMatrix(i, k) = TempAreaMatrix(tcoord.x, tcoord.y) Then

                                If Game.Data.MapObj(0).HexObj(i, k).RoadType(q - 1) > -1 Or Game.Data.RuleVar(385) = 1 Then

                                    If (AreaNarrowBorder(TempAreaMatrix(i, k), TempAreaMatrix(tcoord.x, tcoord.y)) = 0 Or AreaNarrowBorder(TempAreaMatrix(i, k), TempAreaMatrix(tcoord.x, tcoord.y)) > TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y)) AndAlso (TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y) < 40 Or Game.Data.RuleVar(385) = 0) Then


                                        AreaNarrowBorder(TempAreaMatrix(i, k), TempAreaMatrix(tcoord.x, tcoord.y)) = TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y)
                                        AreaNarrowBorder(TempAreaMatrix(tcoord.x, tcoord.y), TempAreaMatrix(i, k)) = TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next

        ' Third pass, behind AreaBorderNoBridge. It reseeds exactly as before and gives every area
        ' a new empty bridge list.
        AreaCount = 0
        ReDim tareacounter(Game.Data.AreaCounter)
        ReDim tareavp(Game.Data.AreaCounter)
        ReDim TempAreaMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        ReDim TempAreaWideMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                tfound = 0
                For ij = 0 To Game.Data.AreaCounter
                    If Game.HandyFunctionsObj.IsHexArea(i, k, ij) Then
                        tfound = 1
                        If tareacounter(ij) = 0 Then
                            AreaCount += 1
                            ReDim Preserve AreaCenter(AreaCount)
                            ReDim Preserve AreaBridges(AreaCount)
                            AreaBridges(AreaCount) = New SimpleList
                            tareacounter(ij) = AreaCount
                            AreaCenter(tareacounter(ij)).x = i
                            AreaCenter(tareacounter(ij)).y = k
                            AreaCenter(tareacounter(ij)).onmap = True
                        Else
                            If Game.Data.MapObj(0).HexObj(i, k).Location > -1 Then
                                If Game.Data.MapObj(0).HexObj(AreaCenter(tareacounter(ij)).x, AreaCenter(tareacounter(ij)).y).Location = -1 Then
                                    AreaCenter(tareacounter(ij)).x = i
                                    AreaCenter(tareacounter(ij)).y = k
                                End If
                            End If
                        End If

                        TempAreaWideMatrix(i, k) = 1
                        TempAreaMatrix(i, k) = tareacounter(ij)

                        If Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k) > tareavp(ij) Then
                            AreaCenter(tareacounter(ij)).x = i
                            AreaCenter(tareacounter(ij)).y = k
                            AreaCenter(tareacounter(ij)).onmap = True
                            tareavp(ij) = Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k)
                        End If
                    End If
                Next
                If tfound = 0 Then
                    tareacode = 0
                    If Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k) >= 1 And Game.Data.RuleVar(357) = 1 Then tareacode = 1
                    If Game.Data.MapObj(0).HexObj(i, k).Location > -1 And (TotalSave Or Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k) > 0) Then
                        If Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(i, k).Location).Type).Buildable = False Then
                            tareacode = 1
                        End If
                    End If
                    If tareacode = 1 Then

                        AreaCount += 1
                        TempAreaMatrix(i, k) = AreaCount
                        TempAreaWideMatrix(i, k) = 1

                        ReDim Preserve AreaCenter(AreaCount)
                        ReDim Preserve AreaBridges(AreaCount)
                        AreaBridges(AreaCount) = New SimpleList


                        AreaCenter(AreaCount).x = i
                        AreaCenter(AreaCount).y = k
                        AreaCenter(AreaCount).onmap = True
                    End If
                End If
            Next
        Next

        ' Growth here only crosses sides that have a road entry and a RiverType of exactly -1,
        ' each step costing +1, with no regime or sleeping test. Because every step is +1, a round
        ' that adds nothing means no hex can spread later, so the loop stops there.
        q = 1
        u = 0
        Do While q = 1 'makes connected areas
            q = 0
            u += 1
            For i = 0 To Game.Data.MapObj(0).MapWidth
                For k = 0 To Game.Data.MapObj(0).MapHeight
                    If TempAreaWideMatrix(i, k) = u Then
                        For ij = 1 To 6
                            tcoord = Game.HandyFunctionsObj.HexNeighbour(i, k, 0, ij)
                            If tcoord.onmap = True Then
                                If TempAreaWideMatrix(tcoord.x, tcoord.y) = 0 Then
                                    If Game.Data.MapObj(0).HexObj(i, k).RiverType(ij - 1) = -1 Then

                                        If Game.Data.MapObj(0).HexObj(i, k).RoadType(ij - 1) > -1 Then

                                            TempAreaMatrix(tcoord.x, tcoord.y) = TempAreaMatrix(i, k)
                                            TempAreaWideMatrix(tcoord.x, tcoord.y) = TempAreaWideMatrix(i, k) + 1
                                            q = 1

                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop

        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                If TempAreaMatrix(i, k) > 0 Then
                    For q = 1 To 6
                        tcoord = Game.HandyFunctionsObj.HexNeighbour(i, k, 0, q)
                        If tcoord.onmap = True Then

                            If TempAreaMatrix(tcoord.x, tcoord.y) > 0 And Not TempAreaMatrix(i, k) = TempAreaMatrix(tcoord.x, tcoord.y) Then

                                ' A no-bridge border needs the shared side to carry no river, and
                                ' either a road entry or RuleVar(385) at 1; the lowest-score and
                                ' 40-cap rules are as for AreaBorder.
                                If (Game.Data.MapObj(0).HexObj(i, k).RoadType(q - 1) > -1 Or Game.Data.RuleVar(385) = 1) And Game.Data.MapObj(0).HexObj(i, k).RiverType(q - 1) = -1 Then
                                    If (AreaBorderNoBridge(TempAreaMatrix(i, k), TempAreaMatrix(tcoord.x, tcoord.y)) = 0 Or AreaBorderNoBridge(TempAreaMatrix(i, k), TempAreaMatrix(tcoord.x, tcoord.y)) > TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y)) AndAlso (TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y) < 40 Or Game.Data.RuleVar(385) = 0) Then
                                        AreaBorderNoBridge(TempAreaMatrix(i, k), TempAreaMatrix(tcoord.x, tcoord.y)) = TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y)
                                        AreaBorderNoBridge(TempAreaMatrix(tcoord.x, tcoord.y), TempAreaMatrix(i, k)) = TempAreaWideMatrix(i, k) + TempAreaWideMatrix(tcoord.x, tcoord.y)

                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next

        If tlog Then AddLog("")
        If tlog Then AddLog("AREAMATRIX NO BRIDGE (temporary)")
        If ScreenyLog Then
            If tlog Then AddLog("Screenshot has been made.")
            Screenshot(1, "AREAMATRIX_NO_BRIDGE_TEMP", TempAreaMatrix)
        End If

        ' Fourth pass, used to find bridges. It reseeds as before and gives each area yet another
        ' new bridge list; TempAreaMatrix from this pass is not copied into any area matrix, and
        ' only the bridge lists keep its result.
        AreaCount = 0
        ReDim tareacounter(Game.Data.AreaCounter)
        ReDim tareavp(Game.Data.AreaCounter)
        ReDim TempAreaMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        ReDim TempAreaWideMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                tfound = 0
                For ij = 0 To Game.Data.AreaCounter
                    If Game.HandyFunctionsObj.IsHexArea(i, k, ij) Then
                        tfound = 1
                        If tareacounter(ij) = 0 Then
                            AreaCount += 1
                            ReDim Preserve AreaCenter(AreaCount)
                            ReDim Preserve AreaBridges(AreaCount)
                            AreaBridges(AreaCount) = New SimpleList
                            tareacounter(ij) = AreaCount
                            AreaCenter(tareacounter(ij)).x = i
                            AreaCenter(tareacounter(ij)).y = k
                            AreaCenter(tareacounter(ij)).onmap = True
                        Else
                            If Game.Data.MapObj(0).HexObj(i, k).Location > -1 Then
                                If Game.Data.MapObj(0).HexObj(AreaCenter(tareacounter(ij)).x, AreaCenter(tareacounter(ij)).y).Location = -1 Then
                                    AreaCenter(tareacounter(ij)).x = i
                                    AreaCenter(tareacounter(ij)).y = k
                                End If
                            End If
                        End If

                        TempAreaWideMatrix(i, k) = 1
                        TempAreaMatrix(i, k) = tareacounter(ij)

                        If Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k) > tareavp(ij) Then
                            AreaCenter(tareacounter(ij)).x = i
                            AreaCenter(tareacounter(ij)).y = k
                            AreaCenter(tareacounter(ij)).onmap = True
                            tareavp(ij) = Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k)
                        End If
                    End If
                Next
                If tfound = 0 Then
                    tareacode = 0
                    If Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k) >= 1 And Game.Data.RuleVar(357) = 1 Then tareacode = 1
                    If Game.Data.MapObj(0).HexObj(i, k).Location > -1 And (TotalSave Or Game.Data.MapObj(0).HexObj(i, k).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(i, k) > 0) Then
                        If Game.Data.LocTypeObj(Game.Data.LocObj(Game.Data.MapObj(0).HexObj(i, k).Location).Type).Buildable = False Then
                            tareacode = 1
                        End If
                    End If
                    If tareacode = 1 Then

                        AreaCount += 1
                        TempAreaMatrix(i, k) = AreaCount
                        TempAreaWideMatrix(i, k) = 1

                        ReDim Preserve AreaCenter(AreaCount)
                        ReDim Preserve AreaBridges(AreaCount)
                        AreaBridges(AreaCount) = New SimpleList


                        AreaCenter(AreaCount).x = i
                        AreaCenter(AreaCount).y = k
                        AreaCenter(AreaCount).onmap = True
                    End If
                End If
            Next
        Next

        ' Clears every seeded hex except the one that is the centre of its own area, so the growth
        ' below starts from a single hex per area rather than the whole historical area.
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                If TempAreaMatrix(i, k) > 0 Then
                    If Not (i = AreaCenter(TempAreaMatrix(i, k)).x And k = AreaCenter(TempAreaMatrix(i, k)).y) Then
                        TempAreaMatrix(i, k) = 0
                        TempAreaWideMatrix(i, k) = 0
                    End If
                End If
            Next
        Next

        ' First growth: only areas whose centre, by GetRegime, belongs to a regime other than the
        ' current one spread, one ring per round at +1, and only across sides with a road entry
        ' into hexes whose regime is not sleeping.
        q = 1
        u = 0
        Do While q = 1 'makes connected areas
            q = 0
            u += 1
            For i = 0 To Game.Data.MapObj(0).MapWidth
                For k = 0 To Game.Data.MapObj(0).MapHeight
                    If TempAreaWideMatrix(i, k) = u Then
                        For ij = 1 To 6
                            tcoord = Game.HandyFunctionsObj.HexNeighbour(i, k, 0, ij)
                            If tcoord.onmap = True Then
                                If TempAreaWideMatrix(tcoord.x, tcoord.y) = 0 Then
                                    If GetRegime(Game.Data.MapObj(0).HexObj(AreaCenter(TempAreaMatrix(i, k)).x, AreaCenter(TempAreaMatrix(i, k)).y).Regime) <> GetGameDataTurn() Then
                                        ' Into hexes of the current regime such an area may only
                                        ' pass across a side with no river; into any other
                                        ' regime's hexes a river side with a road entry is
                                        ' allowed.
                                        If GetRegime(Game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).Regime) <> GetGameDataTurn() Or Game.Data.MapObj(0).HexObj(i, k).RiverType(ij - 1) = -1 Then

                                            If Not Game.HandyFunctionsObj.IsSleeping(Game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).Regime) Then
                                                If Game.Data.MapObj(0).HexObj(i, k).RoadType(ij - 1) > -1 Then

                                                    TempAreaMatrix(tcoord.x, tcoord.y) = TempAreaMatrix(i, k)
                                                    TempAreaWideMatrix(tcoord.x, tcoord.y) = TempAreaWideMatrix(i, k) + 1
                                                    q = 1

                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop


        ' Resets every claimed hex to cost 1, so the next growth treats all of them as its
        ' starting ring.
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                If TempAreaWideMatrix(i, k) > 0 Then
                    TempAreaWideMatrix(i, k) = 1
                End If
            Next
        Next

        ' Second growth: areas whose centre belongs to the current regime, by GetRegime, now
        ' spread one ring per round. Other areas' hexes sit in the starting ring too but never
        ' spread, so they only block.
        q = 1
        u = 0
        Do While q = 1 'makes connected areas
            q = 0
            u += 1
            For i = 0 To Game.Data.MapObj(0).MapWidth
                For k = 0 To Game.Data.MapObj(0).MapHeight
                    If TempAreaWideMatrix(i, k) = u Then
                        For ij = 1 To 6
                            tcoord = Game.HandyFunctionsObj.HexNeighbour(i, k, 0, ij)
                            If tcoord.onmap = True Then
                                If TempAreaWideMatrix(tcoord.x, tcoord.y) = 0 Then

                                    ' The test is on the owner of the area's centre, not of the
                                    ' hex, and there is no road, river, terrain or owner test on
                                    ' the neighbour, so these areas also fill sea hexes and any
                                    ' regime's hexes that nothing else claimed.
                                    If GetRegime(Game.Data.MapObj(0).HexObj(AreaCenter(TempAreaMatrix(i, k)).x, AreaCenter(TempAreaMatrix(i, k)).y).Regime) = GetGameDataTurn Then

                                        TempAreaMatrix(tcoord.x, tcoord.y) = TempAreaMatrix(i, k)
                                        TempAreaWideMatrix(tcoord.x, tcoord.y) = TempAreaWideMatrix(i, k) + 1
                                        q = 1

                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        Loop


        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                If TempAreaMatrix(i, k) > 0 Then
                    For q = 1 To 6
                        tcoord = Game.HandyFunctionsObj.HexNeighbour(i, k, 0, q)
                        If tcoord.onmap = True Then
                            If TempAreaMatrix(tcoord.x, tcoord.y) > 0 And Not TempAreaMatrix(i, k) = TempAreaMatrix(tcoord.x, tcoord.y) Then

                                ' A side with a road entry and no river is an ordinary road link
                                ' and is skipped. A side with both a road entry and a river adds a
                                ' record to the scanning hex's area list with the neighbour's area
                                ' number, later read back through Id, and passes both hexes'
                                ' coordinates. Both hexes of the pair are scanned, so each such
                                ' side gives one record in each of the two lists, and several
                                ' bridge sides between the same areas give several records.
                                If Game.Data.MapObj(0).HexObj(i, k).RoadType(q - 1) > -1 And Game.Data.MapObj(0).HexObj(i, k).RiverType(q - 1) = -1 Then
                                    Continue For
                                End If
                                If Game.Data.MapObj(0).HexObj(i, k).RoadType(q - 1) > -1 And Game.Data.MapObj(0).HexObj(i, k).RiverType(q - 1) > -1 And TempAreaMatrix(tcoord.x, tcoord.y) > 0 Then
                                    AreaBridges(TempAreaMatrix(i, k)).Add(TempAreaMatrix(tcoord.x, tcoord.y), 0, i, k, tcoord.x, tcoord.y, 0, True, False)
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next


        ' RealAreaCount keeps the number of areas made by seeding; any number above it from here
        ' on is an extra area.
        RealAreaCount = AreaCount


        q = 1
        ' AreaIsExtra starts all False at the seeded count and grows by one slot per extra area.
        ReDim AreaIsExtra(AreaCount)
        u = -1
        ReDim TempAreaWideMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        ReDim AreaNotInAreaMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
        Do While q = 1    'makes outer 4 border strips for standard areas (and for builds new areas for hexes in no area)
            q = 0
            u = u + 1
            For i = 0 To Game.Data.MapObj(0).MapWidth
                For k = 0 To Game.Data.MapObj(0).MapHeight
                    slindex = 4
                    ' Round u spreads from land hexes whose ring number equals u. In round 0 the
                    ' starters are hexes in a narrow area whose Regime differs from
                    ' GetGameDataTurn. A ring below 4 keeps any hex spreading, so up to four rings
                    ' get marked around those hexes; from ring 4 on only hexes still inside such
                    ' narrow areas spread, and then only into hexes allied with them or of their
                    ' own regime.
                    If (AreaMatrixNarrow(i, k) > 0 And Not Game.Data.MapObj(0).HexObj(i, k).Regime = GetGameDataTurn) Or ((TempAreaWideMatrix(i, k) > 0) And TempAreaWideMatrix(i, k) < slindex) Then
                        If Not Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(i, k).LandscapeType).IsSea Then
                            If TempAreaWideMatrix(i, k) = u Then
                                For ij = 1 To 6
                                    tcoord = Game.HandyFunctionsObj.HexNeighbour(i, k, 0, ij)
                                    If tcoord.onmap Then
                                        If Not Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).LandscapeType).IsSea Then
                                            If TempAreaWideMatrix(tcoord.x, tcoord.y) = 0 Then
                                                ' Land hexes of the current regime that lie outside
                                                ' every narrow area are never marked, and sea hexes
                                                ' are never marked or spread from; both are left for
                                                ' the extra-area step.
                                                If Not (AreaMatrixNarrow(tcoord.x, tcoord.y) = 0 And Game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).Regime = GetGameDataTurn) Then
                                                    If Game.HandyFunctionsObj.IsAlliedOrSelf(Game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).Regime, Game.Data.MapObj(0).HexObj(i, k).Regime, False) Or u < slindex Then

                                                        AreaNotInAreaMatrix(tcoord.x, tcoord.y) = 1
                                                        TempAreaWideMatrix(tcoord.x, tcoord.y) = u + 1
                                                        q = 1
                                                    End If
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
        Loop


        m = 0
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                ' Builds extra areas. A land hex in a wide area but no narrow area, and not marked
                ' above, starts a new area numbered after all current ones and flagged in
                ' AreaIsExtra. The fill below writes that number into both AreaMatrixNarrow and
                ' AreaMatrixWide for every hex it reaches, so the main scan never starts a second
                ' area inside it.
                If AreaMatrixNarrow(i, k) = 0 And AreaMatrixWide(i, k) > 0 And AreaNotInAreaMatrix(i, k) = 0 Then
                    If Not Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(i, k).LandscapeType).IsSea Then
                        AreaCount += 1
                        ReDim Preserve AreaCenter(AreaCount)
                        ReDim Preserve AreaBridges(AreaCount)
                        ReDim Preserve AreaIsExtra(AreaCount)
                        AreaBridges(AreaCount) = New SimpleList
                        AreaIsExtra(AreaCount) = True
                        AreaCenter(AreaCount).x = i
                        AreaCenter(AreaCount).y = k
                        AreaCenter(AreaCount).onmap = True
                        ' The scratch matrices are cleared for every new extra area, so each one
                        ' costs a fresh whole-map allocation plus its fill rounds.
                        ReDim TempAreaMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
                        ReDim TempAreaWideMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
                        TempAreaWideMatrix(i, k) = 1
                        TempAreaMatrix(i, k) = 1

                        AreaMatrixNarrow(i, k) = AreaCount
                        AreaMatrixWide(i, k) = AreaCount
                        q = 1
                        u = 0
                        Do While q = 1 'makes connected areas
                            q = 0
                            u += 1

                            For m = 0 To Game.Data.MapObj(0).MapWidth
                                For kl = 0 To Game.Data.MapObj(0).MapHeight
                                    If TempAreaWideMatrix(m, kl) = u And AreaNotInAreaMatrix(m, kl) = 0 Then
                                        For ij = 1 To 6
                                            tcoord = Game.HandyFunctionsObj.HexNeighbour(m, kl, 0, ij)
                                            If tcoord.onmap = True Then

                                                ' The fill spreads only from unmarked hexes, into
                                                ' unmarked land hexes that are in a wide area but no
                                                ' narrow area and share the Regime of the hex
                                                ' spreading into them.
                                                If (TempAreaWideMatrix(tcoord.x, tcoord.y) = 0 And AreaNotInAreaMatrix(tcoord.x, tcoord.y) = 0) AndAlso (AreaMatrixNarrow(tcoord.x, tcoord.y) = 0 And AreaMatrixWide(tcoord.x, tcoord.y) > 0) Then
                                                    If Not Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).LandscapeType).IsSea Then
                                                        If Game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).Regime = Game.Data.MapObj(0).HexObj(m, kl).Regime Then
                                                            TempAreaMatrix(tcoord.x, tcoord.y) = 1
                                                            TempAreaWideMatrix(tcoord.x, tcoord.y) = u + 1


                                                            AreaMatrixNarrow(tcoord.x, tcoord.y) = AreaCount
                                                            AreaMatrixWide(tcoord.x, tcoord.y) = AreaCount

                                                            q = 1
                                                        End If
                                                    End If
                                                End If
                                                ' When the starting hex's regime, by GetRegime, is
                                                ' not the current one, the fill also looks two steps
                                                ' out: a qualifying hex next to any land neighbour
                                                ' joins even if that neighbour did not qualify, so
                                                ' such extra areas can span a one-hex gap. The hex
                                                ' reached this way still gets ring u+1.
                                                If Not GetGameDataTurn() = GetRegime(Game.Data.MapObj(0).HexObj(i, k).Regime) Then
                                                    If Not Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(tcoord.x, tcoord.y).LandscapeType).IsSea Then

                                                        For t = 1 To 6

                                                            tnewcoord = Game.HandyFunctionsObj.HexNeighbour(tcoord.x, tcoord.y, 0, t)
                                                            If tnewcoord.onmap = True Then

                                                                If (TempAreaWideMatrix(tnewcoord.x, tnewcoord.y) = 0 And AreaNotInAreaMatrix(tnewcoord.x, tnewcoord.y) = 0) AndAlso (AreaMatrixNarrow(tnewcoord.x, tnewcoord.y) = 0 And AreaMatrixWide(tnewcoord.x, tnewcoord.y) > 0) Then
                                                                    If Not Game.Data.LandscapeTypeObj(Game.Data.MapObj(0).HexObj(tnewcoord.x, tnewcoord.y).LandscapeType).IsSea Then

                                                                        If Game.Data.MapObj(0).HexObj(tnewcoord.x, tnewcoord.y).Regime = Game.Data.MapObj(0).HexObj(m, kl).Regime Then

                                                                            TempAreaMatrix(tnewcoord.x, tnewcoord.y) = 1
                                                                            TempAreaWideMatrix(tnewcoord.x, tnewcoord.y) = u + 1

                                                                            AreaMatrixNarrow(tnewcoord.x, tnewcoord.y) = AreaCount
                                                                            AreaMatrixWide(tnewcoord.x, tnewcoord.y) = AreaCount


                                                                            q = 1

                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Next

                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            Next
                        Loop

                    End If
                ElseIf AreaMatrixNarrow(i, k) = 0 And AreaMatrixWide(i, k) > 0 And AreaNotInAreaMatrix(i, k) = 1 Then
                    ' A marked hex joins the area of the nearest hex, at distance 1 to 10
                    ' - 1, whose area centre has the same owner by GetRegime. If none qualifies,
                    ' the hex is left for the later step that copies its wide number. This scans
                    ' the whole map for each such hex, so cost grows with the square of the map
                    ' size.
                    sindex = -1
                    dist = 9999
                    For m = 0 To Game.Data.MapObj(0).MapWidth
                        For kl = 0 To Game.Data.MapObj(0).MapHeight
                            ij = AreaMatrixWide(m, kl)

                            If GetRegime(Game.Data.MapObj(0).HexObj(AreaCenter(ij).x, AreaCenter(ij).y).Regime) = GetRegime(Game.Data.MapObj(0).HexObj(i, k).Regime) Then
                                t = Game.HandyFunctionsObj.Distance(i, k, 0, m, kl, 0, 9)

                                ' t above 0 leaves out the hex itself. The search covers every
                                ' hex, and areas created earlier in this same scan are already in
                                ' AreaMatrixWide, so they can be chosen too.
                                If t > 0 And t < 10 Then
                                    ' The strict comparison keeps the hex found first in scan
                                    ' order when two are equally near.
                                    If t < dist Then
                                        dist = t
                                        sindex = ij
                                    End If
                                End If
                            End If
                        Next
                    Next
                    If sindex > -1 Then
                        AreaMatrixNarrow(i, k) = sindex
                        AreaMatrixWide(i, k) = sindex
                    End If

                End If
            Next
        Next


        ' ReDim Preserve can only keep data when the last dimension changes, so each area-by-area
        ' matrix is copied out, reallocated at the final AreaCount, and copied back. Rows and
        ' columns for extra areas start at 0.
        ReDim TempAreaMatrix(AreaCount, AreaCount)
        ReDim TempAreaWideMatrix(AreaCount, AreaCount)
        For i = 0 To AreaBorder.GetUpperBound(0)
            For k = 0 To AreaBorder.GetUpperBound(0)
                TempAreaMatrix(i, k) = AreaBorder(i, k)
                TempAreaWideMatrix(i, k) = AreaWideBorder(i, k)
            Next
        Next

        ReDim AreaBorder(AreaCount, AreaCount)
        ReDim AreaWideBorder(AreaCount, AreaCount)
        For i = 0 To AreaCount
            For k = 0 To AreaCount
                AreaBorder(i, k) = TempAreaMatrix(i, k)
                AreaWideBorder(i, k) = TempAreaWideMatrix(i, k)
            Next
        Next

        ReDim TempAreaMatrix(AreaCount, AreaCount)
        ReDim TempAreaWideMatrix(AreaCount, AreaCount)
        For i = 0 To AreaNarrowBorder.GetUpperBound(0)
            For k = 0 To AreaNarrowBorder.GetUpperBound(0)
                TempAreaMatrix(i, k) = AreaBroadBorder(i, k)
                TempAreaWideMatrix(i, k) = AreaNarrowBorder(i, k)
            Next
        Next

        ReDim AreaBroadBorder(AreaCount, AreaCount)
        ReDim AreaNarrowBorder(AreaCount, AreaCount)
        For i = 0 To AreaCount
            For k = 0 To AreaCount
                AreaBroadBorder(i, k) = TempAreaMatrix(i, k)
                AreaNarrowBorder(i, k) = TempAreaWideMatrix(i, k)
            Next
        Next


        ReDim TempAreaMatrix(AreaCount, AreaCount)
        For i = 0 To AreaBorderNoBridge.GetUpperBound(0)
            For k = 0 To AreaBorderNoBridge.GetUpperBound(0)
                TempAreaMatrix(i, k) = AreaBorderNoBridge(i, k)
            Next
        Next
        ReDim AreaBorderNoBridge(AreaCount, AreaCount)
        For i = 0 To AreaCount
            For k = 0 To AreaCount
                AreaBorderNoBridge(i, k) = TempAreaMatrix(i, k)
            Next
        Next


        ReDim Preserve AreaIsExtra(AreaCount)
        For i = 1 To AreaCount
            If AreaIsExtra(i) = True Then
                ReDim TempAreaMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
                ReDim TempAreaWideMatrix(Game.Data.MapObj(0).MapWidth, Game.Data.MapObj(0).MapHeight)
            End If
        Next
        ' Links each extra area to the non-extra areas it touches. The score for a touching pair
        ' is the hex distance between the two centres, written to every border matrix in both
        ' directions; no entries are made here between two extra areas.
        For m = 0 To Game.Data.MapObj(0).MapWidth
            For kl = 0 To Game.Data.MapObj(0).MapHeight
                If AreaMatrixNarrow(m, kl) > 0 Then

                    ij = AreaMatrixNarrow(m, kl)
                    If AreaIsExtra(ij) = True Then
                        For q = 1 To 6

                            tcoord = Game.HandyFunctionsObj.HexNeighbour(m, kl, 0, q)
                            If tcoord.onmap = True Then
                                t = AreaMatrixNarrow(tcoord.x, tcoord.y)
                                If t > 0 And Not AreaIsExtra(t) Then
                                    dist = Game.HandyFunctionsObj.Distance(AreaCenter(ij).x, AreaCenter(ij).y, 0, AreaCenter(t).x, AreaCenter(t).y, 0, 9999)
                                    ' dist depends only on the two centres, so the first touching
                                    ' hex pair sets the entry and later pairs for the same two
                                    ' areas find the same value and change nothing.
                                    If AreaBorder(ij, t) = 0 Or dist < AreaBorder(ij, t) Then
                                        AreaBorder(ij, t) = dist
                                        AreaWideBorder(ij, t) = dist
                                        ' AreaBroadBorder is only ever raised here: it ends as the
                                        ' larger of its old value and the centre distance.
                                        ' Example: an old broad value of 5 and a centre distance
                                        ' of 7 give 7.
                                        If dist > AreaBroadBorder(ij, t) Then
                                            AreaBroadBorder(ij, t) = dist
                                            AreaBroadBorder(t, ij) = dist
                                        End If
                                        AreaNarrowBorder(ij, t) = dist
                                        AreaBorderNoBridge(ij, t) = dist
                                        AreaBorder(t, ij) = dist
                                        AreaWideBorder(t, ij) = dist
                                        AreaNarrowBorder(t, ij) = dist
                                        AreaBorderNoBridge(t, ij) = dist
                                    End If

                                End If
                            End If
                        Next

                        ' Scans a 17-by-17 box of map indexes around each extra-area hex, clipped
                        ' to the map, and raises the broad link to every non-extra area found
                        ' there to at least the centre distance, so nearby areas get a broad entry
                        ' without touching. The box is measured in array coordinates, not hex
                        ' distance.
                        For n = m - 8 To m + 8
                            For tj = kl - 8 To kl + 8
                                If n >= 0 And n <= Game.Data.MapObj(0).MapWidth And tj >= 0 And tj <= Game.Data.MapObj(0).MapHeight Then
                                    t = AreaMatrixNarrow(n, tj)
                                    If t > 0 And Not AreaIsExtra(t) Then
                                        dist = Game.HandyFunctionsObj.Distance(AreaCenter(ij).x, AreaCenter(ij).y, 0, AreaCenter(t).x, AreaCenter(t).y, 0, 9999)

                                        If dist > AreaBroadBorder(ij, t) Then
                                            AreaBroadBorder(ij, t) = dist
                                            AreaBroadBorder(t, ij) = dist
                                        End If

                                    End If
                                End If
                            Next
                        Next

                    End If

                End If
            Next
        Next

        If tlog Then AddLog("")
        If tlog Then AddLog("AREAMATRIX NARROW + WIDE AFTER EXTRA AREAS")
        If tlog Then AddLog("Real Area Count = " & Trim(Str(RealAreaCount)))
        If tlog Then AddLog("(total) Area Count = " & Trim(Str(AreaCount)))

        If ScreenyLog Then
            If tlog Then AddLog("Screenshots has been made.")
            Screenshot(1, "AREAMATRIX_NARROW_AFTER_EXTRA_AREA", AreaMatrixNarrow)
            Screenshot(1, "AREAMATRIX_WIDE_AFTER_EXTRA_AREA", AreaMatrixWide)
        End If

        ' Marked hexes that found no area close by still have no narrow number, so they take their
        ' wide-pass area instead. After this, a hex with a wide area but narrow 0 can only be a
        ' sea hex, since every unmarked land hex got an extra area above.
        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                If AreaMatrixNarrow(i, k) = 0 And AreaMatrixWide(i, k) > 0 And AreaNotInAreaMatrix(i, k) = 1 Then
                    AreaMatrixNarrow(i, k) = AreaMatrixWide(i, k)
                End If
            Next
        Next

        If tlog Then AddLog("")
        If tlog Then AddLog("AREAMATRIX NARROW AFTER GIVING ANY 0 SETTINGS THE AREAMATRIX WIDE SETTING ")
        If ScreenyLog Then
            If tlog Then AddLog("Screenshot has been made.")
            Screenshot(1, "AREAMATRIX_NARROW_AFTER_WIDECHECK", AreaMatrixNarrow)
        End If


        ' SeaBorder(zone, area) counts the touching pairs between a zone's sea hexes and adjacent
        ' land hexes in a wide area for which IsHexPort is True. Example: a port touching three
        ' hexes of zone 2 adds 3 to SeaBorder(2, its area).
        ReDim SeaBorder(SeaCount, AreaCount)

        For i = 0 To Game.Data.MapObj(0).MapWidth
            For k = 0 To Game.Data.MapObj(0).MapHeight
                If SeaMatrix(i, k) > 0 Then
                    For q = 1 To 6
                        tcoord = Game.HandyFunctionsObj.HexNeighbour(i, k, 0, q)
                        If tcoord.onmap Then

                            If SeaMatrix(tcoord.x, tcoord.y) = 0 And AreaMatrixWide(tcoord.x, tcoord.y) > 0 Then
                                If Game.HandyFunctionsObj.IsHexPort(tcoord.x, tcoord.y, 0) = True Then
                                    SeaBorder(SeaMatrix(i, k), AreaMatrixWide(tcoord.x, tcoord.y)) = SeaBorder(SeaMatrix(i, k), AreaMatrixWide(tcoord.x, tcoord.y)) + 1
                                End If

                            End If

                        End If
                    Next
                End If
            Next
        Next

        ' AreaStrength is only sized to the final area count here.
        ReDim AreaStrength(AreaCount)
        ReDim AreaFuzzyVP(AreaCount)
        actualvp = 0
        fuzzyvp = 0
        ReDim TempAreaVP(AreaCount)
        ' Pass 1 sets every area's value to its centre hex's VP plus AIVP and snapshots it in
        ' TempAreaVP; pass 2 smooths from that snapshot, so the results do not depend on the order
        ' areas are visited.
        For i = 1 To 2
            For k = 1 To AreaCount
                If i = 1 Then
                    AreaFuzzyVP(k) = Game.Data.MapObj(0).HexObj(AreaCenter(k).x, AreaCenter(k).y).VP + Game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(AreaCenter(k).x, AreaCenter(k).y)
                    TempAreaVP(k) = AreaFuzzyVP(k)
                Else
                    actualvp = 0
                    fuzzyvp = 0
                    ' AreaBorder is read after widening, so the centre-distance links of extra
                    ' areas take part in the smoothing too.
                    For q = 1 To AreaCount
                        If AreaBorder(k, q) > 0 Or k = q Then ' -> k = q only if we are looking at own area
                            ' Only areas worth at least as much as this one are averaged in, so
                            ' smoothing can pull an area up toward richer neighbours but never
                            ' down. Weights fall with border distance: 10 for the area
                            ' itself and for borders up to 5, then 6 up to 10, then 3 up
                            ' to 15, and none beyond. Own value 2 at weight W
                            ' plus one neighbour worth 10 at weight 6 gives (2W + 60) / (W + 6).
                            If TempAreaVP(q) >= TempAreaVP(k) Then
                                If k = q Then
                                    fuzzyvp += 10 * TempAreaVP(q)
                                    actualvp += 10

                                ElseIf AreaBorder(k, q) <= 5 Then
                                    fuzzyvp += 10 * TempAreaVP(q)
                                    actualvp += 10

                                ElseIf AreaBorder(k, q) <= 10 Then
                                    fuzzyvp += 6 * TempAreaVP(q)
                                    actualvp += 6
                                ElseIf AreaBorder(k, q) <= 15 Then
                                    fuzzyvp += 3 * TempAreaVP(q)
                                    actualvp += 3
                                End If
                            End If
                        End If
                    Next
                    ' The area always counts itself at weight 10, so actualvp is at least 10 by
                    ' here. Example: own value 2 with one neighbour worth 10 at weight 6 gives 80
                    ' / 16 = 5; CInt rounds halves to even, so 25 / 10 = 2.5 would give 2.
                    If actualvp > 0 Then
                        AreaFuzzyVP(k) = Max(0, CInt(fuzzyvp / actualvp))
                    End If
                End If

            Next
        Next
        ' Every slot, 0 included, gets a value of at least 1, so an area with no value and no
        ' richer neighbours ends at 1.
        For i = 0 To AreaCount
            If AreaFuzzyVP(i) < 1 Then AreaFuzzyVP(i) = 1
        Next

        ReDim AreaDefensive(AreaCount)
        ' AreaDefensive(n) becomes the highest AIDefense value over the hexes of narrow area n,
        ' starting from 0, so negative values never show. Hexes outside every narrow area feed
        ' slot 0, and without an AIDefense layer every entry stays 0.
        If Not IsNothing(Game.Data.RegimeObj(GetGameDataTurn).AIDefense(0)) Then
            For i = 0 To Game.Data.MapObj(0).MapWidth
                For k = 0 To Game.Data.MapObj(0).MapHeight
                    fuzzyvp = Game.Data.RegimeObj(GetGameDataTurn).AIDefense(0).Value(i, k)
                    If fuzzyvp > AreaDefensive(AreaMatrixNarrow(i, k)) Then
                        AreaDefensive(AreaMatrixNarrow(i, k)) = fuzzyvp
                    End If
                Next
            Next
        End If

        ' CorpsTopRatio is only sized to the final area count here.
        ReDim CorpsTopRatio(AreaCount)
        If tlog Then
            AddLog("")
            AddLog("AREA DATA CREATED:")
            For i = 1 To AreaCount

                AddLog("")
                ' Each area's log line shows its number, its name, its smoothed value and the raw
                ' VP of its centre hex.
                AddLog(Trim(Str(i)) & ", " & GetAreaName(i, False) & " , " & Str(AreaFuzzyVP(i)) & " fuzzy VP, " & Trim(Str(Game.Data.MapObj(0).HexObj(AreaCenter(i).x, AreaCenter(i).y).VP)))
                AddLog("AreaDefensive is set to: " & Trim(Str(AreaDefensive(i))))


                AddLog("")
                AddLog("BRIDGES TOO:")
                ' One line per bridge record, so areas joined by several bridge sides are listed
                ' several times.
                For k = 0 To AreaBridges(i).Counter
                    AddLog("* " & GetAreaName(AreaBridges(i).Id(k), True))
                Next

                AddLog("")
                AddLog("SEABORDER TOO:")
                ' Sea zones are numbered from 1, so row 0 of SeaBorder is never read here.
                For k = 1 To SeaCount
                    If SeaBorder(k, i) > 0 Then
                        AddLog("* Connection to Sea # " & Str(k))
                    End If
                Next

                AddLog("")
                AddLog("REGULAR BORDERS MATRIX:")
                For ij = 1 To AreaCount
                    If AreaBorder(i, ij) > 0 Then
                        AddLog(GetAreaName(i, True) & " => " & GetAreaName(ij, True) & " = " & Trim(Str(AreaBorder(i, ij))))
                    End If
                Next

                AddLog("")
                AddLog("NARROW BORDERS MATRIX:")
                For ij = 1 To AreaCount
                    If AreaNarrowBorder(i, ij) > 0 Then
                        AddLog(GetAreaName(i, True) & " => " & GetAreaName(ij, True) & " = " & Trim(Str(AreaNarrowBorder(i, ij))))
                    End If
                Next

                AddLog("")
                AddLog("BROAD BORDERS MATRIX:")
                For ij = 1 To AreaCount
                    If AreaBroadBorder(i, ij) > 0 Then
                        AddLog(GetAreaName(i, True) & " => " & GetAreaName(ij, True) & " = " & Trim(Str(AreaBroadBorder(i, ij))))
                    End If
                Next

                AddLog("")
                AddLog("NO BRIDGE BORDERS MATRIX:")
                For ij = 1 To AreaCount
                    ' Prints the no-bridge score for every pair that has any of the other three
                    ' border kinds, so a pair linked only in some other way shows 0 here.
                    If AreaBorder(i, ij) > 0 Or AreaNarrowBorder(i, ij) > 0 Or AreaBroadBorder(i, ij) > 0 Then
                        AddLog(GetAreaName(i, True) & " => " & GetAreaName(ij, True) & " = " & Trim(Str(AreaBorderNoBridge(i, ij))))
                    End If
                Next

            Next
        End If

    End Sub

End Class
