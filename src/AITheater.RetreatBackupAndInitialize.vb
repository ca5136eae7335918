' Builds an AI theater's planning matrices for one front and works out how far back the front
' should be willing to fall. Initialize sets the window bounds and then builds the owner,
' front-area, supply, troop, pressure, ratio and bottleneck matrices. For stances 1 and 2 it also
' calls ModifyRetreatBackup, which sorts front hexes into 1000-wide bands of a route matrix, picks
' a band to hold, raises retreatBackup behind it and sets riverLineSegmentForce. Initialize then
' derives LowestRetreatModifierAllowed and Score from retreatBackup and UnitCountRatio. When
' riverLineSegmentForce is positive, units on the held side try to blow bridges toward the far
' side. Several matrices are cloned into orig* fields as snapshots while this runs.
Partial Public Class AITheater

    ''' <summary>
    ''' Reads FrontArea, FriendlySupply, Owner, enemyDistance, ai.probableOwner and the existing
    ''' retreatBackup, so Initialize calls it only after building all of them. It always rewrites
    ''' riverLineSegment, but changes retreatBackup and riverLineSegmentForce only when a band is
    ''' chosen.
    ''' </summary>
    Public Sub ModifyRetreatBackup()
        ' After expansion, works is read in bands of 1000: band i is the open range from i*1000 to
        ' (i+1)*1000. Front hexes start at 9000 unless they get a supply value, and hexes outside
        ' this front start at 9999; a value exactly on a multiple of 1000 belongs to no band.
        Dim works As New AIMatrix(ai, Width, Height, Top, Left)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim lowestzone As Integer
        Dim highestzone As Integer
        Dim highrestriskzone As Integer
        Dim c As Integer

        Dim z As Integer

        Dim e As Coordinate
        Dim zone As Integer
        Dim goodorder As Boolean
        Dim As1 As Integer
        Dim supplyValue As Integer
        Dim dummer As Integer

        Dim lowestrender As Integer
        Dim mobiledraw As Integer
        Dim numbertochange As Integer

        Dim pmax As Integer

        Dim advantageAt As Integer
        Dim disadvantageAt As Integer
        Dim totalEnemyHP As Integer
        Dim tone As Single
        Dim emodifier As Single

        Dim tZone As Integer
        Dim tn As Coordinate
        Dim tz As Single

        Dim aa As Integer
        Dim hp1 As Integer
        Dim hp2 As Integer
        Dim mobileUnits As Integer

        Dim tempScore As Integer
        Dim tUnit As Integer
        Dim unitCounter As Integer
        Dim friendlyCount As Integer
        Dim enemyCount As Integer
        Dim friendlyTotal As Integer
        Dim enemyTotal As Integer

        lowestrender = 9999
        lowestzone = -1
        goodorder = False

        For x = 0 To Width
            For y = 0 To Height

                ' Every hex is cleared here, so the side markings written once a band is chosen
                ' never mix with those from an earlier call.
                riverLineSegment.Value(x, y) = 0

                works.Value(x, y) = 9000

                If FrontArea.Value(x, y) = front.FrontID Then

                    ' Only front hexes within 75% supply range can take their supply value as a
                    ' starting value; every other front hex keeps 9000.
                    supplyValue = FriendlySupply.Value(x, y)
                    If supplyValue <= ai.VAR_SUPPLY_75PERCENT_RANGE Then
                        goodorder = False
                        ' Checks the six neighbours (directions 1 to 6). Any neighbour that lies
                        ' outside this front's area and is owned by side 1 makes the hex a
                        ' starting hex.
                        z = 1
                        Do
                            e = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, z)
                            If e.onmap And e.x <= Width And e.y <= Height Then
                                If FrontArea.Value(e.x, e.y) <> front.FrontID Then If Owner.Value(e.x, e.y) = 1 Then goodorder = True
                            End If
                            z = z + 1
                        Loop While z <= 6

                        ' A hex on the window border also qualifies when the map continues past
                        ' that border, because its outside neighbours are not in the matrix. For
                        ' example, x = 0 with Left = 5 qualifies, while x = 0 with Left = 0 does
                        ' not.
                        If goodorder = False Then
                            If x = 0 And Left > 0 Then goodorder = True
                            If x = Width And Left + x < ai.game.Data.MapObj(0).MapWidth Then goodorder = True
                            If y = 0 And Top > 0 Then goodorder = True
                            If y = Height And Top + y < ai.game.Data.MapObj(0).MapHeight Then goodorder = True
                        End If

                        ' A supply value of 0 qualifies in every case, whatever the neighbour and
                        ' border tests gave.
                        If FriendlySupply.Value(x, y) = 0 Then goodorder = True

                        If goodorder = True Then works.Value(x, y) = FriendlySupply.Value(x, y)

                    End If


                    ' This runs after the supply test, so a hex probably held by side 2 never
                    ' keeps a starting value.
                    If ai.probableOwner.Value(GetRealX(x), y + Top) = 2 Then
                        works.Value(x, y) = 9000
                    End If


                Else
                    works.Value(x, y) = 9999
                End If
            Next
        Next

        ' From here on works is read only through its bands (band 0 is 1 to 999, band 1 is 1001 to
        ' 1999, and so on) and through the 9999 marker.
        works.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, Owner, 1, True, True, False, 0, False, 1, 1000, Nothing)

        c = c


        If front.FrontID = 3 Then
            c = c
        End If

        ' Per-band tallies indexed by band number. The counting loop fills only indices 0 to 8;
        ' the rest stay zero or False.
        Dim friendlyrear(99) As Boolean
        Dim friendlydraw(99) As Integer
        Dim enemyMobiles(99) As Integer
        Dim enemydraw(99) As Integer
        Dim friendlyMobiles(99) As Integer
        Dim enemyrear(99) As Boolean
        Dim rearVP(99) As Integer

        ' goodorder now means the previous band held at least one front hex. Once a band is empty,
        ' every later band is skipped and keeps zero tallies.
        goodorder = True
        tempScore = 0
        friendlyTotal = 0
        enemyTotal = 0
        dummer = 0
        i = 0

        Do

            If goodorder Then

                goodorder = False
                friendlyCount = 0
                enemyCount = 0
                mobiledraw = 0
                totalEnemyHP = 0


                For x = 0 To Width
                    For y = 0 To Height

                        If FrontArea.Value(x, y) = front.FrontID Then

                            ' tempScore counts, on the first pass only, front hexes whose works
                            ' value is below 9000. One fifteenth of it is the largest enemy count
                            ' a band may hold and still count as rear.
                            If i = 0 And works.Value(x, y) < 9000 Then
                                tempScore = tempScore + 1
                            End If

                            ' Example: for i = 2, a value of 2400 counts, while 2000 and 3000 do
                            ' not.
                            If works.Value(x, y) > i * 1000 And works.Value(x, y) < (i + 1) * 1000 Then

                                goodorder = True
                                ' friendlyTotal and enemyTotal add up owner counts across all
                                ' bands and later set the significance thresholds.
                                If Owner.Value(x, y) = 1 Then
                                    friendlyCount += 1
                                    friendlyTotal += 1
                                ElseIf Owner.Value(x, y) = 2 Then
                                    enemyCount += 1
                                    enemyTotal += 1
                                End If

                                ' The mobile counts use ai.probableOwner at real map coordinates,
                                ' not Owner. rearVP keeps the highest VP among the band's
                                ' probably-friendly hexes.
                                If ai.probableOwner.Value(GetRealX(x), y + Top) = 1 Then
                                    mobiledraw += 1
                                    If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP > rearVP(i) Then rearVP(i) = ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP
                                ElseIf ai.probableOwner.Value(GetRealX(x), y + Top) = 2 Then
                                    totalEnemyHP += 1
                                End If


                            End If

                        End If

                    Next
                Next

                enemydraw(i) = enemyCount
                friendlydraw(i) = friendlyCount
                enemyMobiles(i) = totalEnemyHP
                friendlyMobiles(i) = mobiledraw

                ' Example: tempScore 45 gives CInt(3) = 3, so a band with friendly hexes and at
                ' most 3 enemy hexes is friendly rear. enemyrear applies the same limit to the
                ' probable-owner counts.
                If friendlyCount > 0 And enemyCount <= CInt(tempScore / 15) Then
                    friendlyrear(i) = True
                End If

                If mobiledraw > 0 And totalEnemyHP <= CInt(tempScore / 15) Then
                    enemyrear(i) = True
                End If


            End If
            ' Only bands 0 to 8 are counted, so works values of 9000 and above never fall in a
            ' band.
            i += 1
        Loop While i <= 8


        advantageAt = -1
        disadvantageAt = -1
        tone = 1
        lowestrender = -1


        i = 0
        goodorder = False

        ' A band is significant when it holds more than a tenth of all enemy hexes or more than a
        ' fifth of all friendly ones. advantageAt ends at the last band of the leading run of
        ' significant friendly-rear bands, because the first significant non-rear band sets
        ' goodorder and stops further updates. disadvantageAt ends at the last significant band
        ' with any hexes. Index 9 holds zeros, so it never qualifies.
        Do

            If enemydraw(i) > enemyTotal / 10 Or friendlydraw(i) > friendlyTotal / 5 Then
                If friendlyrear(i) = True And goodorder = False Then advantageAt = i
                If friendlyrear(i) = False Then goodorder = True
                If friendlydraw(i) > 0 Or enemydraw(i) > 0 Then disadvantageAt = i
            End If

            i += 1
        Loop While i <= 9

        If ai.game.Data.Turn = 1 Then
            c = c
        End If

        ' Scoring needs a significant band deeper than the advantage band. Otherwise lowestrender
        ' stays -1 and nothing below touches retreatBackup, riverLineSegment markings or
        ' riverLineSegmentForce.
        If advantageAt > -1 And disadvantageAt > advantageAt Then

            ' tone starts at 1, is built from the candidate band and the band behind it, and is
            ' then compared with front.AverageStrength.
            If enemyrear(advantageAt) = False Then tone += 0.5
            ' tz is the share of the next band's friendly-owned hexes that are not probably held
            ' by side 1, and a larger share needs fewer mobile hexes to earn a bonus. Example: 30
            ' probably-friendly out of 50 friendly-owned gives tz = 0.4. That fails the 0.5 test
            ' but passes the 0.25 test with 30 > 20, adding 0.4.
            If friendlydraw(advantageAt + 1) > 0 And friendlyMobiles(advantageAt + 1) > 0 And friendlyMobiles(advantageAt + 1) < friendlydraw(advantageAt + 1) Then
                tz = CSng(friendlyMobiles(advantageAt + 1) / friendlydraw(advantageAt + 1))
                tz = 1 - tz
                If tz > 0.5 And friendlyMobiles(advantageAt + 1) > 10 Then
                    tone += 0.5
                ElseIf tz > 0.25 And friendlyMobiles(advantageAt + 1) > 20 Then
                    tone += 0.4
                ElseIf tz > 0.1 And friendlyMobiles(advantageAt + 1) > 40 Then
                    tone += 0.3
                ElseIf tz > 0.05 And friendlyMobiles(advantageAt + 1) > 80 Then
                    tone += 0.2
                End If
            End If

            If rearVP(advantageAt) >= rearVP(advantageAt + 1) Then tone += 0.5
            ' Scales tone by how the advantage band's friendly-owned count compares with the next
            ' band's probably-friendly count. With 40 against 10, 40 is below 80 but reaches 40,
            ' so tone is multiplied by 1.4. A next-band count of 0 always passes the first test
            ' and gives 1.5.
            If friendlydraw(advantageAt) >= friendlyMobiles(advantageAt + 1) * 8 Then
                tone *= 1.5
            ElseIf friendlydraw(advantageAt) >= friendlyMobiles(advantageAt + 1) * 4 Then
                tone *= 1.4
            ElseIf friendlydraw(advantageAt) >= CInt(friendlyMobiles(advantageAt + 1) * 2.5) Then
                tone *= 1.3
            ElseIf friendlydraw(advantageAt) >= CInt(friendlyMobiles(advantageAt + 1) * 1.7) Then
                tone *= 1.2
            ElseIf friendlydraw(advantageAt) >= CInt(friendlyMobiles(advantageAt + 1) * 1.33) Then
                tone *= 1.1
            ElseIf friendlydraw(advantageAt) >= friendlyMobiles(advantageAt + 1) * 1 Then
                tone *= 1
            Else
                tone *= 0.8
            End If

            ' Applies only when ai.VAR_ZONES_TYPE = 2: a lower UnitCountRatio earns a larger
            ' bonus, and a ratio of 0.66 or more adds nothing.
            If ai.VAR_ZONES_TYPE = 2 Then
                If front.UnitCountRatio < 0.1 Then
                    tone += 1.5
                ElseIf front.UnitCountRatio < 0.2 Then
                    tone += 1
                ElseIf front.UnitCountRatio < 0.33 Then
                    tone += 0.5
                ElseIf front.UnitCountRatio < 0.5 Then
                    tone += 0.35
                ElseIf front.UnitCountRatio < 0.66 Then
                    tone += 0.2
                End If
            End If

            ' Example: 1 + 0.5 + 0.4 + 0.5 = 2.4, times 1.4 is 3.36, plus 0.4 is 3.76. That holds
            ' the band against an AverageStrength of 3.5 but not against 3.8.
            tone += 0.4
            If tone >= front.AverageStrength Then
                lowestrender = advantageAt
            Else
                ' When the band fails, the next band is tried once with the same tests but without
                ' the zones bonus or the final 0.4. This happens only if a significant band still
                ' lies deeper than the new candidate.
                advantageAt = advantageAt + 1
                tone = 1
                If disadvantageAt >= advantageAt + 1 Then

                    If enemyrear(advantageAt) = False Then tone += 0.5
                    If friendlydraw(advantageAt + 1) > 0 And friendlyMobiles(advantageAt + 1) > 0 And friendlyMobiles(advantageAt + 1) < friendlydraw(advantageAt + 1) Then
                        tz = CSng(friendlyMobiles(advantageAt + 1) / friendlydraw(advantageAt + 1))
                        tz = 1 - tz
                        If tz > 0.5 And friendlyMobiles(advantageAt + 1) > 10 Then
                            tone += 0.5
                        ElseIf tz > 0.25 And friendlyMobiles(advantageAt + 1) > 20 Then
                            tone += 0.4
                        ElseIf tz > 0.1 And friendlyMobiles(advantageAt + 1) > 40 Then
                            tone += 0.3
                        ElseIf tz > 0.05 And friendlyMobiles(advantageAt + 1) > 80 Then
                            tone += 0.2
                        End If
                    End If

                    If rearVP(advantageAt) >= rearVP(advantageAt + 1) Then tone += 0.5
                    If friendlydraw(advantageAt) >= friendlyMobiles(advantageAt + 1) * 8 Then
                        tone *= 1.5
                    ElseIf friendlydraw(advantageAt) >= friendlyMobiles(advantageAt + 1) * 4 Then
                        tone *= 1.4
                    ElseIf friendlydraw(advantageAt) >= CInt(friendlyMobiles(advantageAt + 1) * 2.5) Then
                        tone *= 1.3
                    ElseIf friendlydraw(advantageAt) >= CInt(friendlyMobiles(advantageAt + 1) * 1.7) Then
                        tone *= 1.2
                    ElseIf friendlydraw(advantageAt) >= CInt(friendlyMobiles(advantageAt + 1) * 1.33) Then
                        tone *= 1.1
                    ElseIf friendlydraw(advantageAt) >= friendlyMobiles(advantageAt + 1) * 1 Then
                        tone *= 1
                    Else
                        tone *= 0.8
                    End If

                    If tone >= front.AverageStrength Then lowestrender = advantageAt

                End If
            End If

        End If

        If front.FrontID = 2 Then
            c = c
        End If

        If lowestrender > -1 Then

            ' emodifier compares the chosen band's probably-friendly count with the next band's.
            ' When the first is not more than twice the second, emodifier keeps its default 0, so
            ' the product test below is met and non-stance-1 hexes deeper than the band get 999.
            If friendlyMobiles(lowestrender) > friendlyMobiles(lowestrender + 1) * 20 Then
                emodifier = 0.08
            ElseIf friendlyMobiles(lowestrender) > friendlyMobiles(lowestrender + 1) * 9 Then
                emodifier = 0.15
            ElseIf friendlyMobiles(lowestrender) > friendlyMobiles(lowestrender + 1) * 6 Then
                emodifier = 0.25
            ElseIf friendlyMobiles(lowestrender) > friendlyMobiles(lowestrender + 1) * 4 Then
                emodifier = 0.4
            ElseIf friendlyMobiles(lowestrender) > friendlyMobiles(lowestrender + 1) * 2 Then
                emodifier = 0.7
            End If

            For x = 0 To Width
                For y = 0 To Height

                    ' Only front hexes with enemyDistance below 8 are changed.
                    If FrontArea.Value(x, y) = front.FrontID And enemyDistance.Value(x, y) < 8 Then

                        ' A hex in the chosen band that touches the next band is set to 25, unless
                        ' it already holds more than 100.
                        If works.Value(x, y) > lowestrender * 1000 And works.Value(x, y) < (lowestrender + 1) * 1000 Then
                            c = 0

                            z = 0
                            Do
                                ' ai.TempHexNeighbour is called with directions 0 to 5, while
                                ' HexNeighbour above is called with 1 to 6.
                                e = ai.TempHexNeighbour(x, y, z)
                                If e.onmap And e.x <= Width And e.y <= Height Then
                                    If works.Value(e.x, e.y) > (lowestrender + 1) * 1000 And works.Value(e.x, e.y) < (lowestrender + 2) * 1000 Then
                                        c = 1
                                        Exit Do
                                    End If
                                End If
                                z = z + 1
                            Loop While z <= 5


                            If c = 1 Then
                                If retreatBackup.Value(x, y) <= 100 Then retreatBackup.Value(x, y) = 25
                            End If

                        ElseIf works.Value(x, y) > (lowestrender + 1) * 1000 Then
                            ' Hexes deeper than the chosen band, including works values of 9000
                            ' and above, are assigned only while retreatBackup is still 0 or 100.
                            ' Example: stance 2, AverageStrength 2.5, UnitCountRatio 0.9 and
                            ' emodifier 0.7 give a product of 1.575. That fails the 2.2 and 0.66
                            ' tests and passes the test against 3, so the hex gets 250.
                            If (retreatBackup.Value(x, y) = 0) Or (retreatBackup.Value(x, y) = 100) Then
                                If front.Stance = 1 Then
                                    retreatBackup.Value(x, y) = 999
                                Else
                                    If front.AverageStrength * front.UnitCountRatio * emodifier < 1 Then
                                        retreatBackup.Value(x, y) = 999
                                    Else
                                        If front.AverageStrength < 2.2 Or front.UnitCountRatio < 0.66 Then
                                            retreatBackup.Value(x, y) = 500
                                        Else
                                            If front.AverageStrength < 3 Or front.UnitCountRatio < 0.75 Then
                                                retreatBackup.Value(x, y) = 250
                                            Else
                                                If front.AverageStrength >= 3 Then
                                                    retreatBackup.Value(x, y) = 100
                                                Else
                                                    retreatBackup.Value(x, y) = 200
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

            ' hp1 starts at 1 so that, when no unit is counted, the ratio below comes out as 100
            ' instead of a division by zero.
            pmax = 0
            hp2 = 0
            hp1 = 1

            ' Marks the chosen band and every shallower band as side 1, and every other hex below
            ' 9999 as side 2. Hexes still at 9999 keep 0.
            For x = 0 To Width
                For y = 0 To Height
                    If works.Value(x, y) < 1000 * (lowestrender + 1) Then
                        riverLineSegment.Value(x, y) = 1
                    ElseIf works.Value(x, y) < 9999 Then
                        riverLineSegment.Value(x, y) = 2
                    End If
                Next
            Next

            ' Only units within 75% supply range count. Power on side 1 goes to pmax, and power on
            ' side 2 within 1 to 5 hexes of the enemy goes to hp2. All other counted power goes to
            ' hp1.
            For unitCounter = 0 To front.units.counter
                tUnit = front.units.unr(unitCounter)
                If FriendlySupply.Value(GetMatrixX(ai.game.Data.UnitObj(tUnit).X), ai.game.Data.UnitObj(tUnit).Y - Top) <= ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    If riverLineSegment.Value(GetMatrixX(ai.game.Data.UnitObj(tUnit).X), ai.game.Data.UnitObj(tUnit).Y - Top) = 1 Then
                        pmax = pmax + ai.game.Data.UnitObj(tUnit).TempUnitPower
                    ElseIf riverLineSegment.Value(GetMatrixX(ai.game.Data.UnitObj(tUnit).X), ai.game.Data.UnitObj(tUnit).Y - Top) = 2 Then
                        If enemyDistance.Value(GetMatrixX(ai.game.Data.UnitObj(tUnit).X), ai.game.Data.UnitObj(tUnit).Y - Top) < 6 And enemyDistance.Value(GetMatrixX(ai.game.Data.UnitObj(tUnit).X), ai.game.Data.UnitObj(tUnit).Y - Top) > 0 Then
                            hp2 = hp2 + ai.game.Data.UnitObj(tUnit).TempUnitPower
                        Else
                            hp1 = hp1 + ai.game.Data.UnitObj(tUnit).TempUnitPower
                        End If
                    Else
                        hp1 = hp1 + ai.game.Data.UnitObj(tUnit).TempUnitPower
                    End If
                End If
            Next
            ' Artillery units are tallied into the same three sums by the same rules.
            For unitCounter = 0 To front.artUnits.counter
                tUnit = front.artUnits.unr(unitCounter)
                If FriendlySupply.Value(GetMatrixX(ai.game.Data.UnitObj(tUnit).X), ai.game.Data.UnitObj(tUnit).Y - Top) <= ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    If riverLineSegment.Value(GetMatrixX(ai.game.Data.UnitObj(tUnit).X), ai.game.Data.UnitObj(tUnit).Y - Top) = 1 Then
                        pmax = pmax + ai.game.Data.UnitObj(tUnit).TempUnitPower
                    ElseIf riverLineSegment.Value(GetMatrixX(ai.game.Data.UnitObj(tUnit).X), ai.game.Data.UnitObj(tUnit).Y - Top) = 2 Then
                        If enemyDistance.Value(GetMatrixX(ai.game.Data.UnitObj(tUnit).X), ai.game.Data.UnitObj(tUnit).Y - Top) < 6 And enemyDistance.Value(GetMatrixX(ai.game.Data.UnitObj(tUnit).X), ai.game.Data.UnitObj(tUnit).Y - Top) > 0 Then
                            hp2 = hp2 + ai.game.Data.UnitObj(tUnit).TempUnitPower
                        Else
                            hp1 = hp1 + ai.game.Data.UnitObj(tUnit).TempUnitPower
                        End If
                    Else
                        hp1 = hp1 + ai.game.Data.UnitObj(tUnit).TempUnitPower
                    End If
                End If
            Next

            ' The result is the percentage of counted power not standing near the enemy on side 2.
            ' Example: pmax 300, hp1 101 and hp2 100 give 100 * 401 / 501 = 80.04, stored as 80.
            riverLineSegmentForce = CInt(100 * (pmax + hp1) / (hp2 + pmax + hp1))

        End If

    End Sub
    ''' <summary>
    ''' Builds every matrix the theater uses for this front in dependency order, and returns True
    ''' only if at least one bridge was blown. A tleft above -1 makes it use the given bounds;
    ''' otherwise SetMatrixDimensions sets them. extraAP, isArt and front2mode switch the
    ''' front-area, troop, move-cost and enemy move-cost options.
    ''' </summary>
    Public Function Initialize(ByVal Iteration As Integer, Optional ByVal extraAP As Integer = 0, Optional ByVal isArt As Boolean = False, Optional ByVal tleft As Integer = -1, Optional ByVal ttop As Integer = -1, Optional ByVal tright As Integer = -1, Optional ByVal tbottom As Integer = -1, Optional ByVal front2mode As Boolean = False) As Boolean

        EnemyUnitCounter = -1

        ' Width and Height are differences, and the loops run 0 To Width inclusive, so bounds 10
        ' to 20 give 11 columns.
        If tleft > -1 Then
            Left = tleft
            Top = ttop
            Right = tright
            Bottom = tbottom
            Width = Right - Left
            Height = Bottom - Top
        Else
            SetMatrixDimensions()
        End If

        Owner = ai.SetOwnerMatrix(Left, Top, Width, Height)

        Dim fxy As Boolean
        Dim testMatrix As AIMatrix
        Dim us As Integer
        Dim vs As Integer
        Dim aMatrix As AIMatrix
        Dim testValue As Integer
        Dim exportMatrix As AIMatrix
        Dim edgeMatrix As AIMatrix

        currentVP = 0
        ' currentVP sums VP over the whole map, not just this window, for hexes whose regime
        ' resolves to ai.GetGameDataTurn.
        For us = 0 To ai.map.MapWidth
            For vs = 0 To ai.map.MapHeight
                If ai.game.HandyFunctionsObj.GetRegime(ai.map.HexObj(us, vs).Regime) = ai.GetGameDataTurn Then
                    currentVP = currentVP + map.HexObj(us, vs).VP
                End If
            Next
        Next

        ' A default call picks the front area by DefensiveZone, then Stance 3, then receivedJoin,
        ' which passes -1 instead of FrontID. Any call with extraAP or isArt uses the plain
        ' FrontID variant.
        If extraAP = 0 And isArt = False Then
            If front.DefensiveZone > 0 Then
                FrontArea = ai.SetFrontAreaMatrix(Me, Owner, front.FrontID, True, False, False)
            Else
                If front.Stance = 3 Then
                    If front.receivedJoin > 0 Then
                        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, True, True)
                    Else
                        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, front.FrontID, False, True, True)
                    End If
                Else
                    If front.receivedJoin > 0 Then
                        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, True, False)
                    Else
                        FrontArea = ai.SetFrontAreaMatrix(Me, Owner, front.FrontID, False, True, False)
                    End If
                End If
            End If
        Else
            FrontArea = ai.SetFrontAreaMatrix(Me, Owner, front.FrontID, False, True, False)
        End If

        ' friendlySupplyIdeal values above ai.VAR_SUPPLY_MAXIMUM_RANGE are replaced with the 9999
        ' marker.
        friendlySupplyIdeal = New AIMatrix(ai, Width, Height, Top, Left)
        Setsupplymatrix(friendlySupplyIdeal, Owner, 1, True, 0, -1)
        friendlySupplyIdeal.SetAllValuesHigherThenXTo(ai.VAR_SUPPLY_MAXIMUM_RANGE, 9999)
        FriendlySupply = New AIMatrix(ai, Width, Height, Top, Left)
        Setsupplymatrix(FriendlySupply, Owner, 1, False, 0, -1)

        ' The troop and AP call differs by one flag between extraAP runs and default runs.
        ' origAllTroops then holds a clone of allTroops as built here.
        If extraAP > 0 Then
            ai.SetTroopsAndAPMatrix(allTroops, troopsMove, Width, Height, Left, Top, Nothing, -1, True, False, FrontArea, front.FrontID)
        Else
            ai.SetTroopsAndAPMatrix(allTroops, troopsMove, Width, Height, Left, Top, Nothing, -1, True, True, FrontArea, front.FrontID)
        End If
        origAllTroops = allTroops.Clone

        ' retreatBackup is set up here, well before ModifyRetreatBackup. Since that step
        ' overwrites only hexes holding 0, 100 or at most 100, these starting values decide which
        ' hexes it may change.
        InitializeRetreatBackup()

        GetInitialScores()

        Dim troopsMove2 As AIMatrix
        ' troopsMove2 is a masked and expanded copy of troopsMove, used only as the mask when
        ' widening frontAreaForExtraDefend.
        troopsMove2 = troopsMove.Clone
        troopsMove2.RemoveValuesByMask(Owner, 2, -1)
        troopsMove2.RemoveValuesByMask(FrontArea, front.FrontID, -1)
        troopsMove2.ExpandValueForAnyRegime(3, -1)

        ' FrontAreaForAttack widens the front area for this FrontID by 1 and drops Owner-0 hexes.
        ' frontAreaForExtraDefend widens that copy again with 4 under the troopsMove2 mask.
        FrontAreaForAttack = FrontArea.Clone
        FrontAreaForAttack.ExpandSpecificValueForAnyRegime(front.FrontID, 1)
        FrontAreaForAttack.RemoveValuesByMask(Owner, 0, -1)

        frontAreaForExtraDefend = FrontAreaForAttack.Clone
        frontAreaForExtraDefend.ExpandSpecificValueForAnyRegimeMasked(front.FrontID, 4, troopsMove2)

        ' frontAreaForExtraDefend is then cleared on friendly hexes that ai.frontMatrix marks 0
        ' and on every hex whose FrontArea is 0.
        For us = 0 To Width
            For vs = 0 To Height
                If ai.frontMatrix.Value(GetRealX(us), vs + Top) = 0 Then
                    If Owner.Value(us, vs) = 1 Then
                        frontAreaForExtraDefend.Value(us, vs) = 0
                    End If
                End If
                If FrontArea.Value(us, vs) = 0 Then frontAreaForExtraDefend.Value(us, vs) = 0
            Next
        Next

        vpMatrix = ai.SetAveragedVPMatrix(FrontArea, front.FrontID)
        vpMatrix.Percentify()

        ' origAdvance keeps the percentified Advance; origEnemyDistance and origOwner below keep
        ' copies of their matrices the same way.
        Advance = ai.SetAdvanceMatrix(Me, FrontArea, Owner)
        Advance.Percentify()
        origAdvance = Advance.Clone

        ' enemyDistance starts as a copy of Owner, is masked by side 1, then expanded with 19 and
        ' lowered by 2. ModifyRetreatBackup and the unit tallies compare it with 8 and with the
        ' range 1 to 5.
        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False)
        enemyDistance.SetAllValuesSubtractWith(2)
        origEnemyDistance = enemyDistance.Clone
        origOwner = Owner.Clone

        ' front2mode lowers both enemy move-cost arguments, from 30 and 100 to 20 and 50.
        SetMoveCost(extraAP, front2mode)
        If front2mode Then
            SetEnemyMoveCost(20, 50)
        Else
            SetEnemyMoveCost(30, 100)
        End If
        TroopsReach = ai.SetTroopReach(Me)
        TroopsReach.Percentify()

        testMatrix = Owner.Clone
        testMatrix.RemoveValuesByNotMask(Owner, 1)
        edgeMatrix = testMatrix.DetectAndMakeEdgeMatrix(False)

        If front.FrontID = 1739 Then
            edgeMatrix = edgeMatrix
        End If

        ' troopsstrength is rebuilt for this FrontID with each unit's temp power. Its average,
        ' aMatrix, feeds both enemy pressure matrices.
        ai.SetTroopsAndAPMatrix(troopsstrength, troopsMove, Width, Height, Left, Top, Nothing, front.FrontID, False, True, FrontArea, front.FrontID)
        ai.SetTroopsWithOwnTempPower(troopsstrength, Width, Height, Left, Top, False)
        aMatrix = troopsstrength.AverageAndDivideValuesForSameRegime(3, Owner, False, 2, 6, -1, -1)
        enemyPressureFull = ai.SetEnemyPressureFullMatrix(Owner, aMatrix, FrontAreaForAttack, front.FrontID)

        ' The first averaging argument rises with UnitCountRatio: 0 below 0.45, 1 below 0.8,
        ' otherwise 2. For example, a ratio of 0.6 uses 1.
        If front.UnitCountRatio < 0.45 Then
            EnemyPressure = ai.SetEnemyPressureMatrix(Owner, aMatrix.Clone.AverageValuesForSameRegime(0, Owner, False, 2), FrontAreaForAttack, front.FrontID)
        ElseIf front.UnitCountRatio < 0.8 Then
            EnemyPressure = ai.SetEnemyPressureMatrix(Owner, aMatrix.Clone.AverageValuesForSameRegime(1, Owner, False, 2), FrontAreaForAttack, front.FrontID)
        Else
            EnemyPressure = ai.SetEnemyPressureMatrix(Owner, aMatrix.Clone.AverageValuesForSameRegime(2, Owner, False, 2), FrontAreaForAttack, front.FrontID)
        End If

        ' ForceRatio is taken from EnemyPressure before the two further averaging passes, so
        ' moving those lines above it would change the ratio. Results of 999 become 0.
        ForceRatio = ai.SetRatioInPercentage(troopsstrength, EnemyPressure, FrontAreaForAttack, front.FrontID)
        ForceRatio.SetValueXToValueY(999, 0)
        ForceRatio.ExpandAndAddValueForSameOwner(998, Owner)
        EnemyPressure = EnemyPressure.AverageAndDivideValuesForSameRegime(5, Owner, False, 1, 200, -1, -1)
        EnemyPressure = EnemyPressure.AverageAndDivideValuesForSameRegime(2, Owner, False, 1, 50, -1, -1)
        ForceRatio.RemoveValuesByNotMask(Owner, 1)

        ' enemySupply covers all of side 2 and enemySupplyOwnFront limits it to this FrontID.
        ' enemySupplyIdeal is an expanded clone, and the bottleneck calls read all three.
        enemySupply = New AIMatrix(ai, Width, Height, Top, Left)
        Setsupplymatrix(enemySupply, Owner, 2, False, 0, -1)
        enemySupplyIdeal = enemySupply.Clone
        enemySupplyIdeal.ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed(ai.VAR_SUPPLY_ENEMY_MOVETYPE, Owner, 2, True, False, False, 5)
        enemySupplyOwnFront = New AIMatrix(ai, Width, Height, Top, Left)
        Setsupplymatrix(enemySupplyOwnFront, Owner, 2, False, 0, front.FrontID)

        EnemyBottleneck = ai.SetEnemyBottleNeckMatrix_DC4version(front, FrontArea, enemySupply, Owner, False, 2, enemySupplyIdeal)
        EnemyBottleneckOwnFrontOnly = ai.SetEnemyBottleNeckMatrix_DC4version(front, FrontArea, enemySupplyOwnFront, Owner, True, 1, enemySupplyIdeal)

        If front.FrontID = 1 Then
            us = us
        End If

        ' FriendlySupply is rebuilt with the same arguments as before, just ahead of the friendly
        ' bottleneck call that reads it.
        FriendlySupply = New AIMatrix(ai, Width, Height, Top, Left)
        Setsupplymatrix(FriendlySupply, Owner, 1, False, 0, -1)

        FriendlyBottleneck = ai.SetFriendlyBottleNeckMatrix(front, FriendlySupply, Owner, False, 2)

        ' FrontType 12 switches the ideal-supply flag and makes the own-front ideal bottleneck
        ' take 2 instead of 0 as its last argument.
        testMatrix = New AIMatrix(ai, Width, Height, Top, Left)
        If front.FrontType = 12 Then
            SetsupplymatrixIdeal(testMatrix, Owner, 1, enemySupply, troopsstrength, True)
        Else
            SetsupplymatrixIdeal(testMatrix, Owner, 1, enemySupply, troopsstrength, False)
        End If
        FriendlyBottleneckIdeal = ai.SetFriendlyBottleNeckMatrix(front, testMatrix, Owner, False, 1)

        If front.FrontType = 12 Then
            FriendlyBottleneckIdealOwnFrontOnly = ai.SetFriendlyBottleNeckMatrix(front, testMatrix, Owner, True, 2)
        Else
            FriendlyBottleneckIdealOwnFrontOnly = ai.SetFriendlyBottleNeckMatrix(front, testMatrix, Owner, True, 0)
        End If

        ' schwerpunktMatrix always exists after Initialize, but it is filled only for stance 3
        ' fronts with AverageStrength of at least 3.8 or with ai.VAR_ZONES_TYPE = 1.
        schwerpunktMatrix = New AIMatrix(ai, Width, Height, Top, Left)
        If (front.Stance = 3) And ((front.AverageStrength >= 3.8) Or (ai.VAR_ZONES_TYPE = 1)) Then
            MakeSchwerpunktMatrix()
            If front.FrontID = 2 Then
                us = us
            End If
        End If

        ' Runs only for stances 1 and 2, and must come after FrontArea, FriendlySupply, Owner,
        ' enemyDistance and retreatBackup are built. For other stances riverLineSegmentForce is
        ' not set anywhere in this method.
        If front.Stance = 2 Or front.Stance = 1 Then
            ModifyRetreatBackup()
        End If

        getInitialScores2()

        Dim enemyHexes As Integer
        Dim enemyScore As Integer
        Dim emergencyZone As Integer
        Dim criticalHexes As Integer
        Dim almostCriticalHexes As Integer

        enemyHexes = 0
        enemyScore = 0
        emergencyZone = 0
        criticalHexes = 0
        almostCriticalHexes = 0

        ' Tallies this front's hexes that the current regime owns and that ai.frontMatrix also
        ' assigns to this front. The thresholds nest, so a hex at 25 or less counts as almost
        ' critical, critical and emergency at once.
        For us = 0 To Width
            For vs = 0 To Height
                If ai.game.HandyFunctionsObj.GetRegime(ai.map.HexObj(GetRealX(us), vs + Top).Regime) = ai.GetGameDataTurn Then
                    If FrontArea.Value(us, vs) = front.FrontID Then
                        If ai.frontMatrix.Value(GetRealX(us), vs + Top) = front.FrontID Then
                            enemyHexes += 1
                            enemyScore = enemyScore + retreatBackup.Value(us, vs)

                            If retreatBackup.Value(us, vs) <= 75 Then almostCriticalHexes += 1
                            If retreatBackup.Value(us, vs) <= 50 Then criticalHexes += 1
                            If retreatBackup.Value(us, vs) <= 25 Then emergencyZone += 1
                        End If
                    End If
                End If
            Next
        Next

        ' The three tests run in order and each one met overwrites the last, so the lowest level
        ' reached wins; testValue is an Integer, so each quotient is rounded. Example: 30 hexes
        ' with a depth of 3 give limits 10, 7 and 5. Counts of 4 almost critical, 2 critical and 1
        ' emergency give sums of 7, 3 and 1. None meets its limit, so the value stays 100.
        If enemyHexes > 0 Then

            LowestRetreatModifierAllowed = 100

            testValue = enemyHexes / ai.VAR_FRONTLINE_DEPTH
            If (almostCriticalHexes + criticalHexes + emergencyZone) >= testValue Then LowestRetreatModifierAllowed = 75
            testValue = enemyHexes / (ai.VAR_FRONTLINE_DEPTH * 1.5)
            If (criticalHexes + emergencyZone) >= testValue Then LowestRetreatModifierAllowed = 50
            testValue = enemyHexes / (ai.VAR_FRONTLINE_DEPTH * 2)
            If (emergencyZone) >= testValue Then LowestRetreatModifierAllowed = 25

        Else
            ' With no matching hexes the lowest level, 25, is used.
            LowestRetreatModifierAllowed = 25
        End If

        ' Score falls as UnitCountRatio rises, and stance 2 uses the higher table. Each test is
        ' strict, so a ratio of exactly 1 falls through to the next band, giving 220 for stance 2
        ' and 133 otherwise, the same as a ratio of 0.8.
        If front.Stance = 2 Then
            If front.UnitCountRatio > 3 Then
                Score = 60
            ElseIf front.UnitCountRatio > 2 Then
                Score = 90
            ElseIf front.UnitCountRatio > 1.5 Then
                Score = 120
            ElseIf front.UnitCountRatio > 1 Then
                Score = 160
            ElseIf front.UnitCountRatio > 0.75 Then
                Score = 220
            ElseIf front.UnitCountRatio > 0.5 Then
                Score = 280
            ElseIf front.UnitCountRatio > 0.33 Then
                Score = 350
            ElseIf front.UnitCountRatio > 0.22 Then
                Score = 425
            ElseIf front.UnitCountRatio > 0.1 Then
                Score = 480
            Else
                Score = 550
            End If
        Else
            If front.UnitCountRatio > 3 Then
                Score = 20
            ElseIf front.UnitCountRatio > 2 Then
                Score = 50
            ElseIf front.UnitCountRatio > 1.5 Then
                Score = 75
            ElseIf front.UnitCountRatio > 1 Then
                Score = 100
            ElseIf front.UnitCountRatio > 0.75 Then
                Score = 133
            ElseIf front.UnitCountRatio > 0.5 Then
                Score = 166
            ElseIf front.UnitCountRatio > 0.33 Then
                Score = 200
            ElseIf front.UnitCountRatio > 0.22 Then
                Score = 235
            ElseIf front.UnitCountRatio > 0.1 Then
                Score = 270
            Else
                Score = 300
            End If
        End If

        fxy = False

        Dim t As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim t3 As Integer
        Dim t4 As Integer
        Dim t5 As Integer

        Dim cboomedout As Boolean

        Dim u2 As Integer
        Dim v2 As Integer
        Dim b22 As Coordinate
        Dim chance As Integer
        Dim ready2 As Integer
        Dim result5 As OrderResult

        ' Bridge blowing runs only when riverLineSegmentForce is positive. fxy records whether any
        ' attempt succeeded and is the method's return value.
        If riverLineSegmentForce > 0 Then

            cboomedout = False

            ' t5 is the force percentage at or below which bridges are blown even when the far hex
            ' is not enemy-owned. It rises with AverageStrength, so a strength of 2.3 gives 50.
            If front.AverageStrength <= 1 Then
                t5 = 20
            ElseIf front.AverageStrength <= 1.5 Then
                t5 = 30
            ElseIf front.AverageStrength <= 2 Then
                t5 = 40
            ElseIf front.AverageStrength <= 2.5 Then
                t5 = 50
            ElseIf front.AverageStrength <= 3 Then
                t5 = 60
            ElseIf front.AverageStrength <= 3.5 Then
                t5 = 70
            ElseIf front.AverageStrength <= 4 Then
                t5 = 80
            ElseIf front.AverageStrength <= 4.5 Then
                t5 = 90
            Else
                t5 = 95
            End If


            For t = 0 To front.units.counter
                t2 = front.units.unr(t)
                u2 = GetMatrixX(ai.game.Data.UnitObj(t2).X)
                v2 = ai.game.Data.UnitObj(t2).Y - Top

                ' A unit on side 1 checks each neighbour on side 2, and HexFacing minus 1 gives
                ' the hexside index used with Bridge.
                If riverLineSegment.Value(u2, v2) = 1 Then

                    For chance = 1 To 6
                        b22 = ai.game.HandyFunctionsObj.HexNeighbour(u2, v2, 0, chance)
                        If b22.onmap And b22.x <= Width And b22.y <= Height Then
                            If riverLineSegment.Value(b22.x, b22.y) = 2 Then
                                ready2 = ai.game.HandyFunctionsObj.HexFacing(u2, v2, 0, b22.x, b22.y, 0) - 1

                                If ai.game.Data.MapObj(0).HexObj(GetRealX(u2), v2 + Top).Bridge(ready2) = True Then
                                    If riverLineSegmentForce <= t5 Or Owner.Value(b22.x, b22.y) = 2 Then

                                        ' A blow needs the unit's lowest AP to be at least 50. If
                                        ' the first attempt fails, AP is read again and one more
                                        ' attempt is made if it is still at least 50.
                                        t3 = ai.game.HandyFunctionsObj.GetLowestAp(t2, False)

                                        If t3 >= 50 Then
                                            result5 = ai.game.ProcessingObj.BlowBridge(t2, GetRealX(u2), v2 + Top, 0, ready2)
                                            If result5.OK = False Then
                                                t3 = ai.game.HandyFunctionsObj.GetLowestAp(t2, False)
                                                If t3 >= 50 Then
                                                    result5 = ai.game.ProcessingObj.BlowBridge(t2, GetRealX(u2), v2 + Top, 0, ready2)
                                                    If result5.OK = True Then fxy = True
                                                End If
                                            Else
                                                fxy = True
                                            End If
                                        End If

                                    End If
                                End If

                            End If
                        End If
                    Next
                End If

            Next

            ' Artillery follows the same steps, but also requires RiverType on that hexside to be
            ' above -1.
            For t = 0 To front.artUnits.counter
                t2 = front.artUnits.unr(t)
                u2 = GetMatrixX(ai.game.Data.UnitObj(t2).X)
                v2 = ai.game.Data.UnitObj(t2).Y - Top

                If riverLineSegment.Value(u2, v2) = 1 Then

                    For chance = 1 To 6
                        b22 = ai.game.HandyFunctionsObj.HexNeighbour(u2, v2, 0, chance)
                        If b22.onmap And b22.x <= Width And b22.y <= Height Then
                            If riverLineSegment.Value(b22.x, b22.y) = 2 Then
                                ready2 = ai.game.HandyFunctionsObj.HexFacing(u2, v2, 0, b22.x, b22.y, 0) - 1

                                If ai.game.Data.MapObj(0).HexObj(GetRealX(u2), v2 + Top).Bridge(ready2) = True And ai.game.Data.MapObj(0).HexObj(GetRealX(u2), v2 + Top).RiverType(ready2) > -1 Then
                                    If riverLineSegmentForce <= t5 Or Owner.Value(b22.x, b22.y) = 2 Then

                                        t3 = ai.game.HandyFunctionsObj.GetLowestAp(t2, False)

                                        If t3 >= 50 Then
                                            result5 = ai.game.ProcessingObj.BlowBridge(t2, GetRealX(u2), v2 + Top, 0, ready2)
                                            If result5.OK = False Then
                                                t3 = ai.game.HandyFunctionsObj.GetLowestAp(t2, False)
                                                If t3 >= 50 Then
                                                    result5 = ai.game.ProcessingObj.BlowBridge(t2, GetRealX(u2), v2 + Top, 0, ready2)
                                                    If result5.OK = True Then fxy = True
                                                End If
                                            Else
                                                fxy = True
                                            End If
                                        End If

                                    End If
                                End If

                            End If
                        End If
                    Next
                End If

            Next

        End If

        Return fxy
    End Function

End Class
