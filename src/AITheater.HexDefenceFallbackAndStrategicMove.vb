' Scores hexes for holding and picks fallback and strategic moves for the units of one AI front.
' Most routines read theater matrices indexed in theater-local coordinates: x is converted with
' GetRealX or GetMatrixX, and y is offset by Top. EvacuateHex feeds HexDefendImportance.
' HexDefendedScore combines troop strength, enemy pressure, move limits and bottleneck matrices
' into one defence score. SetFallbackMove and SetStrategicMove rebuild the shared MoveList.
' SetFallbackMove also sets Score, triedX and triedY, and may append to the caller's passList, so
' repeated calls move on to other hexes.
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports System.Drawing.Imaging

Partial Public Class AITheater


    ''' <summary>
    ''' Counts front units (regular list only) whose map X,Y equals that of unit unr, skipping AIids
    ''' that no longer resolve to a unit. Unit unr itself is counted when it belongs to the list. So
    ''' two front units sharing the hex give 2 and return False.
    ''' </summary>
    Function IsLastUnit(ByVal unr As Integer, ByVal front As AIFront) As Boolean
        Dim i As Integer
        Dim count As Integer = 0
        Dim unr2 As Integer
        For i = 0 To front.units.counter
            unr2 = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
            If unr2 > -1 Then
                If ai.game.Data.UnitObj(unr2).X = ai.game.Data.UnitObj(unr).X And ai.game.Data.UnitObj(unr2).Y = ai.game.Data.UnitObj(unr).Y Then
                    count += 1
                End If
            End If
        Next
        ' A count of 0 also returns True; this happens when unr is not in the front list and no
        ' listed unit shares its hex.
        If count <= 1 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the share of the unit's total power, summed as Qty * PowerPts over SFList entries
    ''' 0..SFCount, that comes from subformations able to hit at distance dist. Example: 10 points
    ''' with directRange 1 and 30 points with range 0, at dist 1, give 10 / 40 = 0.25.
    ''' </summary>
    Function GetUnitDirectRangeModifier(ByVal unr As Integer, ByVal dist As Integer) As Single
        Dim i As Integer
        Dim weaponPower As Integer = 0
        Dim weaponDirectPower As Integer = 0

        Dim sf As Integer

        Dim weaponr As Integer
        For i = 0 To ai.game.Data.UnitObj(unr).SFCount
            sf = ai.game.Data.UnitObj(unr).SFList(i)
            weaponr = ai.game.Data.SFObj(sf).Type
            weaponPower += ai.game.Data.SFObj(sf).Qty * ai.game.Data.SFTypeObj(weaponr).PowerPts
            ' At distance 1 a subformation with any ArtRange also counts as direct.
            If ai.game.Data.SFTypeObj(weaponr).directRange >= dist Or (dist = 1 And ai.game.Data.SFTypeObj(weaponr).ArtRange >= 1) Then
                weaponDirectPower += ai.game.Data.SFObj(sf).Qty * ai.game.Data.SFTypeObj(weaponr).PowerPts
            End If
        Next
        Dim result As Single
        ' When no power qualifies the result is 0; this check also means the division below never
        ' runs with a zero direct share.
        If weaponDirectPower > 0 Then
            result = weaponDirectPower / weaponPower
        Else
            result = 0
        End If
        Return result
    End Function


    ''' <summary>
    ''' Decides whether a hex with Owner value 1 should be given up, from how many neighbours have
    ''' Owner value 2 and how the adjacent value-1 hexes are themselves surrounded. Hexes with any
    ''' other Owner value keep enemiesClose at 0 and return False.
    ''' </summary>
    Public Function EvacuateHex(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim enemiesClose As Integer
        Dim friendsClose As Integer
        Dim notfriendsClose As Integer
        Dim hex1 As Coordinate
        Dim hex2 As Coordinate
        enemiesClose = 0
        notfriendsClose = 0
        friendsClose = 0
        If Owner.Value(x, y) = 1 Then
            For i As Integer = 0 To 5
                hex1 = ai.TempHexNeighbour(x, y, i)
                If hex1.onmap Then
                    ' onmap is checked first; the Width/Height test keeps matrix access inside the
                    ' theater.
                    If hex1.x <= Width And hex1.y <= Height Then
                        If Owner.Value(hex1.x, hex1.y) = 2 Then
                            enemiesClose += 1
                        ElseIf Owner.Value(hex1.x, hex1.y) = 1 Then
                            ' Each second-ring hex adds to notfriendsClose: 2 for Owner value 2, 2
                            ' for value 1 (which also adds 1 to friendsClose), and 1 otherwise.
                            ' The origin hex is itself a neighbour of hex1, so it adds to both
                            ' counters. Since every friend adds 2 to the divisor, the ratio below
                            ' cannot exceed 0.5.
                            For i2 As Integer = 0 To 5
                                hex2 = ai.TempHexNeighbour(hex1.x, hex1.y, i2)
                                If hex2.onmap Then
                                    If Not (hex2.x = hex1.x And hex2.y = hex1.y) Then
                                        If hex2.x <= Width And hex2.y <= Height Then
                                            If Owner.Value(hex2.x, hex2.y) = 2 Then
                                                notfriendsClose += 2
                                            ElseIf Owner.Value(hex2.x, hex2.y) = 1 Then
                                                notfriendsClose += 2
                                                friendsClose += 1
                                            Else
                                                notfriendsClose += 1
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        Else
            enemiesClose = 0
        End If

        ' Thresholds: five or more value-2 neighbours evacuate, unless the stance is 3 and
        ' UnitCountRatio is at least 0.9. Four need a ratio under 0.57, and three need a ratio
        ' under 0.2.
        If enemiesClose >= 5 And (Not front.Stance = 3 OrElse front.UnitCountRatio < 0.9) Then
            Return True
        ElseIf enemiesClose >= 4 And front.UnitCountRatio < 0.57 Then
            Return True
        ElseIf enemiesClose >= 3 And front.UnitCountRatio < 0.2 Then
            Return True
        Else
            ' friendsClose > 0 guarantees notfriendsClose is at least 2, so the division is safe.
            ' Example: 3 friendly and 3 neutral second-ring hexes give 3 / (6 + 3) = 0.33, which
            ' evacuates unless the stance is 3.
            If friendsClose > 0 And enemiesClose >= 3 Then
                Dim ratio As Single = friendsClose / notfriendsClose
                If ratio <= 0.25 Then
                    Return True
                ElseIf ratio <= 0.5 Then
                    If Not front.Stance = 3 Then
                        Return True
                    End If
                ElseIf ratio <= 0.75 Then
                    If Not front.Stance = 3 AndAlso Not front.Stance = 2 Then
                        Return True
                    End If
                End If
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds a defence score for a hex, optionally as if withUnit arrived, withoutUnit left, or
    ''' other power moved out or in. Higher defence relative to enemy pressure raises the score,
    ''' bottleneck values lower it, and enemy distance multiplies it.
    ''' </summary>
    Public Function HexDefendedScore(ByVal x As Integer, ByVal y As Integer, ByVal withUnit As Integer, ByVal withoutUnit As Integer, ByVal otherForcesMovedOut As Integer, ByVal otherForcesMovedIn As Integer, ByVal emphasisOnDistance As Boolean) As Integer
        Dim result As Integer = 0
        Dim threat As Integer

        If withUnit > -1 OrElse withoutUnit > -1 OrElse otherForcesMovedOut > 0 OrElse 1 = 1 Then
            ' Starts from the full enemy pressure on the hex.
            Dim myEthreat As Integer = enemyPressureFull.Value(x, y)

            ' VP hexes, owner-assured landscape, bridges, hexes with three or more roads, and
            ' supply base or supply source locations count double pressure. A riverLineSegment
            ' value of 2 clears the flag, but only for the first four cases, because the location
            ' checks run after it.
            Dim closebyBase As Boolean = False
            If ai.game.Data.MapObj(0).HexObj(x, y).VP > 0 Then
                closebyBase = True
            ElseIf ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(x, y).LandscapeType).FuzzyOwnerAssured Then
                closebyBase = True
            ElseIf ai.game.HandyFunctionsObj.HasHexBridge(x, y, 0) Then
                closebyBase = True
            ElseIf ai.game.HandyFunctionsObj.HexRoadCount(x, y, 0) >= 3 Then
                closebyBase = True
            End If

            If Not IsNothing(riverLineSegment) Then
                If riverLineSegment.Value(x, y) = 2 Then
                    closebyBase = False
                End If
            End If

            If ai.game.Data.MapObj(0).HexObj(x, y).Location2 > -1 Then
                If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(x, y).Location2).Type).isSupplyBase Then
                    closebyBase = True
                End If
                If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(x, y).Location2).Type).isSupplySource Then
                    closebyBase = True
                End If
            End If

            If closebyBase Then myEthreat += enemyPressureFull.Value(x, y)
            ' Only when enemy units exist, pressure is scaled by BaseEnemyMoveLimit: below 1 gives
            ' 0, 1-4 gives v/100, 5-9 gives v/40, 10-19 gives v/20, and 20 or more leaves it
            ' unchanged. Example: pressure 200 with limit 8 gives 200 * 8 / 40 = 40.
            If EnemyUnitCounter > -1 Then
                If BaseEnemyMoveLimit.Value(x, y) < 1 Then
                    myEthreat = 0
                ElseIf BaseEnemyMoveLimit.Value(x, y) < 5 Then
                    myEthreat = myEthreat * BaseEnemyMoveLimit.Value(x, y) / 100
                ElseIf BaseEnemyMoveLimit.Value(x, y) < 10 Then
                    myEthreat = myEthreat * BaseEnemyMoveLimit.Value(x, y) / 40
                ElseIf BaseEnemyMoveLimit.Value(x, y) < 20 Then
                    myEthreat = myEthreat * BaseEnemyMoveLimit.Value(x, y) / 20
                End If

            End If

            ' Defence is local troop strength adjusted for the hypothetical move. A leaving unit
            ' is removed at 110% of its TempUnitPower, so taking a unit away weighs more than
            ' adding the same unit. Defence and pressure are then clamped at 0.
            Dim myDefense As Integer
            myDefense = troopsstrength.Value(x, y)
            If withUnit > -1 Then
                myDefense += ai.game.Data.UnitObj(withUnit).TempUnitPower
            End If
            If withoutUnit > -1 Then
                myDefense -= CInt(ai.game.Data.UnitObj(withoutUnit).TempUnitPower * 1.1)
            End If

            myDefense -= otherForcesMovedOut
            myDefense += otherForcesMovedIn
            If 0 > myDefense Then
                myDefense = 0
            End If
            If 0 > myEthreat Then
                myEthreat = 0
            End If


            If front.Stance = 3 Then
                myDefense = myDefense * 2
            End If


            ' Hexes worth 10 or more VP count only 40% of their defence, and 5-9 VP count 66%, so
            ' valuable hexes look less defended.
            If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP >= 10 Then
                myDefense = myDefense * 0.4
            ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP >= 5 Then
                myDefense = myDefense * 0.66
            End If

            ' Defence-to-pressure ratio in percent; 999 means no pressure. Example: defence 300
            ' against pressure 200 gives 150.
            Dim ratio As Integer = 999
            If myEthreat > 0 Then
                ratio = myDefense / Math.Max(1, myEthreat) * 100
            End If

            ' With a positive enemy distance, threat starts at 125 per hex of distance. It is then
            ' averaged with the weakest neighbour's defence/pressure percentage when that is
            ' lower. Example: distance 2 gives 250, and a weakest neighbour of 50 gives (50 + 250)
            ' / 2 = 150.
            threat = 999
            If enemyDistance.Value(x, y) > 0 Then
                threat = 999
                threat = 125 * enemyDistance.Value(x, y)

                Dim i2 As Integer
                Dim c2 As Coordinate
                Dim defense As Integer
                Dim threats As Integer
                Dim lowest As Integer = 9999
                Dim res As Integer

                ' HexNeighbour takes sides 1..6 here, unlike the 0..5 loop of TempHexNeighbour.
                For i2 = 1 To 6
                    c2 = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, i2)
                    If c2.onmap And c2.x < troopsstrength.Width And c2.y < troopsstrength.Height Then
                        defense = troopsstrength.Value(c2.x, c2.y)
                        threats = enemyPressureFull.Value(c2.x, c2.y)
                        If threats > 0 Then
                            res = defense / Math.Max(1, threats) * 100
                            If res < lowest Then
                                lowest = res
                            End If
                        End If
                    End If
                Next
                If lowest < threat Then
                    threat = (lowest + threat) / 2
                End If

                If front.Stance = 3 Then
                    threat = threat * 2 + 75
                End If

            End If

            ' The final threat never exceeds the hex's own ratio, so a poorly held hex scores low
            ' even when enemies are far away.
            If threat > ratio Then
                threat = ratio
            End If


            ' Neighbours held by another regime (not -1) are marked, and a concentric bonus above
            ' 1 divides the threat, lowering the score of hexes attacked from several sides.
            If ai.VAR_EMPHASIS_AGAINST_CONCENTRIC Then
                Dim i As Integer

                Dim neighbour As Neighbours = New Neighbours
                Dim cNeigh As Coordinate
                For i = 0 To 5
                    cNeigh = ai.TempHexNeighbour(GetRealX(x), y + Top, i)
                    If cNeigh.onmap Then
                        If Not ai.game.Data.MapObj(0).HexObj(cNeigh.x, cNeigh.y).Regime = ai.game.Data.Turn And Not ai.game.Data.MapObj(0).HexObj(cNeigh.x, cNeigh.y).Regime = -1 Then
                            neighbour.data(i) = 1
                        End If
                    End If
                Next
                Dim moddy As Single = ai.game.HandyFunctionsObj.GetConcentricBonus(neighbour, False, True)
                If moddy > 1 Then
                    threat = threat / moddy
                End If
            End If

            result += threat


            ' Adds a base of 100. Bottleneck deductions apply only while the sum stays below 800.
            result += 100
            If result < 800 Then
                ' The deduction cap starts at 50 percentage points and shrinks linearly under
                ' pressure 33. Example: pressure 11 gives 50 * 11 / 33, about 17.
                Dim maxDeduction As Integer = 50

                If enemyPressureFull.Value(x, y) < 33 Then
                    maxDeduction = maxDeduction * enemyPressureFull.Value(x, y) / 33
                End If
                If Not IsNothing(BaseEnemyMoveLimit) And EnemyUnitCounter > -1 Then
                    ' With stance 3 and limit under 5, 90% of the cap is scaled by limit/50 plus a
                    ' fixed 10%. Example: limit 2 and cap 50 give CInt(1.8) + CInt(5) = 7. In
                    ' other cases a limit under 20 keeps half the cap and scales the other half by
                    ' limit/20.
                    If BaseEnemyMoveLimit.Value(x, y) < 5 And front.Stance = 3 Then
                        maxDeduction = CInt(maxDeduction * 0.9 * BaseEnemyMoveLimit.Value(x, y) / 50) + CInt(maxDeduction * 0.1)
                    ElseIf BaseEnemyMoveLimit.Value(x, y) < 20 Then
                        maxDeduction = CInt(maxDeduction * 0.5 * BaseEnemyMoveLimit.Value(x, y) / 20) + CInt(maxDeduction * 0.5)
                    End If
                    ' When threat is below 2, stance 3 lifts the cap to the move-limit value.
                    ' Other stances lift it to 100 whenever the limit is positive, which lets the
                    ' bottleneck terms remove the whole score.
                    If front.Stance = 3 Then
                        If threat < 2 And BaseEnemyMoveLimit.Value(x, y) > maxDeduction Then
                            maxDeduction = BaseEnemyMoveLimit.Value(x, y)
                        End If
                    Else
                        If threat < 2 And BaseEnemyMoveLimit.Value(x, y) > 0 And maxDeduction < 100 Then
                            maxDeduction = 100
                        End If
                    End If
                End If

                ' Each bottleneck value, capped by maxDeduction, removes that percentage of the
                ' current result, one after the other. Example: 200 with cap 50, own-front 30 and
                ' general 80 gives 200 - 60 = 140, then 140 - 70 = 70.
                result = result - CInt(result * Math.Min(maxDeduction, Me.FriendlyBottleneckIdealOwnFrontOnly.Value(x, y)) / 100)
                result = result - CInt(result * Math.Min(maxDeduction, Me.FriendlyBottleneck.Value(x, y)) / 100)

                ' Hexes with a location lose more: up to maxDeduction points of the result are
                ' reduced again by the own-front value once and by the general bottleneck twice.
                If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Location > -1 Then
                    result = result - CInt(Math.Min(maxDeduction, result) * Math.Min(maxDeduction, Me.FriendlyBottleneckIdealOwnFrontOnly.Value(x, y)) / 100)
                    result = result - CInt(Math.Min(maxDeduction, result) * Math.Min(maxDeduction, Me.FriendlyBottleneck.Value(x, y)) / 100)
                    result = result - CInt(Math.Min(maxDeduction, result) * Math.Min(maxDeduction, Me.FriendlyBottleneck.Value(x, y)) / 100)
                End If

            End If
        Else
            If FrontArea.Value(x, y) = front.FrontID Then
                If ForceRatio.Value(x, y) > 0 Then
                    result += ForceRatio.Value(x, y)
                Else
                    If Owner.Value(x, y) = 2 Then
                        result += 0
                    Else
                        result += 999
                    End If
                End If
            Else
                result += 9999
            End If
        End If

        ' In stance 3, a third of the Advance value is subtracted.
        If front.Stance = 3 And Advance.Value(x, y) > 0 Then
            result -= CInt(Advance.Value(x, y) / 3)
        End If
        ' The score is multiplied by the enemy distance clamped to 1..9, or by its square root
        ' without emphasisOnDistance. Example: distance 4 gives x4 or x2, and distances of 1 or
        ' less leave it unchanged.
        If emphasisOnDistance And enemyDistance.Value(x, y) > 1 Then
            result = result * Math.Min(9, Math.Max(1, enemyDistance.Value(x, y)))
        ElseIf enemyDistance.Value(x, y) > 1 Then
            result = result * Math.Sqrt(Math.Min(9, Math.Max(1, enemyDistance.Value(x, y))))
        End If


        ' When enemy units exist and threat exceeds 1, the score is scaled by (200 - limit)/100:
        ' limit 0 doubles it and limit 100 leaves it unchanged. With threat of 1 or less, only a
        ' limit below 1 doubles it.
        If EnemyUnitCounter > -1 Then
            If threat > 1 Then
                result = result * (200 - BaseEnemyMoveLimit.Value(x, y)) / 100
            ElseIf BaseEnemyMoveLimit.Value(x, y) < 1 Then
                result = result * 2
            End If
        End If

        Return result

    End Function


    ''' <summary>
    ''' Rates how much a hex is worth holding by summing bottleneck, evacuation, front-area, VP,
    ''' supply, terrain, river, retreat and distance terms. It then scales the total by enemy
    ''' pressure and move limit, and in stance 2 with a production bonus it cuts hexes that are
    ''' hemmed in.
    ''' </summary>
    Function HexDefendImportance(ByVal x As Integer, ByVal y As Integer) As Integer

        Dim result As Integer = 0

        ' General bottleneck term: value * 2 + 15, floored at 0, cut to 10% in stance 3 or 20% in
        ' stance 2, then divided by enemy distance. Example: bottleneck 20 at distance 3 gives 55
        ' / 3, about 18.
        Dim bottleneckingIdeal As Integer
        bottleneckingIdeal = FriendlyBottleneck.Value(x, y) * 2
        bottleneckingIdeal += 15
        bottleneckingIdeal = Math.Max(0, bottleneckingIdeal)
        If front.Stance = 3 Then
            bottleneckingIdeal = bottleneckingIdeal * 0.1
        End If
        If front.Stance = 2 Then
            bottleneckingIdeal = bottleneckingIdeal * 0.2
        End If

        bottleneckingIdeal = bottleneckingIdeal * 1
        If enemyDistance.Value(x, y) >= 1 Then
            bottleneckingIdeal = bottleneckingIdeal / Math.Max(1, enemyDistance.Value(x, y))
        End If
        result += bottleneckingIdeal

        ' The own-front bottleneck term is divided by at least 2, so even adjacent hexes get half
        ' of it.
        bottleneckingIdeal = FriendlyBottleneckIdealOwnFrontOnly.Value(x, y) * 2
        bottleneckingIdeal += 15
        bottleneckingIdeal = Math.Max(0, bottleneckingIdeal)

        bottleneckingIdeal = bottleneckingIdeal * 1
        If front.Stance = 3 Then
            bottleneckingIdeal = bottleneckingIdeal * 0.5
        End If

        If enemyDistance.Value(x, y) >= 1 Then
            bottleneckingIdeal = bottleneckingIdeal / Math.Max(2, enemyDistance.Value(x, y))
        End If
        result += bottleneckingIdeal

        ' Hexes that EvacuateHex would give up lose 250, or 150 in stance 3.
        If EvacuateHex(x, y) Then
            If front.Stance = 3 Then
                result = result - 150
            Else
                result = result - 250
            End If
        End If

        ' Hexes outside both this front's defence area and its attack area lose 200.
        If Not FrontArea.Value(x, y) = front.FrontID AndAlso Not FrontAreaForAttack.Value(x, y) = front.FrontID Then
            result -= 200
        End If

        Dim vps As Integer
        ' The VP matrix value, optionally multiplied by the custom-rule modifier, counts fully, or
        ' a quarter in stance 3. The hex's own VP is added with a multiplier of CInt(3 + avg/10),
        ' or CInt(1 + avg/10) in stance 3. Example: vpScoreAveragePercent 20 gives x5 or x3.
        If front.Stance = 3 Then
            vps = Me.vpMatrix.Value(x, y)
            If ai.CustomCalls.HasCustumCalls() Then
                vps *= ai.CustomCalls.CustomRuleTheaterModifiers_VpModifier(x, y)
            End If
            vps = vps / 4
            result += vps
            result += ai.map.HexObj(GetRealX(x), y + Top).VP * CInt(1 + front.vpScoreAveragePercent / 10)

        Else
            vps = Me.vpMatrix.Value(x, y)
            If ai.CustomCalls.HasCustumCalls() Then
                vps *= ai.CustomCalls.CustomRuleTheaterModifiers_VpModifier(x, y)
            End If
            result += vps
            result += ai.map.HexObj(GetRealX(x), y + Top).VP * CInt(3 + front.vpScoreAveragePercent / 10)
        End If

        If front.Stance = 2 Then
            If ai.map.HexObj(GetRealX(x), y + Top).Location > -1 Then
                result += 50
            End If
        End If

        ' In stance 2, each river hexside adds two thirds of that river's TempDefenseBonus when
        ' the neighbour across it is nearer the enemy than this hex. It also adds when this hex
        ' has retreatBackup 25 and the neighbour 999 or more. When this hex is nearer the enemy, a
        ' third of the bonus is subtracted.
        If front.Stance = 2 Then
            Dim side As Integer = 0
            Dim defCoord As Coordinate
            For hexSide As Integer = 1 To 6
                If ai.map.HexObj(GetRealX(x), y + Top).RiverType(hexSide - 1) > -1 Then
                    defCoord = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(x), y + Top, 0, hexSide)
                    If defCoord.onmap And defCoord.x >= 0 And defCoord.y >= 0 And defCoord.x <= Me.Width And defCoord.y <= Me.Height Then
                        If enemyDistance.Value(defCoord.x, defCoord.y) >= 0 And enemyDistance.Value(x, y) >= 0 Then
                            If defCoord.y - Me.Top > 0 And defCoord.x - Me.Left > 0 Then
                                If (enemyDistance.Value(x, y) > enemyDistance.Value(defCoord.x, defCoord.y)) Or (retreatBackup.Value(x, y) = 25 And retreatBackup.Value(defCoord.x, defCoord.y) >= 999) Then
                                    result += CInt(ai.game.Data.RiverTypeObj(ai.map.HexObj(GetRealX(x), y + Top).RiverType(hexSide - 1)).TempDefenseBonus / 1.5)
                                ElseIf enemyDistance.Value(x, y) < enemyDistance.Value(Me.GetMatrixX((defCoord.x)), defCoord.y - Me.Top) Then
                                    result -= CInt(ai.game.Data.RiverTypeObj(ai.map.HexObj(GetRealX(x), y + Top).RiverType(hexSide - 1)).TempDefenseBonus / 3)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' retreatBackup bands: 25 or less gives +75, 26-50 gives +50, 51-75 gives +25, 76-199 no
        ' change, 200-299 gives -25, 300-399 gives -50, and 400 or more gives -75.
        If retreatBackup.Value(x, y) <= 25 Then
            result += 75
        ElseIf retreatBackup.Value(x, y) <= 50 Then
            result += 50
        ElseIf retreatBackup.Value(x, y) <= 75 Then
            result += 25
        ElseIf retreatBackup.Value(x, y) >= 400 Then
            result -= 75
        ElseIf retreatBackup.Value(x, y) >= 300 Then
            result -= 50
        ElseIf retreatBackup.Value(x, y) >= 200 Then
            result -= 25
        End If

        If front.Stance = 3 And 0 Then
            result += CInt(Advance.Value(x, y) / 2)
            If FrontAreaForAttack.Value(x, y) = front.FrontID Then
                result += Advance.Value(x, y)
                If origAdvance.Value(x, y) >= 100 Then
                    result += 180
                ElseIf origAdvance.Value(x, y) >= 85 Then
                    result += 150
                ElseIf origAdvance.Value(x, y) >= 70 Then
                    result += 120
                ElseIf origAdvance.Value(x, y) >= 55 Then
                    result += 100
                ElseIf origAdvance.Value(x, y) >= 40 Then
                    result += 65
                ElseIf origAdvance.Value(x, y) >= 25 Then
                    result += 25
                End If
            End If

            If FrontAreaForAttack.Value(x, y) = front.FrontID Then
                result += Advance.Value(x, y) * 1
            End If
            result += CInt(Advance.Value(x, y) / 2)
        End If

        If front.Stance = 2 Then
            result += CInt(Advance.Value(x, y) / 3)
        End If

        Dim defGain As Boolean = False
        ' Supply bases add 300 and supply sources add 900; a location that is both gets 1200.
        If ai.game.Data.MapObj(0).HexObj(x, y).Location2 > -1 Then
            If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(x, y).Location2).Type).isSupplyBase Then
                result += 300
            End If
            If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(x, y).Location2).Type).isSupplySource Then
                result += 900
            End If
        End If

        ' Here a riverLineSegment value of 2 sets the flag, and the flag skips the whole terrain
        ' block below.
        Dim closebyBase As Boolean = False
        If IsNothing(Me.riverLineSegment) = False Then
            If Me.riverLineSegment.Value(x, y) = 2 Then
                closebyBase = True
            End If
        End If

        If Not closebyBase Then
            Dim cities As Integer = ai.game.HandyFunctionsObj.HexRoadCount(x, y, 0)
            ' r99Min is kept only in stance 3 with VAR_ZONES_TYPE 1; otherwise it is zeroed and
            ' adds nothing.
            Dim r99Min As Integer = ai.game.HandyFunctionsObj.HexLowestRulevar99moveCost(x, y, 0)
            If Not (front.Stance = 3 And ai.VAR_ZONES_TYPE = 1) Then
                r99Min = 0
            End If
            ' Only the first matching terrain case applies. The r99Min bonus is then added again
            ' after the chain, so a VP hex with r99Min 1 gets 75 + 100 + 50 = 225. Road counts of
            ' 3, 4 or 5+ score only when no earlier case matched.
            If ai.game.Data.MapObj(0).HexObj(x, y).VP > 0 Then
                result += 75
                If r99Min = 1 Then result += 100
                If r99Min = 2 Then result += 50
            ElseIf ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(x, y).LandscapeType).FuzzyOwnerAssured Then
                result += 75
                If r99Min = 1 Then result += 100
                If r99Min = 2 Then result += 50
            ElseIf ai.game.HandyFunctionsObj.HasHexBridge(x, y, 0) Then
                result += 50
                If r99Min = 1 Then result += 50
                If r99Min = 2 Then result += 25
            ElseIf ai.game.HandyFunctionsObj.HasHexBrokenBridge(x, y, 0) Then
                result += 25
                If r99Min = 1 Then result += 25
                If r99Min = 2 Then result += 15
            ElseIf cities >= 5 Then
                result += 50
            ElseIf cities >= 4 Then
                result += 25
            ElseIf cities >= 3 Then
                result += 12
            End If
            If r99Min = 1 Then
                result += 50
            ElseIf r99Min = 2 Then
                result += 25
            End If
        End If


        ' Enemy distance 1 gives +40, 2 gives +20, 3 no change, 4 gives -20, 5 gives -40, and 6 or
        ' more gives -80.
        If enemyDistance.Value(x, y) = 1 Then
            result += 40
        End If
        If enemyDistance.Value(x, y) = 2 Then
            result += 20
        End If
        If enemyDistance.Value(x, y) = 3 Then
            result += 0
        End If
        If enemyDistance.Value(x, y) = 4 Then
            result -= 20
        End If
        If enemyDistance.Value(x, y) = 5 Then
            result -= 40
        End If
        If enemyDistance.Value(x, y) >= 6 Then
            result -= 80


        End If


        ' Negative enemy distance values lose 480.
        If enemyDistance.Value(x, y) < 0 Then
            result -= 480

        End If

        ' A hex with Owner value 1 whose VP loss would bring currentVP to VAR_VP_AT_DEFEAT or
        ' below gains 450 and is exempt from the walls reduction. Example: currentVP 30, hex VP 10
        ' and defeat level 25 give 20 <= 25.
        Dim preserve As Integer = 0
        If Owner.Value(x, y) = 1 And ai.map.HexObj(GetRealX(x), y + Top).VP > 0 Then
            If currentVP - ai.map.HexObj(GetRealX(x), y + Top).VP <= ai.VAR_VP_AT_DEFEAT And ai.VAR_VP_AT_DEFEAT > 0 Then
                result = result + 450
                preserve = 1
            End If
        End If


        ' Enemy pressure scales the total: under 1 gives x0.1, under 5 x0.2, under 15 x0.3, under
        ' 50 x0.6, under 100 x0.8, and 100 or more unchanged.
        If enemyPressureFull.Value(x, y) < 1 Then
            result = result * 0.1
        ElseIf enemyPressureFull.Value(x, y) < 5 Then
            result = result * 0.2
        ElseIf enemyPressureFull.Value(x, y) < 15 Then
            result = result * 0.3
        ElseIf enemyPressureFull.Value(x, y) < 50 Then
            result = result * 0.6
        ElseIf enemyPressureFull.Value(x, y) < 100 Then
            result = result * 0.8
        End If
        ' With enemy units present, 20% of the total is kept and 80% is scaled by the move
        ' limit/100. Example: 100 with limit 50 gives 20 + 40 = 60.
        If EnemyUnitCounter > -1 Then
            result = CInt(result * 0.2) + CInt(result * 0.8 * BaseEnemyMoveLimit.Value(x, y) / 100)
        End If

        ' Walls count neighbours of another regime holding units as 1 and off-map sides as 2, and
        ' r99Min is reused to count off-map sides. Totals above 50 are divided by 2, 3.5 or 6 for
        ' 3, 4 or 5+ walls, then 50, 110 or 185 is subtracted. Any off-map side costs 100 more.
        ' Example: 200 with 4 walls gives 57 - 110 = -53.
        If preserve = 0 And front.Stance = 2 AndAlso ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 Then
            Dim walls As Integer = 0
            Dim r99Min As Integer = 0
            Dim c As Coordinate
            For i As Integer = 1 To 6
                c = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(x), y + Top, 0, i)
                If c.onmap Then
                    If ai.game.Data.MapObj(0).HexObj(c.x, c.y).Regime <> ai.game.Data.Turn AndAlso ai.game.Data.MapObj(0).HexObj(c.x, c.y).UnitCounter > -1 Then
                        walls += 1
                    End If
                Else
                    walls += 2
                    r99Min += 1
                End If

            Next
            If result > 50 Then
                If walls = 3 Then
                    result = result / 2
                ElseIf walls = 4 Then
                    result = result / 3.5
                ElseIf walls >= 5 Then
                    result = result / 6
                End If
            End If
            If walls = 3 Then
                result -= 50
            ElseIf walls = 4 Then
                result -= 110
            ElseIf walls >= 5 Then
                result -= 185
            End If
            If r99Min > 0 Then
                result -= 100
            End If
        End If


        Return result
    End Function

    ''' <summary>
    ''' Works in two passes. The first finds the hex with Owner value 1 or 3 in this front's area
    ''' that has the largest troop strength times stack size, skipping hexes tagged 3 in any pass
    ''' list. The second moves one non-protector unit from that hex one path step toward its
    ''' cheapest reachable fallback hex, then exits with that single move in MoveList.
    ''' </summary>
    Public Sub SetFallbackMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList, ByVal maxFallbackHex As Integer)
        MoveList = New AIMoveList
        Dim bestFallBackTroop As Integer
        Dim bestFallBackTroopY As Integer
        Dim bestFallBackScore As Integer
        Dim bestFallbackX As Integer
        Dim bestFallbackY As Integer
        ' triedX and triedY stay -1 unless a source hex is found.
        triedX = -1
        triedY = -1


        bestFallBackScore = 0
        Dim trooper As Integer
        Dim i, i2 As Integer
        Dim c3 As Coordinate
        Dim unr As Integer
        Dim cx, cy, gotoX, gotoY As Integer
        Dim fallBackScore As Integer
        Dim threshold As Integer
        ' Pass 0 walks the regular unit list and pass 1 the artillery list. The index i2 must
        ' match the MoveCost and MoveFrom matrix arrays of the same list.
        For i = 0 To 1
            Dim uCount As Integer
            If i = 0 Then
                uCount = front.units.counter
            End If
            If i = 1 Then
                uCount = front.artUnits.counter
            End If
            For i2 = 0 To uCount
                If i = 0 Then
                    unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i2))
                End If
                If i = 1 Then
                    unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(i2))
                End If

                ' AIids that no longer resolve to a unit are skipped.
                If unr = -1 Then Continue For
                gotoX = Me.GetMatrixX((ai.game.Data.UnitObj(unr).X))
                cy = ai.game.Data.UnitObj(unr).Y - Me.Top
                If Me.Owner.Value(gotoX, cy) = 1 Or Me.Owner.Value(gotoX, cy) = 3 Then
                    If Me.FrontArea.Value(gotoX, cy) = front.FrontID Then
                        ' The stack factor is units on the hex plus one. Example: strength 50 with
                        ' 2 units gives 50 * 3 = 150. Only strictly larger scores replace the
                        ' best, so the first hex found wins ties.
                        trooper = Me.troopsstrength.Value(gotoX, cy) * (ai.game.Data.MapObj(0).HexObj(GetRealX(gotoX), cy + Top).UnitCounter + 1)

                        If trooper > bestFallBackScore Then
                            If Not passList.Exists(gotoX, cy, 3) Then
                                If Not tempPassList.Exists(gotoX, cy, 3) Then
                                    If Not tryPassList.Exists(gotoX, cy, 3) Then
                                        bestFallBackScore = trooper
                                        bestFallBackTroop = gotoX
                                        bestFallBackTroopY = cy
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            Next
        Next

        If bestFallBackScore > 0 Then
            triedX = bestFallBackTroop
            triedY = bestFallBackTroopY

            For i = 0 To 1
                Dim uCount As Integer
                If i = 0 Then
                    uCount = front.units.counter
                End If
                If i = 1 Then
                    uCount = front.artUnits.counter
                End If
                For i2 = 0 To uCount
                    If i = 0 Then
                        unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i2))
                    End If
                    If i = 1 Then
                        unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(i2))
                    End If

                    If unr > -1 Then
                        ' Units flagged TempProtector are never moved from here.
                        If Not ai.game.Data.UnitObj(unr).TempProtector Then
                            cx = Me.GetMatrixX((ai.game.Data.UnitObj(unr).X))
                            cy = ai.game.Data.UnitObj(unr).Y - Me.Top

                            If cx = bestFallBackTroop And cy = bestFallBackTroopY Then
                                ' bestFallBackScore is reused as a minimum search with a high
                                ' start value.
                                bestFallBackScore = 999999
                                bestFallbackX = -1
                                bestFallbackY = -1

                                For gotoX = 0 To Me.Width
                                    For gotoY = 0 To Me.Height
                                        If Me.Owner.Value(gotoX, gotoY) = 1 Then
                                            threshold = 0
                                            If i = 0 Then
                                                ' Only hexes with Owner value 1 that the unit can
                                                ' reach within its lowest AP are candidates.
                                                If Me.MoveCostMove(i2).Value(gotoX, gotoY) <= ai.game.HandyFunctionsObj.GetLowestAp(unr, False) Then
                                                    threshold = 1
                                                End If
                                            ElseIf i = 1 Then
                                                If Me.MoveCostArtMove(i2).Value(gotoX, gotoY) <= ai.game.HandyFunctionsObj.GetLowestAp(unr, False) Then
                                                    threshold = 1
                                                End If
                                            End If

                                            If threshold = 1 Then
                                                fallBackScore = 0

                                                If i = 0 Then
                                                    ' Lower is better: supply after the enemy move, move
                                                    ' cost and current supply are summed. Crowding adds
                                                    ' 20 * stack², where the stack excludes the unit
                                                    ' itself on its own hex. Candidates farther than
                                                    ' maxFallbackHex are ignored.
                                                    fallBackScore = Me.FriendlySupplyAfterEnemyMove.Value(gotoX, gotoY) + Me.MoveCostMove(i2).Value(gotoX, gotoY) + Me.FriendlySupply.Value(gotoX, gotoY)
                                                ElseIf i = 1 Then
                                                    fallBackScore = Me.FriendlySupplyAfterEnemyMove.Value(gotoX, gotoY) + Me.MoveCostArtMove(i2).Value(gotoX, gotoY) + Me.FriendlySupply.Value(gotoX, gotoY)
                                                End If

                                                Dim tsFB2 As Integer = ai.game.Data.MapObj(0).HexObj(GetRealX(gotoX), gotoY + Top).UnitCounter + 1
                                                If gotoX = cx And gotoY = cy Then
                                                    tsFB2 = tsFB2 - 1
                                                End If
                                                fallBackScore = fallBackScore + 20 * tsFB2 * tsFB2

                                                If fallBackScore < bestFallBackScore And ai.game.HandyFunctionsObj.Distance(cx, cy, 0, gotoX, gotoY, 0, 19) <= maxFallbackHex Then
                                                    bestFallbackX = gotoX
                                                    bestFallbackY = gotoY
                                                    bestFallBackScore = fallBackScore
                                                End If
                                            End If
                                        End If
                                    Next
                                Next

                                ' If the cheapest hex is the unit's own hex, the next unit on the
                                ' same source hex is tried instead.
                                If bestFallbackX > -1 And Not (bestFallbackX = cx And bestFallbackY = cy) Then
                                    c3 = New Coordinate
                                    c3.x = bestFallbackX
                                    c3.y = bestFallbackY
                                    c3.onmap = True
                                    c3.map = 0

                                    ' Follows MoveFrom predecessors back from the target until the
                                    ' predecessor is the unit's hex, so c3 ends on the first step
                                    ' of the path. The loop stops early on an off-map or
                                    ' out-of-range predecessor and is capped at 99 steps.
                                    Dim counter As Integer = 0
                                    While c3.onmap And counter < 99
                                        If i = 0 Then
                                            If Me.MoveFromMove(i2).Value(c3.x, c3.y).x = cx And Me.MoveFromMove(i2).Value(c3.x, c3.y).y = cy Then
                                                c3.onmap = False
                                            Else
                                                If Me.MoveFromMove(i2).Value(c3.x, c3.y).onmap And Me.MoveFromMove(i2).Value(c3.x, c3.y).x <= Width And Me.MoveFromMove(i2).Value(c3.x, c3.y).y <= Height Then
                                                    c3 = Me.MoveFromMove(i2).Value(c3.x, c3.y)
                                                Else
                                                    c3.onmap = False
                                                End If
                                                counter += 1
                                            End If
                                        ElseIf i = 1 Then
                                            If Me.MoveFromArtMove(i2).Value(c3.x, c3.y).x = cx And Me.MoveFromArtMove(i2).Value(c3.x, c3.y).y = cy Then
                                                c3.onmap = False
                                            Else
                                                If Me.MoveFromArtMove(i2).Value(c3.x, c3.y).onmap And Me.MoveFromArtMove(i2).Value(c3.x, c3.y).x <= Width And Me.MoveFromArtMove(i2).Value(c3.x, c3.y).y <= Height Then
                                                    c3 = Me.MoveFromArtMove(i2).Value(c3.x, c3.y)
                                                Else
                                                    c3.onmap = False
                                                End If
                                                counter += 1
                                            End If
                                        End If
                                    End While

                                    If Not c3.x = cx Or Not c3.y = cy Then
                                        Dim aiMove As AIMove = New AIMove()

                                        aiMove.UnitAIid = ai.game.Data.UnitObj(unr).AIid
                                        aiMove.MoveTo.x = GetRealX(c3.x)
                                        aiMove.MoveTo.y = c3.y + Top
                                        aiMove.MoveTo.onmap = True

                                        ' Score is 120 minus the move cost to the final fallback
                                        ' hex, plus 50 in stance 2 or 100 in stance 1, divided by
                                        ' 5. Example: cost 40 in stance 2 gives (80 + 50) / 5 =
                                        ' 26.
                                        If i = 0 Then
                                            Me.Score = 120 - Me.MoveCostMove(i2).Value(bestFallbackX, bestFallbackY)
                                        ElseIf i = 1 Then
                                            Me.Score = 120 - Me.MoveCostArtMove(i2).Value(bestFallbackX, bestFallbackY)
                                        End If

                                        If front.Stance = 2 Then
                                            Me.Score = Me.Score + 50
                                        End If
                                        If front.Stance = 1 Then
                                            Me.Score = Me.Score + 100
                                        End If

                                        Me.Score = Me.Score / 5
                                        Me.MoveList.AddMove(aiMove)

                                        Exit Sub
                                    End If
                                End If
                            End If
                        End If
                    End If

                Next
            Next

            ' When no unit on the chosen hex could move, the hex is tagged 3 in passList so later
            ' calls skip it.
            passList.AddCoord(bestFallBackTroop, bestFallBackTroopY, 3)
        End If


        Me.Score = 0
    End Sub

    ''' <summary>
    ''' Moves each front unit that has neither moved nor attacked, and is not already at the front
    ''' target, toward that target. The target is reached through a supply-route-style distance
    ''' matrix over Owner.
    ''' </summary>
    Public Sub SetStrategicMove()
        MoveList = New AIMoveList
        Dim i, gotoX, gotoY, bestX, bestY, unr, moveScore As Integer

        Dim SrTillTarget As AIMatrix = New AIMatrix(ai, Width, Height, Top, Left)
        ' Every hex starts at 9999 and the target at 0; the expansion then spreads route distances
        ' outward from the target.
        SrTillTarget.SetAllValuesTo(9999)
        SrTillTarget.Value(front.targetX, front.targetY) = 0
        SrTillTarget.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, Owner, 1, False, False, True, 0, False, 1.0F, 0, Nothing)

        Dim mv As AIMove
        For i = 0 To front.units.counter
            unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(i))
            If unr > -1 Then
                If Not ai.game.Data.UnitObj(unr).DidMove And Not ai.game.Data.UnitObj(unr).DidAttack Then
                    If ai.game.Data.UnitObj(unr).X <> front.targetX Or ai.game.Data.UnitObj(unr).Y <> front.targetY Then
                        moveScore = 9999999
                        bestX = -1
                        For gotoX = 0 To Me.Width
                            For gotoY = 0 To Me.Height
                                ' Among hexes reachable within the unit's lowest AP, route
                                ' distance times 100 dominates and move cost only breaks ties.
                                ' Example: route 3 at cost 20 scores 320 and beats route 4 at cost
                                ' 5, which scores 405.
                                If MoveCostMove(i).Value(gotoX, gotoY) <= ai.game.HandyFunctionsObj.GetLowestAp(unr, False) Then
                                    If SrTillTarget.Value(gotoX, gotoY) * 100 + MoveCostMove(i).Value(gotoX, gotoY) < moveScore Then
                                        moveScore = SrTillTarget.Value(gotoX, gotoY) * 100
                                        moveScore += MoveCostMove(i).Value(gotoX, gotoY)
                                        bestX = gotoX
                                        bestY = gotoY
                                    End If
                                End If
                            Next
                        Next

                        ' A move is recorded for every unit with at least one reachable hex;
                        ' MoveCostMove(i) follows the index of front.units.
                        If bestX > -1 Then
                            mv = New AIMove()
                            mv.UnitAIid = ai.game.Data.UnitObj(unr).AIid
                            mv.MoveTo.x = GetRealX(bestX)
                            mv.MoveTo.y = bestY + Top
                            mv.MoveTo.onmap = True
                            MoveList.AddMove(mv)
                        End If

                    End If
                End If
            End If
        Next
    End Sub


End Class
